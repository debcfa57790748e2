' Stand-in for the maker's registration-number check, which can't be had here: it refuses every
' number, so telephone registration never succeeds.
Namespace BELVONO.SOS.UI

    Friend Class RegistrationNumberCheck

        Public Shared Function IsValid(ByVal productId As String, ByVal registrationNumber As String) As Boolean
            Return False
        End Function

    End Class

End Namespace
