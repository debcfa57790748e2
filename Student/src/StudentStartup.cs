using System;
using System.Data;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Windows.Forms;
using BELVONO.Framework.Core;
using Microsoft.VisualBasic.CompilerServices;

internal static class StudentStartup
{
  //set variables used in mutex setting so we don't open more than one copy
  private static SingleInstance mobjStudentInstance;
  private const string mstrStudentMutexName = "BELVONO_SOSHOMESTUDENT_51C32D2A_C7A8_4065_8A60_F1AC448EA8D1";
  private const string mstrParentMutexName = "BELVONO_SOSHOMEPARENT_51C32D2A_C7A8_4065_8A60_F1AC448EA8D1";

  /// <summary>
  /// Sets the window show state.
  /// </summary>
  /// <param name="hWnd">Window handle</param>
  /// <param name="cmdShow">Show state.</param>
  [DllImport("User32.dll", EntryPoint = "ShowWindow")]
  public static extern int ShowWindow(IntPtr hWnd, short cmdShow);

  /// <summary>
  /// Gets the window handle by Class name
  /// </summary>
  /// <param name="cName">Window class name</param>
  /// <param name="wName">Window title</param>
  [DllImport("User32.dll", EntryPoint = "FindWindow")]
  public static extern IntPtr FindWindow(string cName, string wName);

  /// <summary>
  /// Brings a window to the top, which gives it focus
  /// </summary>
  /// <param name="hWnd">Window handle to bring to the top and give focus</param>
  [DllImport("User32.dll", EntryPoint = "BringWindowToTop")]
  public static extern bool BringWindowToTop(IntPtr hWnd);

  /// <summary>
  /// Entry into the application, used for checks on startup before calling the main form and handles SOSApp disposal at termination of application
  /// </summary>
  [STAThread]
  public static void Main()
  {
    try
    {
      //Force the culture state of the thread to US English
      System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");

      TracePublisher.TraceLog("Startup.main: ***** Student application started: " + Conversions.ToString(Microsoft.VisualBasic.DateAndTime.Now) + " ******", TraceLevel.Verbose);
      TracePublisher.TraceLog("Startup.main: Enter sub main()", TraceLevel.Verbose);

      //Screen 400 errors by testing for screen size.
      if (Screen.PrimaryScreen.Bounds.Width >= 800 & Screen.PrimaryScreen.Bounds.Height >= 600)
      {
        //ensure only one copy of our application is running
        mobjStudentInstance = new SingleInstance(mstrStudentMutexName);
        TracePublisher.TraceLog("Startup.main: opened single student instance", TraceLevel.Verbose);
        if (mobjStudentInstance.IsOnly)
        {
          //Ensure that the WMI service is running
          try
          {
            ServiceController svcWMI = new ServiceController("winmgmt");

            switch (svcWMI.Status)
            {
              case ServiceControllerStatus.Stopped:
                svcWMI.Start();
                break;
              case ServiceControllerStatus.Paused:
                svcWMI.Continue();
                break;
            }
            svcWMI.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
          }
          catch (Exception)
          {
            //the database connection check below reports any failure
          }

          //ensure that the correct local SQL Server instance is running at startup and is configured to automatic start
          try
          {
            string strInstanceName = "MSSQL$SOSHOME309";
            ServiceController svcSQL = new ServiceController(strInstanceName);
            string strComputerName = Environment.MachineName;
            System.Management.ManagementObject mboSQLService = new System.Management.ManagementObject("\\\\" + strComputerName + "\\root\\cimv2:Win32_Service.Name='" + strInstanceName + "'");
            if (string.CompareOrdinal(mboSQLService["StartMode"].ToString(), "Disabled") == 0)
            {
              // Change method start mode values can be
              //   "Automatic" - Start the service under the control of the Service Control Manager during system startup.
              //   "Boot" - Device driver started by the system loader. This value is valid only for driver services.
              //   "Disabled" - Service that can no longer be started.
              //   "Manual" - Service started by the SCM when a process calls the StartService method.
              //   "System" - Device driver started by the IoInitSystem function. This value is valid only for driver services.
              mboSQLService.InvokeMethod("ChangeStartMode", new object[] { "Automatic" });
            }
            int intLoopCount = 1;
            switch (mboSQLService["State"].ToString())
            {
              case "Paused":
                svcSQL.Continue();
                break;
              case "Stopped":
                svcSQL.Start();
                break;
            }
            while (true)
            {
              string strVerifyMessage = " ";
              if (BELVONO.SOS.Data.SQLServerDataAccess.VerifyConnection(ref strVerifyMessage) | intLoopCount == 1000)
              {
                break;
              }
              System.Threading.Thread.Sleep(20);
              intLoopCount += 1;
            }
          }
          catch (Exception)
          {
            //the database connection check below reports any failure
          }

          //verify connectivity to database
          string strMessage = string.Empty;
          if (!BELVONO.SOS.Data.SQLServerDataAccess.VerifyConnection(ref strMessage))
          {
            MessageBox.Show("Cannot Establish A Valid Database Connection\r\n" +
                            "Exception message: " + strMessage + "\r\n\r\n" +
                            "Please contact technical support",
                            "Invalid Database Connection", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            return;
          }

          //check to see if parent application has Enabled the app
          DataTable dt = BELVONO.SOS.Data.DataObjectFactory.GetDataAccessObject().GetAppEnabledInd();
          DataRow dr;
          int intDaysLeftToRegister;
          DateTime dtInstalledDate = default(DateTime);
          bool blnAppEnabledInd = false;
          bool blnShowRegistration = false;

          if (dt.Rows.Count > 0)
          {
            TracePublisher.TraceLog("Student Startup.main: checking registration", TraceLevel.Verbose);
            dr = dt.Rows[0];
            if (!Convert.IsDBNull(dr["installed_date"]))
            {
              dtInstalledDate = Conversions.ToDate(dr["installed_date"]);
            }
            else
            {
              dtInstalledDate = DateTime.Now;
            }
            if (!Convert.IsDBNull(dr["show_registration_ind"]))
            {
              blnShowRegistration = Conversions.ToBoolean(dr["show_registration_ind"]);
            }
            else
            {
              blnShowRegistration = false;
            }
            blnAppEnabledInd = Conversions.ToBoolean(dr["app_enabled_ind"]);
            dr = null;
          }
          else
          {
            //the value for the app_enabled_ind flag might not be populated if this is a new subscriber.
            //assuming that the subscription validation is in place, app is enabled by default.
            blnAppEnabledInd = true;
          }

          if (blnShowRegistration)
          {
            intDaysLeftToRegister = 30 - DateTime.Now.Subtract(dtInstalledDate).Days;
            if ((!blnAppEnabledInd) || (intDaysLeftToRegister < 0 && blnShowRegistration))
            {
              TracePublisher.TraceLog("Startup.main: exit student because app has not been registered.  Days left to register = " + Conversions.ToString(intDaysLeftToRegister) +
                                      ", App Enabled indicator = " + Conversions.ToString(blnAppEnabledInd) +
                                      ", Show registration indicator = " + Conversions.ToString(blnShowRegistration), TraceLevel.Verbose);

              MessageBox.Show("Your 30 day registration grace period has ended." +
                              "  SOS Student will not open until product registration has been completed." +
                              "  Please notify your teacher that SOS product registration must be completed.",
                              "SOS not registered", MessageBoxButtons.OK, MessageBoxIcon.Warning);
              return;
            }
          }

          BELVONO.SOS.Core.SOSApp.ShowStudentVideo = false;

          TracePublisher.TraceLog("Startup.main: initializing SOSApp...", TraceLevel.Verbose);

          //specify help file, let the code pick it up
          BELVONO.SOS.Core.SOSApp.HelpFile = Environment.CurrentDirectory + "\\Help\\SOSStudent_Help.chm";

          //initialize the main application
          BELVONO.SOS.Core.SOSApp.Init();
          //Show main form
          BELVONO.SOS.UI.Home.MDIFrm oMDIFrm = new BELVONO.SOS.UI.Home.MDIFrm();
          BELVONO.SOS.Core.SOSApp.Mdi = oMDIFrm;
          BELVONO.SOS.Core.SOSApp.Icon = oMDIFrm.Icon;
          BELVONO.SOS.Core.SOSApp.Mdi.Text = BELVONO.SOS.Core.SOSApp.Brand.ShortName + " Student";
          TracePublisher.TraceLog("Startup.main: initialized SOSApp; opening student login", TraceLevel.Verbose);
          BELVONO.SOS.UI.Home.Navigation.NavigationStudentLogin();
          Application.Run(BELVONO.SOS.Core.SOSApp.Mdi);
          TracePublisher.TraceLog("Startup.main: executed Windows.Forms.Application.Run(SOSApp.Mdi)", TraceLevel.Verbose);

          //clean up temporary storage area
          try
          {
            BELVONO.SOS.Core.Theme.RemoveTemporaryImages();
          }
          catch (Exception ex)
          {
            ExceptionXMLPublisher.Publish(ex);
          }
        }
        else
        {
          //if we're already running, tell the user
          MessageBox.Show("There is already an instance of the Student application running", "Already Running", MessageBoxButtons.OK);
          TracePublisher.TraceLog("Startup.main: Another student instance already running...", TraceLevel.Verbose);
        }
      }
      else
      {
        MessageBox.Show("The minimum screen resolution is 800x600." + Environment.NewLine + "Please adjust your screen resolution and try again.", "Minimum Screen Resolution", MessageBoxButtons.OK, MessageBoxIcon.Hand);
      }

      TracePublisher.TraceLog("Startup.main: ***** Student application terminated: " + Conversions.ToString(Microsoft.VisualBasic.DateAndTime.Now) + " ******", TraceLevel.Verbose);
    }
    catch (Exception ex)
    {
      ExceptionXMLPublisher.PublishAndCease(ex);
    }
  }
}

/// <summary>
/// Decodes a window's visibility state for use with ShowWindow external function
/// think of this as a form.WindowState but without the need to add forms
/// or introduce System.Windows.Forms to the namespace this is used in
/// </summary>
public enum ShowWindowStyles : int
{
  SW_HIDE = 0,
  SW_SHOWNORMAL = 1,
  SW_NORMAL = 1,
  SW_SHOWMINIMIZED = 2,
  SW_SHOWMAXIMIZED = 3,
  SW_MAXIMIZE = 3,
  SW_SHOWNOACTIVATE = 4,
  SW_SHOW = 5,
  SW_MINIMIZE = 6,
  SW_SHOWMINNOACTIVE = 7,
  SW_SHOWNA = 8,
  SW_RESTORE = 9,
  SW_SHOWDEFAULT = 10,
  SW_FORCEMINIMIZE = 11,
  SW_MAX = 11,
}
