/*
 * Runs StudentStartup's entry point by reflection, once for each case. Dialogs answers each window
 * by its caption and records the captions seen, and TestDb sets up or stops the database first.
 * Parallel runs are turned off because every run uses the same named single instance and the same
 * database.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using BELVONO.Framework.Core;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Runs StudentStartup as the program starts, answering its windows with the Teacher tests' helpers.
public class StudentStartupTests {
    private static readonly MethodInfo main = Assembly.Load("Student").EntryPoint;

    // The run before holds its single instance until that is collected.
    private static void ReleaseSingleInstance() {
        // Clearing the static field leaves the earlier run's object unreferenced, and waiting for
        // finalizers lets the release finish before Main runs again.
        main.DeclaringType.GetField("mobjStudentInstance", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
        GC.Collect();
        GC.WaitForPendingFinalizers();
    }

    private static Dialogs RunStudent(Dialogs dialogs) {
        ReleaseSingleInstance();
        main.Invoke(null, null);
        return dialogs;
    }

    [Fact]
    public void SecondCopyShowsAlreadyRunning() {
        ReleaseSingleInstance();
        // Taking the same name first means Main's own instance is not the only one, so it shows
        // the Already Running box. KeepAlive keeps first from being collected during that run.
        SingleInstance first = new SingleInstance("BELVONO_SOSHOMESTUDENT_51C32D2A_C7A8_4065_8A60_F1AC448EA8D1");
        Assert.True(first.IsOnly);
        Assert.Equal(new[] { "Already Running" }, RunStudent(new Dialogs().Answer("Already Running", DialogResult.OK)).Captions);
        GC.KeepAlive(first);
    }

    [Fact]
    public void StoppedDatabaseShowsErrorAndEnds() {
        TestDb.WithDatabaseStopped(() => Assert.Equal(new[] { "Invalid Database Connection" },
            RunStudent(new Dialogs().Answer("Invalid Database Connection", DialogResult.OK)).Captions));
    }

    [Fact]
    public void GateBlocksWhenTeacherDisabledOrGracePeriodIsOverUnregistered() {
        // Both cases set the second argument to true. In the first the app is disabled on the day
        // of install. In the second the app is enabled, but 40 days have passed, so 30 - 40 = -10
        // days are left, which is below zero.
        foreach (var (installedDaysAgo, appEnabled) in new[] { (0, false), (40, true) }) {
            TestDb.Reset(installedDaysAgo, true, appEnabled);
            Assert.Equal(new[] { "SOS not registered" }, RunStudent(new Dialogs().Answer("SOS not registered", DialogResult.OK)).Captions);
        }
    }

    [Fact]
    public void MainWindowOpensWithStudentLoginWhenRegisteredOrWithoutSettings() {
        // Main checks neither the grace period nor the enabled flag unless the registration
        // indicator is set, so even 40 days and a disabled app still open here.
        TestDb.Reset(40, false, false);
        string title = null;
        RunStudent(new Dialogs().Answer("SOS Student", f => {
            Form login = f.MdiChildren[0];
            login.Controls["txtUserName"].Text = "student";
            login.Controls["txtPassword"].Text = "pear";
            ((Button)login.AcceptButton).PerformClick();
            title = f.Text;
            f.Close();
        }));
        Assert.Equal("SOS Student - student", title);

        // With no settings rows, Main treats the app as enabled and skips the gate, so the main
        // window opens and then the login window.
        TestDb.Query("DELETE FROM application_settings");
        Assert.Equal(new[] { "SOS Student", "Student login" }, RunStudent(new Dialogs().Answer("SOS Student", f => f.Close())).Captions);
    }
}
