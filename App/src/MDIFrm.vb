Namespace BELVONO.SOS.UI.Home

    ''' <summary>
    ''' The main window, an MDI container for the program's forms.
    ''' </summary>
    Public Class MDIFrm
        Inherits Form

        Public Sub New()
            IsMdiContainer = True
            StartPosition = FormStartPosition.CenterScreen
            Size = New Drawing.Size(800, 600)
        End Sub

    End Class

End Namespace
