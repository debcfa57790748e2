#Region " Imports "

Imports BELVONO.Framework
Imports BELVONO.Framework.Core
Imports BELVONO.SOS.Core
Imports BELVONO.SOS.UI
Imports BELVONO.SOS.UI.Home
Imports BELVONO.SOS.Data

#End Region

Module ParentStartup

#Region " Class Member Declarations "
    Private mobjParentInstance As SingleInstance
    Private Const mstrStudentMutexName As String = "BELVONO_SOSHOMESTUDENT_51C32D2A_C7A8_4065_8A60_F1AC448EA8D1"
    Private Const mstrParentMutexName As String = "BELVONO_SOSHOMEPARENT_51C32D2A_C7A8_4065_8A60_F1AC448EA8D1"
    Private strProdRegUrl As String
#End Region

    <STAThread()>
    Public Sub main()
        Try
            ' Fixing the culture keeps the Now() text in these traces, and the date and Boolean
            ' conversions below, in en-US form regardless of the machine settings.
            My.Application.ChangeCulture("en-US")
            TracePublisher.TraceLog("Startup.main: ***** Parent application started: " & Now() & " ******", TraceLevel.Verbose)
            TracePublisher.TraceLog("Startup.main: Enter sub main()", TraceLevel.Verbose)

            Dim blnShowProdReg As Boolean
            Dim blnDisableApp As Boolean
            Dim dtmInstallDate As Date
            Dim dt As Data.DataTable
            Dim intDaysLeft As Integer
            Dim strDaysLeftMessage As String
            Dim strProdID As String = String.Empty
            Dim strAppVersion As String = String.Empty
            Dim strComputerName As String = My.Computer.Name

            ' Only run if minimum screen resolution is 800x600
            If (Screen.PrimaryScreen.Bounds.Width >= 800 And Screen.PrimaryScreen.Bounds.Height >= 600) Then
                ' The parent and student editions use different names. Keep this constant distinct
                ' from the student one.
                mobjParentInstance = New SingleInstance(mstrParentMutexName)

                ' Begin autoupdate check.  If it exits App.Exit() this sub will not run.  If it downloads the files and updates the database, this sub will not run...
                ' If it does neither, split functionality does not run.
                TracePublisher.TraceLog("Startup.main: Beginning update check call", TraceLevel.Verbose)
                Navigation.NavigationUpdate(False)

                'this is the minimum neccessay to suport our data functions
                Try

                    'this sub checks the health of the various services we use on the customer's machine
                    'we first confirm the winmgmt service
                    Dim sc As New ServiceProcess.ServiceController("winmgmt") 'WMI service on PC for connectivity

                    ' Other states, such as a pending start, go straight to the wait below.
                    Select Case sc.Status
                        Case ServiceProcess.ServiceControllerStatus.Stopped
                            sc.Start()
                        Case ServiceProcess.ServiceControllerStatus.Paused
                            sc.Continue()
                    End Select
                    ' Waits at most 30 seconds for the service to report Running; a timeout is
                    ' suppressed below like any other error.
                    sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))    'hold until verified

                Catch Ex As Exception
                    'suppress errors
                End Try
                Try
                    Dim svcSQLService As String
                    svcSQLService = "MSSQL$SOSHOME309"  'hard coding Service name on bound to target DEV machines


                    Dim sc As New ServiceProcess.ServiceController(svcSQLService)  'set the ServiceControll class for the SQL application
                    Dim objwmi As New Management.ManagementObject("\\" & strComputerName & "\root\cimv2:Win32_Service.Name='" & svcSQLService & "'")    'set the WMI object for SQL application

                    ' If the service does not exist on this machine, reading the WMI object raises
                    ' an error. The catch below swallows it, and the connection check after it
                    ' decides.
                    If objwmi("StartMode").ToString = "Disabled" Then      'changes the mode to Automatic if disabled
                        Dim Params() As String = {"Automatic"}
                        objwmi.InvokeMethod("ChangeStartMode", Params)
                    End If

                    Dim intLoopCount As Integer = 1  'typically the sevice check triggered by VerifyConnection has already been started by the prior line of code.  This sets the iterative looping counter to 1 to avoid an extra 20 ms of delay

                    ' These are the WMI state strings. Any other state relies on the polling loop
                    ' below to wait for the database.
                    Select Case objwmi("State").ToString
                        Case "Paused"
                            sc.Continue()   'changing state
                        Case "Stopped"
                            sc.Start()
                        Case Else   'does nothing, this only triggers the verification block under the same condition as not being able to make a connection to the database
                    End Select
                    ' The loop stops when the database answers or the counter reaches 1000.
                    ' Starting at 1, that allows at most 999 sleeps of 20 ms, about 20 seconds. Or
                    ' is not short-circuit, so both operands are evaluated on every pass.
                    While Not (SQLServerDataAccess.VerifyConnection(" ") Or intLoopCount = 1000)
                        System.Threading.Thread.Sleep(20)   'slows down the processing from the start (typically around 1/2 seconld)
                        intLoopCount = intLoopCount + 1
                    End While

                Catch Ex As Exception
                    'suppress errors
                End Try

                Dim ConnException As String = String.Empty
                ' This last check is the one that gates startup. A failure shows the exception
                ' text and ends without opening any window.
                If Not SQLServerDataAccess.VerifyConnection(ConnException) Then
                    MessageBox.Show("Cannot Establish A Valid Database Connection" & ControlChars.CrLf & "Exception message: " & ConnException & ControlChars.CrLf & ControlChars.CrLf &
                        "Please contact technical support", "Invalid Database Connection", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Exiting here, and at the other Exit Sub lines, skips the termination trace
                    ' at the end.
                    Exit Sub
                Else

                    TracePublisher.TraceLog("Startup.main: starting regular licensed app...", TraceLevel.Verbose)

                End If

                ' If this returns no rows, the product id stays empty and registration is not
                ' shown, so startup continues straight to the main window.
                dt = DataObjectFactory.GetDataAccessObject().GetRegistrationInfo()
                ' At this point dt should have one row
                If (dt.Rows.Count > 0) Then
                    TracePublisher.TraceLog("Startup.main: launching registration", TraceLevel.Verbose)
                    With dt.Rows(0)
                        If (Not IsDBNull(.Item("product_id"))) Then
                            strProdID = CType(.Item("product_id"), String)
                        Else
                            ' The literal "NULL" becomes the product id passed to the registration
                            ' forms and appended to the URL.
                            strProdID = "NULL"
                        End If

                        If (Not IsDBNull(.Item("show_registration_ind"))) Then
                            blnShowProdReg = CType(.Item("show_registration_ind"), Boolean)
                        Else
                            blnShowProdReg = False
                        End If
                        If (Not IsDBNull(.Item("installed_date"))) Then
                            dtmInstallDate = CType(.Item("installed_date"), Date)
                        Else
                            ' A null install date counts as installed just now, which gives the
                            ' full 30 days.
                            dtmInstallDate = DateTime.Now
                        End If
                        ' Unlike the columns above, these two are read without a DBNull check. A
                        ' null here fails the conversion, and startup ends through the outer
                        ' handler.
                        blnDisableApp = .Item("app_enabled_ind")
                        strAppVersion = .Item("app_version")
                    End With
                Else
                    ' Will raise an error on the registration page (product_id does not exist)
                    blnShowProdReg = False
                End If

                ' Set the SOSApp object properties here since they are needed on the registration
                ' page.
                SOSApp.ShowParentVideo = blnShowProdReg
                ' This is read even when registration is not shown.
                SOSApp.ShowWizard = DataObjectFactory.GetDataAccessObject().GetShowWizardInd()

                If (blnShowProdReg = True) Then
                    Try
                        ' A missing key returns Nothing. VB concatenation treats that as an empty
                        ' string when the URL is built below.
                        strProdRegUrl = System.Configuration.ConfigurationManager.AppSettings("ProductRegistrationURL")
                    Catch ex As Exception
                        'critical error but can't stop registration
                    End Try
                    ' Whole days since install are subtracted from 30, with the fraction dropped.
                    ' For example, installed 10.5 days ago gives 20 days left, and 29 days ago
                    ' gives 1, which uses the singular wording. At 30 days or more the result is
                    ' zero or negative, and the hard-deadline branch runs.
                    intDaysLeft = 30 - DateTime.Now.Subtract(dtmInstallDate).Days
                    If (intDaysLeft > 0) Then
                        If (intDaysLeft <> 1) Then
                            strDaysLeftMessage = "SOS must be registered within 30 days of installation.  You have " & CStr(intDaysLeft) & " days left to register SOS before it is disabled."
                        Else
                            strDaysLeftMessage = "SOS must be registered within 30 days of installation.  You have " & CStr(intDaysLeft) & " day left to register SOS before it is disabled."
                        End If
                        If (MessageBox.Show(strDaysLeftMessage & "  Do you wish to register now?", "Product registration", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = System.Windows.Forms.DialogResult.Yes) Then
                            Dim objDetectFrm As New DetectInternetFrm()
                            ' Any result other than Yes skips the web form and goes straight to
                            ' the telephone registration form.
                            If objDetectFrm.ShowDialog() = System.Windows.Forms.DialogResult.Yes Then
                                'internet detected
                                Dim objDialog As New ProdRegWebFrm()
                                ' The product id is appended directly after the configured URL,
                                ' followed by the version parameter. The setting must therefore
                                ' end where the id value belongs.
                                objDialog.ProdRegURL = strProdRegUrl & strProdID & "&version=" & strAppVersion
                                objDialog.ProductId = strProdID
                                ' Show modally. User will input a license if successful
                                If (objDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                                    ' Log that the product registration completed
                                    DataObjectFactory.GetDataAccessObject().RegistrationCompleted(objDialog.ProdRegLicense)
                                    MessageBox.Show("Your SOS installation was successfully registered.  Please keep a copy of this registration number with your serial number." & ControlChars.CrLf & ControlChars.CrLf & objDialog.ProdRegLicense, "Registration successful.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                Else
                                    ' The telephone form follows whenever the web form does not
                                    ' return OK, which includes the user closing it.
                                    MessageBox.Show("Registration failed.  Click OK to register by telephone.", "Registration failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    ' Registration failed. Either the site is down or the user interrupted
                                    ' the registration process. Show the manual registration form.
                                    Dim obj As New ProductRegistrationFrm()
                                    obj.ProductId = strProdID
                                    If (obj.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                                        ' Log that the product registration completed
                                        DataObjectFactory.GetDataAccessObject().RegistrationCompleted(obj.ProdRegLicense)
                                        MessageBox.Show("Your SOS installation was successfully registered.  Please keep a copy of this registration number with your serial number." & ControlChars.CrLf & ControlChars.CrLf & obj.ProdRegLicense, "Registration successful.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                    Else
                                        ' Inside the grace period a failed registration only
                                        ' reminds the user, and startup continues to the main
                                        ' window.
                                        MessageBox.Show("Remember: " & strDaysLeftMessage, "Registration failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    End If
                                End If
                            Else

                                Dim obj As New ProductRegistrationFrm()
                                obj.ProductId = strProdID
                                If (obj.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                                    ' Log that the product registration completed
                                    DataObjectFactory.GetDataAccessObject().RegistrationCompleted(obj.ProdRegLicense)
                                    MessageBox.Show("Your SOS installation was successfully registered.  Please keep a copy of this registration number with your serial number." & ControlChars.CrLf & ControlChars.CrLf & obj.ProdRegLicense, "Registration successful.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                Else
                                    MessageBox.Show("Remember: " & strDaysLeftMessage, "Registration failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End If
                            End If

                        End If
                    Else
                        ' From here on the grace period is over. Declining, or failing both
                        ' registration forms, shows the disabled message and stops startup.
                        If (MessageBox.Show("You must register now or SOS will be disabled.  Do you wish to register now?", "Register now", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = System.Windows.Forms.DialogResult.Yes) Then
                            Dim objDetectFrm As New DetectInternetFrm()
                            If objDetectFrm.ShowDialog() = System.Windows.Forms.DialogResult.Yes Then
                                'internet detected
                                Dim objDialog As New ProdRegWebFrm()
                                objDialog.ProdRegURL = strProdRegUrl & strProdID & "&version=" & strAppVersion
                                objDialog.ProductId = strProdID
                                ' Show modally. User will input a license if successful
                                If (objDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                                    ' Log that the product registration completed
                                    DataObjectFactory.GetDataAccessObject().RegistrationCompleted(objDialog.ProdRegLicense)
                                    MessageBox.Show("Your SOS installation was successfully registered.  Please keep a copy of this registration number with your serial number." & ControlChars.CrLf & ControlChars.CrLf & objDialog.ProdRegLicense, "Registration successful.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                Else
                                    MessageBox.Show("Registration failed.  Click OK to register by telephone.", "Registration failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    ' Registration failed. Either the site is down or the user interrupted
                                    ' the registration process. Show the manual registration form.
                                    Dim obj As New ProductRegistrationFrm()
                                    obj.ProductId = strProdID
                                    If (obj.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                                        ' Log that the product registration completed
                                        DataObjectFactory.GetDataAccessObject().RegistrationCompleted(obj.ProdRegLicense)
                                        MessageBox.Show("Your SOS installation was successfully registered.  Please keep a copy of this registration number with your serial number." & ControlChars.CrLf & ControlChars.CrLf & obj.ProdRegLicense, "Registration successful.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                    Else
                                        ' The 30 days went by and the user did not register.
                                        MessageBox.Show("Your 30 day grace period has ended.  SOS has now been disabled.  You must restart the application and register the product.", "SOS has been disabled", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        ' The disabled message is shown whether or not the flag is
                                        ' set. Only the database change depends on it. Exit Sub
                                        ' then skips the main window in both cases.
                                        If (blnDisableApp = True) Then
                                            DataObjectFactory.GetDataAccessObject().DisableApplication()
                                        End If
                                        ' so we don't show the video portion or run any other code below
                                        Exit Sub
                                    End If
                                End If
                            Else

                                Dim obj As New ProductRegistrationFrm()
                                obj.ProductId = strProdID
                                If (obj.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                                    ' Log that the product registration completed
                                    DataObjectFactory.GetDataAccessObject().RegistrationCompleted(obj.ProdRegLicense)
                                    ' Unlike the other success messages, this one does not show
                                    ' the license number.
                                    MessageBox.Show("Your SOS installation was successfully registered.  Please keep a copy of this registration number with your serial number.", "Registration successful.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                Else
                                    ' The 30 days went by and the user did not register.
                                    MessageBox.Show("Your 30 day grace period has ended.  SOS has now been disabled.  You must restart the application and register the product.", "SOS has been disabled", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    If (blnDisableApp = True) Then
                                        DataObjectFactory.GetDataAccessObject().DisableApplication()
                                    End If
                                    ' so we don't show the video portion or run any other code below
                                    Exit Sub
                                End If
                            End If
                        Else
                            ' The 30 days went by and the user did not register.
                            MessageBox.Show("Your 30 day grace period has ended.  SOS has now been disabled.  You must restart the application and register the product.", "SOS has been disabled", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ' Disable the app and exit
                            If (blnDisableApp = True) Then
                                DataObjectFactory.GetDataAccessObject().DisableApplication()
                            End If
                            ' so we don't show the video portion or run any other code below
                            Exit Sub
                        End If
                    End If
                End If

                ' IMPORTANT - DO NOT RUN ANYTHING BELOW THIS LINE ON UNREGISTERED APPS!!!
                TracePublisher.TraceLog("Startup.main: executed registration block", TraceLevel.Verbose)

                ' Run the VB.NET MDI Window code...

                ' The path follows the process working directory, not the program folder.
                ' Launching from elsewhere changes where the help file is looked for.
                SOSApp.HelpFile = Environment.CurrentDirectory & "\Help\SOSTeacher_Help.chm"

                TracePublisher.TraceLog("Startup.main: initializing SOSApp...", TraceLevel.Verbose)
                SOSApp.Init()

                Dim mdiParent As New MDIFrm
                SOSApp.Mdi = mdiParent
                SOSApp.Icon = mdiParent.Icon
                ' SOSApp.Brand is read after Init, and the title depends on it.
                SOSApp.Mdi.Text = SOSApp.Brand.ShortName & " Teacher"

                TracePublisher.TraceLog("Startup.main: initialized SOSApp; initializing license manager...", TraceLevel.Verbose)
                LicenseManager.Initialize()
                TracePublisher.TraceLog("Startup.main: initialized license manager", TraceLevel.Verbose)

                ' Do MDI Parent Main Window Startup Tasks
                Navigation.NavigationParentLogin()

                ' Start the application by running the MDI main window
                Application.Run(SOSApp.Mdi)
                ' Application.Run blocks until the main window closes, so this trace and the
                ' cleanup below run at shutdown.
                TracePublisher.TraceLog("Startup.main: executed Windows.Forms.Application.Run(SOSApp.Mdi)", TraceLevel.Verbose)

                ' Remove temporary images that may be left over from a previous download
                Try
                    ' This runs only after the main window has closed. A failure is logged and
                    ' does not stop the shutdown trace.
                    Theme.RemoveTemporaryImages()
                Catch exRTI As Exception
                    ExceptionXMLPublisher.Publish(exRTI)
                    'Size mismatch occurs in other locations easily solved by removing outdated
                    'files.  Exception typically occurs when application is first run, still has
                    'temporary files open at the point that the application assumes it can delete
                    'them at startup/end of application.
                End Try

            Else
                MessageBox.Show("The minimum screen resolution is 800x600." & Environment.NewLine & "Please adjust your screen resolution and try again.", "Minimum Screen Resolution", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            TracePublisher.TraceLog("Startup.main: ***** Parent application terminated: " & Now() & " ******", TraceLevel.Verbose)

        Catch ex As Exception
            ' Any error in startup not caught above ends here, including a failing registration
            ' lookup or a bad column value.
            ExceptionXMLPublisher.PublishAndCease(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requests the registration URL and returns True only on an HTTP 200 answer. The wait cursor
    ''' is restored and the response is closed on every path.
    ''' </summary>
    Friend Function DetectInternetConnection() As Boolean
        Dim objRequest As System.Net.HttpWebRequest
        Dim objResponse As System.Net.HttpWebResponse = Nothing
        Dim blnNetAvailable As Boolean

        Cursor.Current = Cursors.WaitCursor
        Try

            ' In VB, comparing Nothing with String.Empty is true, so this also reloads the setting
            ' when it was never read.
            If (strProdRegUrl = String.Empty) Then
                strProdRegUrl = System.Configuration.ConfigurationManager.AppSettings("ProductRegistrationURL")
            End If
            objRequest = CType(System.Net.WebRequest.Create(strProdRegUrl), System.Net.HttpWebRequest)
            objResponse = CType(objRequest.GetResponse(), System.Net.HttpWebResponse)
            ' Any other status normally does not reach this line, because GetResponse raises for
            ' error statuses. Those, along with a missing or malformed URL, end in the catch and
            ' return False.
            If objResponse.StatusCode = System.Net.HttpStatusCode.OK Then
                blnNetAvailable = True
            Else
                blnNetAvailable = False
            End If
        Catch ex As Exception
            blnNetAvailable = False
        Finally
            If objResponse IsNot Nothing Then
                objResponse.Close()
                objResponse = Nothing
            End If
            Cursor.Current = Cursors.Default
        End Try

        DetectInternetConnection = blnNetAvailable

    End Function

End Module
