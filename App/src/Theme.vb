Namespace BELVONO.SOS.Core

    Public Class Theme

        ''' <summary>
        ''' Deletes the files in the temporary image folder, SOSThemeImages under the temp path.
        ''' </summary>
        Public Shared Sub RemoveTemporaryImages()
            Dim strFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SOSThemeImages")
            If IO.Directory.Exists(strFolder) Then
                For Each strFile As String In IO.Directory.GetFiles(strFolder)
                    IO.File.Delete(strFile)
                Next
            End If
        End Sub

    End Class

End Namespace
