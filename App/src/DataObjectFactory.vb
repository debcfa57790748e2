Namespace BELVONO.SOS.Data

    Public Class DataObjectFactory

        ''' <summary>
        ''' Each call builds a new SQLServerDataAccess, and the callers use one per operation.
        ''' </summary>
        Public Shared Function GetDataAccessObject() As SQLServerDataAccess
            Return New SQLServerDataAccess()
        End Function

    End Class

End Namespace
