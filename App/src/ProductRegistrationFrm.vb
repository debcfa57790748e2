Namespace BELVONO.SOS.UI

    ''' <summary>
    ''' Telephone registration: shows the product id and takes the registration number that the
    ''' support line gives; only a number that the registration-number check accepts closes it with OK.
    ''' </summary>
    Public Class ProductRegistrationFrm
        Inherits Form

        ''' <summary>
        ''' Its text is set in OnLoad rather than the constructor because ProductId is assigned
        ''' after construction, for example by an object initializer before ShowDialog.
        ''' </summary>
        Private lblProductId As New Label With {.Location = New Drawing.Point(10, 10), .AutoSize = True}
        ''' <summary>
        ''' The Name lets callers reach this box through Controls("txtRegistrationNumber").
        ''' </summary>
        Private txtRegistrationNumber As New TextBox With {.Name = "txtRegistrationNumber", .Location = New Drawing.Point(10, 40), .Width = 260}
        ''' <summary>
        ''' WithEvents lets btnOK_Click handle its Click; it has no DialogResult, so it closes the
        ''' form only when the handler sets one.
        ''' </summary>
        Private WithEvents btnOK As New Button With {.Text = "OK", .Location = New Drawing.Point(110, 75)}
        ''' <summary>
        ''' Its DialogResult closes the modal form without a handler; as CancelButton, Escape does
        ''' the same.
        ''' </summary>
        Private btnCancel As New Button With {.Text = "Cancel", .Location = New Drawing.Point(195, 75), .DialogResult = DialogResult.Cancel}

        Public Property ProductId() As String
        Public Property ProdRegLicense() As String

        Public Sub New()
            Text = "Register by telephone"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Drawing.Size(280, 110)
            Controls.AddRange(New Control() {lblProductId, txtRegistrationNumber, btnOK, btnCancel})
            ' Enter presses btnOK, so it runs the same checks as a click.
            AcceptButton = btnOK
            CancelButton = btnCancel
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            lblProductId.Text = "Call technical support with your product id: " & ProductId
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            Dim strNumber As String = txtRegistrationNumber.Text.Trim()
            ' Trimming first means input of only spaces, such as " ", gets this prompt instead of
            ' the check.
            If strNumber = String.Empty Then
                MessageBox.Show("Please enter the registration number that technical support gave you.", "Registration number", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ElseIf RegistrationNumberCheck.IsValid(ProductId, strNumber) Then
                ProdRegLicense = strNumber
                DialogResult = DialogResult.OK
            Else
                MessageBox.Show("This registration number is not valid for product id " & ProductId & ".", "Registration refused", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Sub

    End Class

End Namespace
