Namespace BELVONO.SOS.Core

    ''' <summary>
    ''' The settings and the main window that the program's forms share.
    ''' </summary>
    Public Class SOSApp
        Public Shared ShowParentVideo As Boolean
        Public Shared ShowStudentVideo As Boolean
        Public Shared ShowWizard As Boolean
        Public Shared HelpFile As String
        Public Shared Mdi As Form
        Public Shared Icon As Drawing.Icon
        Public Shared Brand As Brand

        ''' <summary>
        ''' Loads the brand that the BrandShortName setting names.
        ''' </summary>
        Public Shared Sub Init()
            Brand = New Brand(Configuration.ConfigurationManager.AppSettings("BrandShortName"))
        End Sub

    End Class

End Namespace
