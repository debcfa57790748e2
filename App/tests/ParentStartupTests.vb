Imports BELVONO.SOS.Core

''' <summary>
''' Each test runs the whole startup through the program's entry point, with a Dialogs queued to
''' answer its windows, then checks the captions seen and what the database holds.
''' </summary>
Public Class ParentStartupTests

    Private Shared Function RunTeacher(ByVal dialogs As Dialogs) As Dialogs
        ' Main runs on the test thread and returns only when the program ends, so every answer
        ' must be queued before this call.
        GetType(SOSApp).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Return dialogs
    End Function

    <Fact>
    Public Sub MainWindowOpensWithParentLoginAfterUpdateCheck()
        ' Installed today with the application disabled; the last assertions show that startup
        ' enables it again and clears the theme image folder.
        TestDb.Reset(0, False, False)
        Dim strImages As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "SOSThemeImages")).FullName
        IO.File.WriteAllText(IO.Path.Combine(strImages, "old.png"), "")
        ' Only the update version path answers, with "99.0", so the update check finds a newer
        ' version.
        Using New WebServer(Function(path) If(path = "/update/version.txt", (200, "99.0"), (404, "")))
            ' Closing the main window ends the program; Teacher login needs no answer, being
            ' recorded as an MDI child that closes with it.
            Dim objDialogs As Dialogs = RunTeacher(New Dialogs().Answer("Update available", DialogResult.No).Answer("SOS Teacher", Sub(f) f.Close()))
            Assert.Equal({"Update available", "SOS Teacher", "Teacher login"}, objDialogs.Captions)
        End Using
        Assert.True(CBool(TestDb.Query("SELECT app_enabled_ind FROM application_settings").Rows(0)(0)))
        Assert.Empty(IO.Directory.GetFiles(strImages))
    End Sub

    <Fact>
    Public Sub StoppedDatabaseShowsErrorAndEnds()
        ' With no server listening, the connection error is the only window, and answering it ends
        ' the program.
        TestDb.WithDatabaseStopped(Sub() Assert.Equal({"Invalid Database Connection"}, RunTeacher(New Dialogs().Answer("Invalid Database Connection", DialogResult.OK)).Captions))
    End Sub

    <Fact>
    Public Sub RefusedRegistrationInGracePeriodRemindsAndGoesOn()
        ' Installed 10 days ago, against 40 in the disabling test below, with the registration
        ' prompt on.
        TestDb.Reset(10, True, True)
        ' The registration URL answers, so the web registration is tried, and refused.
        Using New WebServer(Function(path) If(path.StartsWith("/register") And Not path.Contains("version="), (200, ""), (403, "")))
            ' Answers follow the captions: accept registration, acknowledge the web failure,
            ' cancel the telephone form, acknowledge the second failure, close the main window.
            Dim objDialogs As Dialogs = RunTeacher(New Dialogs().Answer("Product registration", DialogResult.Yes).
                Answer("Registration failed", DialogResult.OK).Answer("Register by telephone", DialogResult.Cancel).
                Answer("Registration failed", DialogResult.OK).Answer("SOS Teacher", Sub(f) f.Close()))
            Assert.Equal({"Product registration", "Registration failed", "Register by telephone", "Registration failed", "SOS Teacher", "Teacher login"},
                         objDialogs.Captions)
        End Using
        ' Nothing was registered, so the prompt stays on.
        Assert.True(CBool(TestDb.Query("SELECT show_registration_ind FROM application_settings").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DeclinedRegistrationAfterGracePeriodDisablesAndEnds()
        TestDb.Reset(40, True, True)
        ' No web server is needed: declining at 40 days disables and ends the program.
        Dim objDialogs As Dialogs = RunTeacher(New Dialogs().Answer("Register now", DialogResult.No).Answer("SOS has been disabled", DialogResult.OK))
        Assert.Equal({"Register now", "SOS has been disabled"}, objDialogs.Captions)
        Assert.False(CBool(TestDb.Query("SELECT app_enabled_ind FROM application_settings").Rows(0)(0)))
    End Sub

End Class
