Namespace BELVONO.SOS.Core

    Public Class LicenseManager

        ''' <summary>
        ''' The licensed Teacher program enables the Student program.
        ''' </summary>
        Public Shared Sub Initialize()
            BELVONO.SOS.Data.DataObjectFactory.GetDataAccessObject().EnableApplication()
        End Sub

    End Class

End Namespace
