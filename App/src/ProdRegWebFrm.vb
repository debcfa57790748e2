Namespace BELVONO.SOS.UI

    ''' <summary>
    ''' Web registration: requests ProdRegURL when shown. An HTTP 200 answer's body is the licence and
    ''' closes the form with OK; anything else closes it with Cancel.
    ''' </summary>
    Public Class ProdRegWebFrm
        Inherits Form

        ''' <summary>
        ''' The address requested when the form is shown; it goes unchanged to WebRequest.Create, so
        ''' it must be set before the form is shown.
        ''' </summary>
        Public Property ProdRegURL() As String
        Public Property ProductId() As String
        ''' <summary>
        ''' Set only on an HTTP 200 answer, to the trimmed body; any other outcome leaves it as it
        ''' was.
        ''' </summary>
        Public Property ProdRegLicense() As String

        Public Sub New()
            Text = "Registering SOS"
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(New Label With {.Text = "Registering SOS over the internet...", .Dock = DockStyle.Fill})
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            ' Paints the label before the request below, which blocks the UI thread until the
            ' answer comes.
            Refresh()
            Try
                ' GetResponse throws for error statuses such as 403 or 404, so those reach the
                ' Catch; a non-200 success status leaves the Using and also ends as Cancel.
                Using objResponse As Net.HttpWebResponse = CType(Net.WebRequest.Create(ProdRegURL).GetResponse(), Net.HttpWebResponse),
                      objReader As New IO.StreamReader(objResponse.GetResponseStream())
                    If objResponse.StatusCode = Net.HttpStatusCode.OK Then
                        ProdRegLicense = objReader.ReadToEnd().Trim()
                        ' Setting DialogResult closes the modal form; Return skips the Cancel
                        ' below.
                        DialogResult = DialogResult.OK
                        Return
                    End If
                End Using
            Catch ex As Exception
                ' Any failure, whether a refused status or a network error, is only logged at
                ' Warning, never shown.
                BELVONO.Framework.Core.TracePublisher.TraceLog("ProdRegWebFrm: registration refused: " & ex.Message, TraceLevel.Warning)
            End Try
            DialogResult = DialogResult.Cancel
        End Sub

    End Class

End Namespace
