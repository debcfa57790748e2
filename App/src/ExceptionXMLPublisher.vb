Namespace BELVONO.Framework.Core

    ''' <summary>
    ''' Appends exceptions, with their inner exceptions, as XML to SOSExceptions.xml in the temp folder.
    ''' </summary>
    Public Class ExceptionXMLPublisher

        Public Shared Sub Publish(ByVal ex As Exception)
            IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "SOSExceptions.xml"), ToXml(ex).ToString() & Environment.NewLine)
        End Sub

        ''' <summary>
        ''' Publishes the exception, tells the user and ends the program.
        ''' </summary>
        Public Shared Sub PublishAndCease(ByVal ex As Exception)
            Publish(ex)
            MessageBox.Show("An unexpected error has occurred and the application will close." & Environment.NewLine & "Exception message: " & ex.Message, "Unexpected error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(1)
        End Sub

        Private Shared Function ToXml(ByVal ex As Exception) As XElement
            Dim objElement As XElement = <exception time=<%= Now.ToString("s") %> type=<%= ex.GetType().FullName %>>
                                             <message><%= ex.Message %></message>
                                             <stackTrace><%= ex.StackTrace %></stackTrace>
                                         </exception>
            If ex.InnerException IsNot Nothing Then
                objElement.Add(ToXml(ex.InnerException))
            End If
            Return objElement
        End Function

    End Class

End Namespace
