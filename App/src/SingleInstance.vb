Namespace BELVONO.Framework.Core

    ''' <summary>
    ''' Tells whether this is the only holder of the name. A lock file named after it in the temp
    ''' folder is opened unshared, which another holder in this process can't do, and locked, which
    ''' another process can't do; both are held for the life of the process.
    ''' </summary>
    Public Class SingleInstance
        Private mobjLockFile As IO.FileStream
        Private mblnIsOnly As Boolean

        Public Sub New(ByVal name As String)
            Try
                mobjLockFile = New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath(), name & ".lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
                mobjLockFile.Lock(0, 1)
                mblnIsOnly = True
            Catch ex As IO.IOException
                mblnIsOnly = False
            End Try
        End Sub

        Public ReadOnly Property IsOnly() As Boolean
            Get
                Return mblnIsOnly
            End Get
        End Property

    End Class

End Namespace
