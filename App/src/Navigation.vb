Namespace BELVONO.SOS.UI.Home

    Public Class Navigation

        ''' <summary>
        ''' Reads version.txt under UpdateURL. When it is newer than the running version, asks, and on
        ''' Yes downloads setup.exe to the temp folder, starts it and ends the program. A failed check
        ''' or no update is silent unless showNoUpdates.
        ''' </summary>
        Public Shared Sub NavigationUpdate(ByVal showNoUpdates As Boolean)
            Dim strUpdateUrl As String = Configuration.ConfigurationManager.AppSettings("UpdateURL")
            Try
                Using objClient As New Net.WebClient()
                    Dim objVersion As New Version(objClient.DownloadString(strUpdateUrl & "version.txt").Trim())
                    If objVersion > GetType(Navigation).Assembly.GetName().Version Then
                        If MessageBox.Show("Version " & objVersion.ToString() & " of SOS is available.  Do you wish to update now?", "Update available", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            Dim strSetup As String = IO.Path.Combine(IO.Path.GetTempPath(), "setup.exe")
                            objClient.DownloadFile(strUpdateUrl & "setup.exe", strSetup)
                            Process.Start(strSetup)
                            Environment.Exit(0)
                        End If
                    ElseIf showNoUpdates Then
                        MessageBox.Show("There are no updates available.", "No updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End Using
            Catch ex As Exception
                BELVONO.Framework.Core.TracePublisher.TraceLog("Navigation.NavigationUpdate: update check failed: " & ex.Message, TraceLevel.Warning)
                If showNoUpdates Then
                    MessageBox.Show("The update check failed: " & ex.Message, "No updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Try
        End Sub

        Public Shared Sub NavigationParentLogin()
            ShowLogin(True)
        End Sub

        Public Shared Sub NavigationStudentLogin()
            ShowLogin(False)
        End Sub

        ''' <summary>
        ''' Opens the login form for a parent or a student as a child of the main window.
        ''' </summary>
        Private Shared Sub ShowLogin(ByVal parent As Boolean)
            Dim frm As New BELVONO.SOS.UI.LoginFrm(parent)
            frm.MdiParent = BELVONO.SOS.Core.SOSApp.Mdi
            frm.Show()
        End Sub

    End Class

End Namespace
