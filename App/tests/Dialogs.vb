''' <summary>
''' Answers the windows that the program opens, in order: each answer waits until the topmost window
''' has its caption, then acts on that window. Records the caption of every window that shows. After
''' a minute it closes every window, so that a test whose window never comes fails instead of hanging.
''' </summary>
Public Class Dialogs
    Public ReadOnly Captions As New List(Of String)
    Private ReadOnly mobjAnswers As New Queue(Of Tuple(Of String, Action(Of Form)))
    Private ReadOnly mobjSeen As New HashSet(Of Form)
    Private ReadOnly mdtmDeadline As Date = Now.AddMinutes(1)
    Private mobjPending As Form
    Private WithEvents mobjTimer As New Timer With {.Interval = 100, .Enabled = True}

    Public Function Answer(ByVal caption As String, ByVal action As Action(Of Form)) As Dialogs
        mobjAnswers.Enqueue(Tuple.Create(caption, action))
        mobjTimer.Start()
        Return Me
    End Function

    Public Function Answer(ByVal caption As String, ByVal result As DialogResult) As Dialogs
        Return Answer(caption, Sub(f) f.DialogResult = result)
    End Function

    ''' <summary>
    ''' Types the text into the named box and presses the window's accept button.
    ''' </summary>
    Public Function Answer(ByVal caption As String, ByVal box As String, ByVal text As String) As Dialogs
        Return Answer(caption, Sub(f)
                                   f.Controls(box).Text = text
                                   CType(f.AcceptButton, Button).PerformClick()
                               End Sub)
    End Function

    Private Sub mobjTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mobjTimer.Tick
        Dim objForms As Form() = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToArray()
        For Each f As Form In objForms
            If mobjSeen.Add(f) Then
                Captions.Add(f.Text)
            End If
        Next
        Dim objTop As Form = objForms.LastOrDefault(Function(f) Not f.IsMdiChild)
        If Now > mdtmDeadline Then
            mobjTimer.Stop()
            Array.ForEach(objForms, Sub(f) f.Close())
        ElseIf objTop IsNot Nothing AndAlso mobjPending Is Nothing AndAlso mobjAnswers.Count > 0 AndAlso objTop.Text = mobjAnswers.Peek().Item1 Then
            Dim objAction As Action(Of Form) = mobjAnswers.Dequeue().Item2
            mobjPending = objTop
            objTop.BeginInvoke(New Action(Sub()
                                              mobjPending = Nothing
                                              objAction(objTop)
                                              mobjTimer.Enabled = mobjAnswers.Count > 0
                                          End Sub))
        End If
    End Sub

End Class
