' Tests the service's start-up in a separate mono-service process, and the duties of its
' maintenance timer, run in-process by calling private members through reflection. The constructor
' gives each test a new database and deletes earlier error logs, so any log text a test counts
' comes only from that test. Tick calls the timer handler directly, so a test controls exactly how
' many maintenance rounds run. Run reaches any other private instance method by name. The process
' tests build their own folder, registry and config, start the service, poll its log and stop it
' with a signal.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports WebRes.BLL.BusinessLogic
Imports WebRes.DB.Database
Imports WebRes.Util.Globals
Imports Xunit

''' <summary>
''' The service's start (OnStart, run by mono-service in a child process) and the duties of its
''' maintenance timer (SheppardTimer_Elapsed and the methods it calls, reached by reflection).
''' Reminder mail goes to the SMTP server on 127.0.0.1:2525 that .ci/run starts.
''' </summary>
Public Class ServiceDutiesTests

    ''' <summary>
    ''' Path of the current error log, beside the test database; rotated logs share the errorLog
    ''' stem with more text before the extension.
    ''' </summary>
    Private ReadOnly logFile As String

    Public Sub New()
        ' The log sits in the database folder, so it follows whatever folder TestDatabase.Create
        ' returns.
        logFile = Path.Combine(Path.GetDirectoryName(TestDatabase.Create()), "errorLog.txt")
        ' Every earlier log is removed, rotated ones included, so message counts start at zero for
        ' this test.
        For Each oldLog As String In Directory.GetFiles(Path.GetDirectoryName(logFile), "errorLog*.txt")
            File.Delete(oldLog)
        Next
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebRequestURL", "http://127.0.0.1:9")
    End Sub

    ''' <summary>
    ''' Looks up a private instance method of Service1 by name and invokes it; an exception inside
    ''' it reaches the test wrapped in a TargetInvocationException, and a misspelt name gives
    ''' Nothing and then a NullReferenceException.
    ''' </summary>
    Private Shared Function Run(service As Service1, method As String, ParamArray args() As Object) As Object
        Return GetType(Service1).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, args)
    End Function

    ''' <summary>
    ''' Runs the given number of maintenance rounds synchronously by calling the timer handler with
    ''' no sender and no event arguments, so no real timer has to fire.
    ''' </summary>
    Private Shared Sub Tick(service As Service1, times As Integer)
        For i As Integer = 1 To times
            Run(service, "SheppardTimer_Elapsed", Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Starts WebRes.exe under mono-service from a copy of the test folder in folder\app, with
    ''' webres.cfg beside it and the registry folder\registry.
    ''' </summary>
    Private Shared Function StartService(folder As String, config As String, args As String) As Process
        ' Each call works in its own folder, so the app copy, lock file and registry never clash
        ' between tests.
        Dim app As String = Path.Combine(folder, "app")
        Directory.CreateDirectory(app)
        ' Copies every file from the folder that holds Service1's assembly, so WebRes.exe runs
        ' with the same builds the tests use.
        For Each f As String In Directory.GetFiles(Path.GetDirectoryName(GetType(Service1).Assembly.Location))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        ' The config is written after the copy, so it replaces any webres.cfg that came along.
        File.WriteAllText(Path.Combine(app, "webres.cfg"), config)
        ' The -l option gives mono-service a lock file inside the test folder, and args is passed
        ' to the service after the program path.
        Dim info As New ProcessStartInfo("mono-service", "--debug -l:" & Path.Combine(folder, "lock") & " " & Path.Combine(app, "WebRes.exe") & " " & args) With {.UseShellExecute = False}
        ' Mono reads its registry from MONO_REGISTRY_PATH, so the child sees only the test's
        ' registry; setting environment variables requires UseShellExecute to be off.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(folder, "registry")
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub StartWithCustomerIdRunsFromItsOwnRegistryNode()
        ' A unique folder per run keeps the database, registry and app copy apart from other runs.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "webres-start-" & Guid.NewGuid().ToString("N"))
        Dim db As String = DbSetup.DatabaseSetup.CreateDatabase(Path.Combine(folder, "db"))
        ' An empty file in the Letters folder, which the test expects start-up to delete.
        Dim receipt As String = Path.Combine(folder, "db", "Letters", "7receipt.pdf")
        Directory.CreateDirectory(Path.GetDirectoryName(receipt))
        File.WriteAllText(receipt, "")
        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' the service can bind that port itself.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' The per-customer node as Mono keeps it on disk, with the values the installer writes.
        Dim node As String = Path.Combine(folder, "registry", "LocalMachine", "software", "tallavan", "cid77")
        Directory.CreateDirectory(node)
        ' The node gets the database path, the free port and the web request URL as string values,
        ' in the layout Mono's registry uses on disk.
        File.WriteAllText(Path.Combine(node, "values.xml"), String.Format("<values><value name=""dbPath"" type=""string"">{0}</value><value name=""port"" type=""string"">{1}</value><value name=""WebRequestURL"" type=""string"">http://127.0.0.1:9</value></values>", db, port))
        ' The config names customer 77, matching the cid77 node written above.
        Dim service As Process = StartService(folder, "Site:North" & vbCrLf & "CID:77", "1")
        Dim log As String = Path.Combine(folder, "db", "errorLog.txt")
        ' Waits up to 150 × 200 ms = 30 seconds for the log line that marks start-up as finished;
        ' if it never appears, the request below fails the test.
        For i As Integer = 1 To 150
            If File.Exists(log) AndAlso File.ReadAllText(log).Contains("Enabling Sheppard timer") Then Exit For
            Thread.Sleep(200)
        Next
        Try
            ' The test expects a 100TestConnection request to answer Success, which shows the
            ' service listens on the port it read from its own node.
            Assert.Equal("Success", New WebClient().UploadString("http://127.0.0.1:" & port & "/", "100TestConnection"))
        Finally
            ' kill with no options sends SIGTERM, the normal stop signal for a process under
            ' mono-service; it sits in Finally, so the service is stopped even when the request
            ' fails.
            Process.Start("kill", CStr(service.Id)).WaitForExit()
        End Try
        ' Waits 20 seconds for a normal stop and kills the process otherwise, so a hung service
        ' fails the test instead of lingering.
        Dim stopped As Boolean = service.WaitForExit(20000)
        If Not stopped Then service.Kill()
        Assert.True(stopped)
        ' After the stop, the test expects the log to show debug logging was on, the receipt file
        ' to be gone, and the node to have gained a Version value and the app folder path.
        Assert.Contains("Debug logging enabled", File.ReadAllText(log))
        Assert.False(File.Exists(receipt))
        Dim values As String = File.ReadAllText(Path.Combine(node, "values.xml"))
        Assert.Contains("name=""Version""", values)
        Assert.Contains(">" & Path.Combine(folder, "app") & "<", values)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ConfigWithoutCustomerIdEndsTheProcess()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "webres-start-" & Guid.NewGuid().ToString("N"))
        ' A config without a CID line is expected to make the service end by itself within 30
        ' seconds with exit code 0; the process is killed if it does not.
        Dim service As Process = StartService(folder, "Site:North", "")
        Dim ended As Boolean = service.WaitForExit(30000)
        If Not ended Then service.Kill()
        Assert.True(ended)
        Assert.Equal(0, service.ExitCode)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub WebReservationSwitchIsLoggedOnceAndSetupReloadsEveryThirdRound()
        ' Web reservations start off and the backup flag is stored as on, so the test can see when
        ' the service picks up each setting.
        Call New DataAccess().ExecuteNonQuery("Update WebResSetup Set RTWebResEnabled = 0")
        Call New DataAccess().ExecuteNonQuery("Update SystemTbl2 Set CustID = 1000")
        TestDatabase.Insert("AppSystem", "ID", "OnlineBackupEnabled", "Data", "True")
        ' Starts with no cached setup and the flag off, so a True afterwards can only come from
        ' the service's own rounds.
        Utilities.systemSetup = Nothing
        Utilities.OnlineBackupEnabled = False
        Using service As New Service1
            ' Seventeen rounds with web reservations off must leave the backup flag False.
            Tick(service, 17)
            Assert.False(Utilities.OnlineBackupEnabled)
            Call New DataAccess().ExecuteNonQuery("Update WebResSetup Set RTWebResEnabled = 1")
            ' Three more rounds span one full reload cycle, so one of them rereads the setup and
            ' sees the switch turned on.
            Tick(service, 3)
        End Using
        ' The flag is read and reset before asserting, so a failure here still leaves the shared
        ' flag False for later tests.
        Dim enabledAfterReload As Boolean = Utilities.OnlineBackupEnabled
        Utilities.OnlineBackupEnabled = False
        Assert.True(enabledAfterReload)
        ' On the 1st the third round moves the log aside (CleanupErrorLog).
        Dim log As String = String.Concat(Directory.GetFiles(Path.GetDirectoryName(logFile), "errorLog*.txt").Select(AddressOf File.ReadAllText))
        ' Each state appears once in the logs across all 20 rounds, so a message is expected only
        ' when the state changes.
        Assert.Equal(1, Regex.Matches(log, "Web reservations not enabled").Count)
        Assert.Equal(1, Regex.Matches(log, "Web reservations enabled").Count)
    End Sub

    <Fact>
    Public Sub StayRemindersGoOnceToComingStays()
        ' Reminders are on and sent 5 days ahead, with seasonal stays ignored and CCStayReminder
        ' off; all four settings go in the Notifications section.
        For Each setting As String() In {({"SendEmailReminders", "1"}), ({"ReminderDays", "5"}), ({"RemindersIgnoreSeasonal", "1"}), ({"CCStayReminder", "0"})}
            TestDatabase.Insert("AppSystem", "ID", setting(0), "Section", "Notifications", "Data", setting(1))
        Next
        TestDatabase.Insert("AppSystem", "ID", "ReminderEmailBody", "BigData", "We look forward to your stay.")
        TestDatabase.Insert("GuestHistoryTbl", "GuestID", 5, "FirstName", "Jane", "LastName", "Sample", "Email", "guest@mail.example")
        ' 1 comes in 3 days; 2 tomorrow; 3 is cancelled; 4 is a monthly stay.
        For Each stay As Object() In {({1, 3, "Reserved", 0}), ({2, 1, "Reserved", 0}), ({3, 3, "Cancelled", 0}), ({4, 3, "Reserved", ENUMS.ChargeRate.Monthly})}
            ' Each stay belongs to guest 5, whose row carries the e-mail address, and lasts two
            ' nights from its check-in.
            TestDatabase.Insert("ReservTbl", "ResNum", stay(0), "GroupResNum", stay(0), "GuestID", 5, "SiteNum", "A1", "ResType", "Campsite", "Adults", 2,
                                "CheckIn", Today.AddDays(CInt(stay(1))), "CheckOut", Today.AddDays(CInt(stay(1)) + 2), "Status", stay(2), "ChargeRate", CInt(stay(3)))
        Next
        ' The campground address is set before the setup is loaded, so the setup loaded next
        ' includes it.
        Call New DataAccess().ExecuteNonQuery("Update SystemTbl Set Email = 'office@campground.example'")
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
        Using service As New Service1
            ' SendNotificationEmails is expected to return True.
            Assert.True(CBool(Run(service, "SendNotificationEmails")))
        End Using
        Dim reminded As DataTable = DatabaseManager.GetTable("Select ResNum FROM ReservTbl WHERE ReminderSent = 1")
        ' Only stay 1 is expected to be marked: 2 arrives tomorrow, 3 is cancelled and 4 is
        ' monthly, which RemindersIgnoreSeasonal leaves out.
        Assert.Equal({1}, reminded.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ResNum"))))
        ' Exactly one log entry, so the reminder was recorded for that one stay.
        Assert.Equal(1, DatabaseManager.GetTable("Select ResNum FROM ResLogTbl WHERE Description = 'Stay reminder email sent'").Rows.Count)
    End Sub

    <Fact>
    Public Sub MaintenanceRoundStampsTheRunAndTheFirstOfTheMonthRotatesTheLog()
        Using service As New Service1
            ' Six rounds are expected to include the one that writes ServiceRunStamp, which is
            ' checked to within a minute of now.
            Tick(service, 6)
            Assert.True(Math.Abs((CDate(SystemDataManager.GetItem("ServiceRunStamp").Data) - Now).TotalMinutes) < 1)
            ' Writing an entry makes sure the log file exists before CleanupErrorLog runs.
            Utilities.LogException("before rotation")
            Run(service, "CleanupErrorLog")
        End Using
        ' Expected rotated name: errorLog plus today's short date, with slashes turned into
        ' dashes.
        Dim rotated As String = Path.Combine(Path.GetDirectoryName(logFile), "errorLog" & Now.ToShortDateString.Replace("/", "-") & ".txt")
        ' Rotation is expected only on the first day of the month; on any other day the pair of
        ' checks comes out False.
        Assert.Equal(Now.Day = 1, File.Exists(rotated) AndAlso Not File.Exists(logFile))
    End Sub

    <Fact>
    Public Sub TestRunFlagRunsTestModeOnceAndClearsIt()
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "TestRun", "1")
        Using service As New Service1
            ' The private sheppardTimer property returns the service's timer; an hour-long
            ' interval keeps it from firing on its own during the test.
            Dim timer As Timers.Timer = CType(GetType(Service1).GetProperty("sheppardTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service), Timers.Timer)
            timer.Interval = 3600000
            timer.Start()
            Tick(service, 1)
            ' One round in test mode is expected to stop the timer and write 0 back to TestRun, so
            ' test mode runs once.
            Assert.False(timer.Enabled)
        End Using
        Assert.Equal("0", Tools.GetHKLMRegistryValue(Constants.HKLM_Node, "TestRun"))
    End Sub

End Class
