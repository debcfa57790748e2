Namespace BELVONO.SOS.Core

    Public Class Brand

        Public Sub New(ByVal shortName As String)
            Me.ShortName = shortName
        End Sub

        ''' <summary>
        ''' Set only by the constructor; startup prefixes it to the main window title.
        ''' </summary>
        Public ReadOnly Property ShortName() As String

    End Class

End Namespace
