Namespace BELVONO.SOS.UI

    ''' <summary>
    ''' The login screen, a child of the main window: checks the user name and password of a parent or
    ''' a student against the database and, when they are right, closes and adds the user's name to the
    ''' main window's title.
    ''' </summary>
    Public Class LoginFrm
        Inherits Form

        Private ReadOnly mblnParent As Boolean
        Private txtUserName As New TextBox With {.Name = "txtUserName", .Location = New Drawing.Point(90, 10), .Width = 170}
        Private txtPassword As New TextBox With {.Name = "txtPassword", .Location = New Drawing.Point(90, 40), .Width = 170, .UseSystemPasswordChar = True}
        Private WithEvents btnLogin As New Button With {.Name = "btnLogin", .Text = "Log in", .Location = New Drawing.Point(185, 70)}

        Public Sub New(ByVal parent As Boolean)
            mblnParent = parent
            Text = If(parent, "Teacher login", "Student login")
            ClientSize = New Drawing.Size(270, 105)
            Controls.AddRange(New Control() {New Label With {.Text = "User name:", .AutoSize = True, .Location = New Drawing.Point(10, 13)}, txtUserName,
                                             New Label With {.Text = "Password:", .AutoSize = True, .Location = New Drawing.Point(10, 43)}, txtPassword, btnLogin})
            AcceptButton = btnLogin
        End Sub

        Private Sub btnLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogin.Click
            Dim strUserName As String = txtUserName.Text.Trim()
            If strUserName = String.Empty Then
                MessageBox.Show("Please enter your user name.", "Login", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ElseIf BELVONO.SOS.Data.DataObjectFactory.GetDataAccessObject().VerifyLogin(strUserName, txtPassword.Text, mblnParent) Then
                BELVONO.SOS.Core.SOSApp.Mdi.Text &= " - " & strUserName
                Close()
            Else
                MessageBox.Show("The user name or password is not correct.", "Login", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Sub

    End Class

End Namespace
