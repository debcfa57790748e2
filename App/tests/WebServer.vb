''' <summary>
''' Answers HTTP requests on 127.0.0.1:18080, where App.config points the registration and update
''' URLs, with the status and body that the test's function gives for the path and query.
''' </summary>
Public Class WebServer
    Implements IDisposable
    Private ReadOnly mobjListener As New Net.HttpListener()

    Public Sub New(ByVal answer As Func(Of String, (Status As Integer, Body As String)))
        mobjListener.Prefixes.Add("http://127.0.0.1:18080/")
        mobjListener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Do
                                         Dim objContext As Net.HttpListenerContext = mobjListener.GetContext()
                                         Dim objAnswer = answer(objContext.Request.Url.PathAndQuery)
                                         Dim bytBody As Byte() = Text.Encoding.UTF8.GetBytes(objAnswer.Body)
                                         objContext.Response.StatusCode = objAnswer.Status
                                         objContext.Response.OutputStream.Write(bytBody, 0, bytBody.Length)
                                         objContext.Response.Close()
                                     Loop
                                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mobjListener.Close()
    End Sub

End Class
