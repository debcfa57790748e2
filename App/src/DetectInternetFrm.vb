Namespace BELVONO.SOS.UI

    ''' <summary>
    ''' Checks the internet connection when shown and closes with Yes when the registration URL
    ''' answers, else with No.
    ''' </summary>
    Public Class DetectInternetFrm
        Inherits Form

        Public Sub New()
            Text = "Detecting internet connection"
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(New Label With {.Text = "Checking for an internet connection...", .Dock = DockStyle.Fill})
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Refresh()
            DialogResult = If(ParentStartup.DetectInternetConnection(), DialogResult.Yes, DialogResult.No)
        End Sub

    End Class

End Namespace
