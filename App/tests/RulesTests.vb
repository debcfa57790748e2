Imports BELVONO.Framework.Core
Imports BELVONO.SOS.Core
Imports BELVONO.SOS.Data
Imports BELVONO.SOS.UI
Imports BELVONO.SOS.UI.Home

Public Class RulesTests

    <Fact>
    Public Sub RegistrationInfoAndTheUpdatesOfRegistrationAndDisabling()
        ' Three days back gives a Days value of 3; whole days ignore the milliseconds elapsed
        ' since Reset.
        TestDb.Reset(3, True, True)
        Dim objData As SQLServerDataAccess = DataObjectFactory.GetDataAccessObject()
        Dim objRow As DataRow = objData.GetRegistrationInfo().Rows(0)
        ' app_version is db_version as renamed in GetRegistrationInfo's query, holding the "1.0"
        ' that Reset wrote.
        Assert.Equal("1.0", objRow("app_version"))
        Assert.Equal(3, Now.Subtract(CDate(objRow("installed_date"))).Days)
        Assert.True(CBool(objRow("show_registration_ind")))

        ' Both updates hit the single settings row, leaving the licence stored and both indicators
        ' 0, read back as False.
        objData.RegistrationCompleted("LIC-1")
        objData.DisableApplication()
        objRow = TestDb.Query("SELECT registration_license, show_registration_ind, app_enabled_ind FROM application_settings").Rows(0)
        Assert.Equal({"LIC-1", False, False}, objRow.ItemArray)
    End Sub

    <Fact>
    Public Sub LoginTellsEmptyOrWrongAndShowsTheRightUsersName()
        TestDb.Reset(0, False, True)
        ' The login opens as an MDI child of SOSApp.Mdi, so the main window must exist and be
        ' shown first.
        SOSApp.Mdi = New MDIFrm With {.Text = "SOS Teacher"}
        SOSApp.Mdi.Show()
        Navigation.NavigationParentLogin()
        Dim objLogin As Form = SOSApp.Mdi.MdiChildren(0)
        ' The student's right password is still wrong on the teacher's login.
        Dim objDialogs As New Dialogs()
        ' Each answer is queued before its click because the click's message box is modal and
        ' waits for the Dialogs timer.
        For Each strUser As String In {"", "teacher", "student"}
            objDialogs.Answer("Login", DialogResult.OK)
            objLogin.Controls("txtUserName").Text = strUser
            objLogin.Controls("txtPassword").Text = If(strUser = "student", "pear", "wrong")
            CType(objLogin.AcceptButton, Button).PerformClick()
        Next
        ' Captions also holds the main window and login form, so only Login captions are compared.
        Assert.Equal({"Login", "Login", "Login"}, objDialogs.Captions.Where(Function(c) c = "Login"))

        objLogin.Controls("txtUserName").Text = "teacher"
        objLogin.Controls("txtPassword").Text = "apple"
        ' The teacher's right password closes the login and adds the user name to the main window
        ' caption.
        CType(objLogin.AcceptButton, Button).PerformClick()
        Assert.Empty(SOSApp.Mdi.MdiChildren)
        Assert.Equal("SOS Teacher - teacher", SOSApp.Mdi.Text)
        SOSApp.Mdi.Close()
    End Sub

    <Fact>
    Public Sub UpdateCheckAsksOnlyForANewerVersion()
        Using New WebServer(Function(path) (200, "1.0"))
            Dim objDialogs As New Dialogs()
            ' The answer is queued only after this call, so Captions proves the check without
            ' asking showed no window for an equal version.
            Navigation.NavigationUpdate(False)
            objDialogs.Answer("No updates", DialogResult.OK)
            Navigation.NavigationUpdate(True)
            Assert.Equal({"No updates"}, objDialogs.Captions)
        End Using
        Using New WebServer(Function(path) (200, "1.0.0.1"))
            Dim objDialogs As Dialogs = New Dialogs().Answer("Update available", DialogResult.No)
            Navigation.NavigationUpdate(False)
            Assert.Equal({"Update available"}, objDialogs.Captions)
        End Using
    End Sub

    <Fact>
    Public Sub SecondSingleInstanceIsNotTheOnlyOne()
        ' A fresh Guid keeps this lock file apart from other runs and from the program's own.
        Dim strName As String = Guid.NewGuid().ToString()
        Assert.True(New SingleInstance(strName).IsOnly)
        ' The first instance still holds its file open unshared, so the second's open throws
        ' IOException.
        Assert.False(New SingleInstance(strName).IsOnly)
    End Sub

    <Fact>
    Public Sub TelephoneRegistrationTellsEmptyAndRefusesANumber()
        Dim objForm As New ProductRegistrationFrm With {.ProductId = "P-1"}
        ' Answers act on the same form in order: a blank number gets the prompt, "123-456" the
        ' refusal, then Cancel closes it.
        Dim objDialogs As Dialogs = New Dialogs().Answer("Register by telephone", "txtRegistrationNumber", " ").Answer("Registration number", DialogResult.OK).
            Answer("Register by telephone", "txtRegistrationNumber", "123-456").Answer("Registration refused", DialogResult.OK).
            Answer("Register by telephone", DialogResult.Cancel)
        Assert.Equal(DialogResult.Cancel, objForm.ShowDialog())
        Assert.Equal({"Register by telephone", "Registration number", "Registration refused"}, objDialogs.Captions)
        ' No number was accepted, so the licence was never set.
        Assert.Null(objForm.ProdRegLicense)
    End Sub

    <Fact>
    Public Sub PublishedExceptionIsAppendedAsXmlWithItsInnerOne()
        ExceptionXMLPublisher.Publish(New ApplicationException("outer", New InvalidOperationException("inner")))
        ' The file is wrapped in a log element because it holds appended elements with no single
        ' root; the last one is this publish.
        Dim objLast As XElement = XElement.Parse("<log>" & IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetTempPath(), "SOSExceptions.xml")) & "</log>").Elements().Last()
        Assert.Equal("System.ApplicationException", objLast.@type)
        ' The inner exception appears nested in the outer one's element, with its own message.
        Assert.Equal("inner", objLast.<exception>.<message>.Value)
    End Sub

End Class
