Namespace BELVONO.Framework.Core

    ''' <summary>
    ''' Writes trace messages through Trace when the App.config switch TraceLevelSwitch allows the level.
    ''' </summary>
    Public Class TracePublisher
        Private Shared ReadOnly mobjSwitch As New TraceSwitch("TraceLevelSwitch", "SOS trace level")

        Public Shared Sub TraceLog(ByVal message As String, ByVal level As TraceLevel)
            If level <> TraceLevel.Off And level <= mobjSwitch.Level Then
                Trace.WriteLine(message)
            End If
        End Sub

    End Class

End Namespace
