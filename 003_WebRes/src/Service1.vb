' Runs as a Windows service that answers encrypted booking requests for rental spaces and does
' periodic housekeeping on the reservation database. OnStart reads the install identity and
' registry settings, starts an HTTP listener when a numeric port is configured, starts the
' ten-second Sheppard timer and launches one worker task per processor. RequestReceived queues
' each request and blocks until a worker has run ProcessRequest, which decrypts it, routes it by
' its first character or by a JSON RequestType, and encrypts the reply. Timer ticks and workers
' run on separate threads and share state such as systemSetup, WebReservationsEnabled and the
' charge-column flags.
Imports System.Collections.Concurrent
Imports System.Data.OleDb
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports System.Web.Script.Serialization
Imports WebRes.BO.BusinessObjects
Imports WebRes.BLL
Imports WebRes.BLL.BusinessLogic
Imports WebRes.BO
Imports WebRes.Util
Imports System.Timers
Imports System.Web

''' <summary>
''' System.Timers.Timer raises Elapsed on thread-pool threads, so the timer handler and the request
''' workers started by StartProcessing can run at the same moment. Every instance field below is
''' therefore visible to both at once, and nothing in this class locks around them.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations"
    ''' <summary>
    ''' Drives SheppardTimer_Elapsed. OnStart sets its interval from sheppardTimerInterval before
    ''' starting it. The timer does not wait for one tick to finish before raising the next, so a
    ''' slow tick, such as one sending reminder emails, can overlap with later ticks.
    ''' </summary>
    Private WithEvents sheppardTimer As New System.Timers.Timer
    ''' <summary>
    ''' Raises LoadTestTimer_Elapsed. OnStart does not start this timer.
    ''' </summary>
    Private WithEvents loadTestTimer As New System.Timers.Timer
    Private webResTimerTick As DateTime = Now
    Private availabilityTick As DateTime = Now
    ''' <summary>
    ''' Counts Sheppard ticks. When it reaches 6 the once-a-minute block runs and the count goes
    ''' back to 0. At the 10000 ms interval that is about every 60 seconds.
    ''' </summary>
    Private sheppardTickCount As Integer
    ''' <summary>
    ''' Goes up by one each time the once-a-minute block runs. At 3 the system setup is reloaded and
    ''' the count resets, so a reload happens about every three minutes.
    ''' </summary>
    Private systemSetupReloadCount As Integer
    ''' <summary>
    ''' webEnabledLogged and webDisabledLogged work as a pair. Each state change of RTWebResEnabled
    ''' is logged once, not on every tick, and WebReservationsEnabled is only updated at those
    ''' changes.
    ''' </summary>
    Private webEnabledLogged As Boolean
    Private webDisabledLogged As Boolean
    ''' <summary>
    ''' Gates request types 1, 2 and 3 in ProcessRequest. It also gates the hold cleanup and the
    ''' connection test in the timer. It starts False and stays False until a tick sees a loaded
    ''' systemSetup with RTWebResEnabled not 0.
    ''' </summary>
    Private WebReservationsEnabled As Boolean
    ''' <summary>
    ''' Interval in milliseconds. The tick counts used in SheppardTimer_Elapsed are worked out from
    ''' this value.
    ''' </summary>
    Private sheppardTimerInterval As Integer = 10000
    Private webResTimerInterval As Integer = 4000
    Private availabilityTimerInterval As Integer = 5000
    Private availTimerErrors, webResTimerErrors As Integer
    ''' <summary>
    ''' InternetWorks and SiteWorks are only written by GetURLSource. A successful request sets both
    ''' to True again.
    ''' </summary>
    Private InternetWorks As Boolean = True
    Private SiteWorks As Boolean = True
    ''' <summary>
    ''' The public IP last known to this service. It is refreshed by the timer when the connection
    ''' test reports a different address.
    ''' </summary>
    Private WebIP As String
    ''' <summary>
    ''' Filled lazily from SystemTbl2 on the first once-a-minute block. It is used in every outbound
    ''' URL and payload, and it is separate from Globals.Constants.CustomerID set by InstallIDSetup.
    ''' </summary>
    Private customerID As String
    ''' <summary>
    ''' Set to True only by the start argument "2".
    ''' </summary>
    Public userInterAct As Boolean = False
    Private lastCompact As DateTime = DateTime.MinValue
    Private compactRunning As Boolean
    ''' <summary>
    ''' adultCharges, childCharges and petCharges are reset and set by each ProcessWebReservation
    ''' call. AddWebResCharge, AddVehicleCharge and AddWebDiscount then read them so every Rate row
    ''' has the same optional columns as the header row. They are instance fields, so two workers
    ''' pricing at once share them.
    ''' </summary>
    Private adultCharges As Boolean
    Private childCharges As Boolean
    Private petCharges As Boolean
    Private Const INTERNET_DOWN As DateTime = #1/1/1990#
    Private Const SITE_DOWN As DateTime = #1/1/1991#
    ''' <summary>
    ''' Base URL for the connection test, IP update and key reset calls. Utilities.WebHostURL
    ''' receives the shown address as its argument.
    ''' </summary>
    Private ReadOnly WEB_REQUEST_URL_START As String = Utilities.WebHostURL("https://online.reshost.example/CWFTP")
    ''' <summary>
    ''' Base URL for posting the operations dashboard data in CollectOpsData.
    ''' </summary>
    Private ReadOnly WEB_REQUEST_CONNECT_URL_START As String = Utilities.WebHostURL("https://online.reshost.example/Connect/Dashboard")
    Private Const WEB_AVAIL_RESPONSE_FILE As String = "webavail"
    Private processingSearchRequest As Boolean
    Private processingReservations As Boolean
    ''' <summary>
    ''' Read once from the registry in OnStart. When "1", extra debug lines are written around the
    ''' connection test and around each worker callback.
    ''' </summary>
    Private testConnectLogging As Boolean

#End Region

#Region "Service Control"

    ''' <summary>
    ''' Startup order matters. InstallIDSetup can end the process, the listener and encryption key
    ''' are only set up when a port is configured, and the worker tasks start last so the queue has
    ''' consumers.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Runs first because a config file without a CID line ends the process before any
            ' listener or timer exists.
            InstallIDSetup()
            DebugLogging("Startup on " & System.Environment.MachineName)
            DebugLogging("Version: " & My.Application.Info.Version.ToString)
            DebugLogging("DB Path: " & Globals.Tools.GetDatabasePath())
            LogAppDetails()
            ' A first argument of "1" turns on debug logging. "2" also sets userInterAct.
            If args.Length > 0 Then
                If args(0) = "1" Then debugLog = True
                If args(0) = "2" Then debugLog = True : userInterAct = True
                DebugLogging("Debug logging enabled")
            End If
            WebIP = Globals.Tools.GetStoredIP()
            If String.IsNullOrEmpty(WebIP) Then Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "WebIP", WebIP)
            DebugLogging("Got webIP: " & WebIP)
            ' Only the exact registry text "1" turns verbose connection logging on.
            testConnectLogging = Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "TestConnectLogging", "0") = "1"
            ' "NONE" is the default when the registry has no port value. Both a missing value and
            ' a non-numeric one leave the listener off, yet the timer and the workers still start.
            Dim portNum As String = Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "port", "NONE")
            If portNum = "NONE" Or Not IsNumeric(portNum) Then
                LogException("WebRes not enabled in TallaVan")
            Else
                LogException("Setting up listener")
                ' The wildcard host in the prefix makes the listener take requests for any host
                ' name on that port.
                listener.ListenAsynchronously("http://*:" & portNum & "/")
                Try
                    ' Sodium setup has its own handler, so a failure there is logged and the key
                    ' generation below still runs.
                    Sodium.SodiumCore.Init()
                Catch ex As Exception
                    LogException(ex.ToString())
                End Try
                ' A new encryption key is made on every start where the listener is set up. The
                ' timer and CollectOpsData regenerate it with True after a remote decryption
                ' failure.
                Utilities.GenerateNewEncryptionKey()
            End If
            ' Receipt PDFs left from earlier runs are removed before any new ones are written.
            CleanupOldReceipts()
            LogException("Enabling Sheppard timer")
            sheppardTimer.Interval = sheppardTimerInterval
            sheppardTimer.Start()
            StartProcessing()

        Catch ex As Exception
            ' Any exception in startup is logged and swallowed, so the service still reports as
            ' started even if the timer or the workers were never started.
            LogException("Timer catch: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads webres.cfg from the program folder. From the first line containing "CID:" it keeps the
    ''' text between the first and second colon, so "CID:1234" gives "1234" and "CID:12:x" gives
    ''' "12". With no file, the install is marked as a base install. Any exception is swallowed and
    ''' leaves the flags as they were.
    ''' </summary>
    Private Sub InstallIDSetup()
        Dim configFilePath As String = Path.Combine(My.Application.Info.DirectoryPath, "webres.cfg")
        Try
            If File.Exists(configFilePath) Then
                Dim tmp As String
                Dim configStream As StreamReader = New StreamReader(configFilePath)
                Try
                    ' Peek returns -1 at the end of the stream, so every line is read until a CID
                    ' line is found.
                    While configStream.Peek() <> -1
                        tmp = configStream.ReadLine()
                        If tmp.Contains("CID:") Then
                            Globals.Constants.CustomerID = Split(tmp, ":")(1)
                            Globals.Constants.isCIDInstall = True
                            Exit While
                        End If
                    End While
                    ' A file that exists but has no CID line leaves CustomerID empty. VB treats
                    ' Nothing as equal to "", so an unset value also ends the process here with
                    ' exit code 0.
                    If Globals.Constants.CustomerID = "" Then
                        DebugLogging("Unable to identify CID, process terminating")
                        System.Environment.Exit(0)
                    End If
                Finally
                    ' Closes the reader when the loop ends normally and when an exception is
                    ' thrown.
                    configStream.Close()
                End Try
            Else
                DebugLogging("Base install detected")
                Globals.Constants.isCIDInstall = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every file ending in "receipt.pdf" in the Letters folder beside the database. Each
    ''' delete has its own handler, so a locked file is skipped and the rest are still removed. If
    ''' the folder is missing, nothing happens.
    ''' </summary>
    Private Sub CleanupOldReceipts()
        Dim mdbPath As String = Globals.Tools.GetDatabasePath()
        Dim dbinfo As New FileInfo(mdbPath)
        Dim letterPath As String = Path.Combine(dbinfo.DirectoryName, "Letters")
        If Directory.Exists(letterPath) Then
            Dim pdfs As String() = Directory.GetFiles(letterPath, "*receipt.pdf")
            For Each receiptPath As String In pdfs
                Try
                    File.Delete(receiptPath)
                Catch ex As Exception
                End Try
            Next
        End If

    End Sub

    ''' <summary>
    ''' The listener is stopped first so no new requests arrive. CompleteAdding then lets the
    ''' workers' Take calls empty the queue and then throw InvalidOperationException, which ends
    ''' each worker loop in StartProcessing.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            listener.StopListening()
            sheppardTimer.Stop()
            ' After this call, any Add in RequestReceived throws InvalidOperationException.
            requestQueue.CompleteAdding()
        Catch ex As Exception
            LogException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the running version and the program folder to the service's registry node, so outside
    ''' tools can read them.
    ''' </summary>
    Private Sub LogAppDetails()
        Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "Version", My.Application.Info.Version.ToString)
        Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "AppPath", My.Application.Info.DirectoryPath)
    End Sub

#End Region

#Region "Web Request Handling"

    ''' <summary>
    ''' Takes the value of the second "&amp;"-separated pair, whatever its key is. For
    ''' "X=1&amp;WONum=1045077" the web order number is 1045077. A missing pair or a non-numeric
    ''' value throws and is swallowed, which leaves 0 and gives the failure response.
    ''' </summary>
    Private Function ReservationReleaseRequest(ByVal webRequest As String) As String

        Dim WebRequestParts As String() = Split(webRequest, "&")
        Dim webReservationNumber As Integer
        Try
            webReservationNumber = Split(WebRequestParts(1), "=")(1)
        Catch ex As Exception
        End Try
        'handle negative numbers
        Dim response As String = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE>"

        ' Only positive numbers release anything. Both cleanup calls are limited to this web order
        ' number, while the timer calls them with no argument for all orders.
        If webReservationNumber > 0 Then
            WebReservationManager.UnHoldExpiredGroupReservations(webReservationNumber)
            WebReservationManager.DeleteIncompleteReservations(webReservationNumber)
            Return response & "<STATUS>Hold Released</STATUS><WONUM>" & webReservationNumber & "</WONUM></CGRESPONSE></DocumentElement>"
        Else
            Return response & "<STATUS>Release Failed, invalid or missing Web Order Number</STATUS><WONUM>" & webReservationNumber & "</WONUM></CGRESPONSE></DocumentElement>"
        End If
    End Function

    'Sample correct request: Site=&SiteType=Campsite&InDate=10/25/2012&OutDate=10/27/2012&Adults=2&Children=0&FreeChildren=0&Pets=0&WONum=1045077&groupname=&groupresnum=
    Private Function ReservationRequest(ByVal webRequest As String) As String
        ' Handles two request kinds from the same text. "confirmres" confirms a held reservation
        ' with payment. Anything else creates or updates a hold and returns pricing. Group
        ' requests either join an existing group block or create a new block of holds, and any
        ' exception returns an empty string.
        Dim returnVal As String = ""
        Dim response As String = ""
        Try
            Dim holdDelete As Date = DateAdd("n", -10, Now)

            Dim onlineRes As BO.BusinessObjects.WebReservation
            Dim requestType As String = ""
            Dim groupSiteList() As String = Nothing
            Dim reserveByType As Boolean
            Dim saveCardData As Boolean
            Dim vehicledata As BO.BusinessObjects.Vehicle = New BO.BusinessObjects.Vehicle
            ' Besides the reservation, ParseTempWebResFile fills requestType, groupSiteList,
            ' reserveByType, saveCardData and vehicledata through ByRef arguments. Everything
            ' below branches on those outputs.
            onlineRes = Utilities.ParseTempWebResFile(webRequest, requestType, groupSiteList, reserveByType, saveCardData, vehicledata)
            ' The original web order number is kept because the group lookups below replace
            ' onlineRes with a stored reservation. It is put back afterward.
            Dim tmpWebRes As Integer = onlineRes.WebReservationNumber
            If requestType.ToLower = "confirmres" Then
                DebugLogging("Confirm reservation")
                If onlineRes.GroupName = "N/A" Or String.IsNullOrEmpty(onlineRes.GroupName) Then
                    ' For a non-group booking, an existing payment means it was already confirmed,
                    ' so the request is answered with BadRequest and no second payment is
                    ' recorded.
                    If PaymentManager.PaymentsExists(onlineRes.ReservationNumber) Then
                        DebugLogging("Payment exists, return failure")
                        response = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE><STATUS>BadRequest</STATUS><RESNUM>" & onlineRes.ReservationNumber & "</RESNUM></CGRESPONSE></DocumentElement>"
                        Return response
                    End If
                End If

                Dim payment As Credit
                payment = Utilities.ParsePayment(webRequest)
                Dim success As Boolean
                ' success is set through the ByRef argument. The returned XML is sent back even
                ' when success is False.
                returnVal = ConfirmWebReservation(onlineRes, payment, success, saveCardData)
                If success Then
                    ' A vehicle is only stored when the request carried a year above 0. It is tied
                    ' to the reservation number the confirmation used.
                    If vehicledata.Year > 0 Then
                        vehicledata.ReservationNumber = onlineRes.ReservationNumber
                        VehicleManager.AddVehicle(vehicledata)
                    End If
                    DebugLogging("Reservation confirmed successfully")
                Else
                    DebugLogging("Reservation confirmed Failed")
                End If
            Else
                DebugLogging("Create temp hold")
                If reserveByType Then
                    ' Duplicate site entries are merged first. GetSiteByType then picks a concrete
                    ' primary site and swaps the "type|count" entries for real site numbers. On
                    ' failure msg holds the Unavailable XML, which is returned as is.
                    groupSiteList = CleanupGroupList(groupSiteList)
                    Dim msg As String
                    If Not GetSiteByType(onlineRes, groupSiteList, msg) Then
                        Return msg
                    End If
                Else
                    ' When a specific site was chosen, the primary site is removed from the list
                    ' of extra group sites. For {"A1","A2","A3"} with primary A2 the result is
                    ' {"A1","A3"}. The copy is one slot shorter than the input, so this relies on
                    ' the primary site being in the list exactly once.
                    If groupSiteList IsNot Nothing Then
                        Dim groupcount As Integer = groupSiteList.Count()
                        Dim tmplist(groupSiteList.GetUpperBound(0) - 1) As String
                        Dim i As Integer
                        For Each grp As String In groupSiteList
                            If grp <> onlineRes.RentalSpace.SiteNumber Then
                                tmplist(i) = grp
                                i = i + 1
                            End If
                        Next
                        groupSiteList = tmplist
                    End If
                End If

                Dim childFree As Boolean
                ' A group number above 1 with a real group name means the guest is joining an
                ' existing block. The stored placeholder reservation for that group and site, or
                ' the next one of that type, replaces the parsed request.
                If onlineRes.GroupReservationNumber > 1 And onlineRes.GroupName <> "N/A" Then
                    Dim adultCount As Integer = onlineRes.Adults
                    Dim childCount As Integer = onlineRes.Children
                    If reserveByType Then
                        onlineRes = WebReservationManager.GetNextGroupResByType(onlineRes.GroupReservationNumber, onlineRes.RentalSpace)
                    Else
                        onlineRes = WebReservationManager.GetGroupResByGroupNumSiteNum(onlineRes.GroupReservationNumber, onlineRes.RentalSpace.SiteNumber, onlineRes.RentalSpace.SiteType)
                        ' Apostrophes in the site number and type are doubled so the text stays
                        ' inside its SQL quotes.
                        Dim sqlStatement As String = "Select GuestID FROM ReservTbl WHERE GroupResNum = " & onlineRes.GroupReservationNumber & " AND SiteNum = '" & Replace(onlineRes.RentalSpace.SiteNumber, "'", "''") & "' AND ResType = '" & Replace(onlineRes.RentalSpace.SiteType, "'", "''") & "'"
                        Dim guestID As Integer
                        guestID = DatabaseManager.GetSingleNumberValue(sqlStatement, "GuestID")
                        ' Only a row whose GuestID is -2 can be taken. ConfirmWebReservation gives
                        ' that value to the unclaimed rows of a confirmed group, so any other
                        ' value means the site is already claimed and Unavailable is returned.
                        If guestID <> -2 Then
                            returnVal = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE>" & "<Status>Unavailable</Status>" & "<AMOUNT></AMOUNT>" & "<AMOUNTSURCHARGE></AMOUNTSURCHARGE>" & "<RESNUM>" & onlineRes.ReservationNumber & "</RESNUM>" & "</CGRESPONSE></DocumentElement>"
                            DebugLogging(returnVal)
                            Return returnVal
                        End If
                    End If
                    'Update the ID to the original 
                    onlineRes.WebReservationNumber = tmpWebRes
                    ' The placeholder row holds its own party counts. The counts from the request
                    ' are restored, and a new Guest with id -3 replaces the stored one. Notes are
                    ' made non-null so later saves have an object to work with.
                    onlineRes.Adults = adultCount
                    onlineRes.Children = childCount
                    onlineRes.Guest = New Guest
                    If onlineRes.Notes Is Nothing Then onlineRes.Notes = New ReservationNote
                    onlineRes.Guest.GuestID = -3
                    ' childFree sends this path to ProcessWebReservation as a group reservation
                    ' that already exists, so the placeholder row is updated instead of a new
                    ' reservation being created.
                    childFree = True
                End If
                DebugLogging("Finalize reservation hold")
                ' When Adults is 99, the hold is processed with True passed for availability and
                ' its pricing XML is thrown away, so the caller gets an empty string.
                If onlineRes.Adults = 99 Then
                    returnVal = ""
                    ProcessWebReservation(onlineRes, True)
                Else
                    If Not String.IsNullOrEmpty(onlineRes.GroupName) AndAlso onlineRes.GroupName <> "N/A" Then
                        If childFree Then
                            returnVal = ProcessWebReservation(onlineRes, False, True, True)
                        Else
                            If groupSiteList IsNot Nothing Then
                                For Each groupSite As String In groupSiteList
                                    DebugLogging("Group List: " & groupSite)
                                Next
                            End If
                            ' For a new group, the primary reservation's number becomes the group
                            ' number before ProcessGroupWebReservation creates the member
                            ' reservations.
                            onlineRes.GroupReservationNumber = onlineRes.ReservationNumber
                            returnVal = ProcessGroupWebReservation(onlineRes, groupSiteList)
                        End If
                    Else
                        ' Ordinary single reservation. The hold is created and its pricing XML
                        ' becomes the reply.
                        returnVal = ProcessWebReservation(onlineRes, False)
                    End If
                    DebugLogging("Finalize complete")
                End If
            End If
            Return returnVal
        Catch ex As Exception
            Dim trace As New StackTrace(ex, True)
            Dim frame As StackFrame
            frame = trace.GetFrame(0)
            ' The line number comes from the top stack frame and reads 0 when no debug symbols are
            ' deployed. The caller then gets an empty string, which ProcessRequest still encrypts.
            LogException("ResRequest Line: " & trace.GetFrame(0).GetFileLineNumber().ToString & " - " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Merges "site|count" entries that share a site, keeping the later entry in the position of
    ''' the first. {"A|2","B|1","A|3"} becomes {"A|3","B|1"}. An empty input returns Nothing, and a
    ''' Nothing input throws when the loop starts.
    ''' </summary>
    Private Function CleanupGroupList(ByVal groupList As String()) As String()
        Dim cleanList As String()
        Dim splitstr() As String
        Dim SiteNum As String
        Dim splitstr2() As String
        Dim x, y As Integer
        Dim entryfound As Boolean = False
        For Each str As String In groupList
            If cleanList Is Nothing Then
                ReDim cleanList(0)
                cleanList(0) = str
            Else
                ' Only the part before the first "|" is compared, so entries for the same site
                ' with different counts count as duplicates.
                splitstr = Split(str, "|")
                SiteNum = splitstr(0)
                For x = 0 To cleanList.GetUpperBound(0)
                    splitstr2 = Split(cleanList(x), "|")
                    If splitstr2(0) = SiteNum Then
                        cleanList(x) = str
                        entryfound = True
                        Exit For
                    End If
                Next
                ' y tracks the upper bound of cleanList. It grows by one only for a site not seen
                ' before.
                If Not entryfound Then
                    y = y + 1
                    ReDim Preserve cleanList(y)
                    cleanList(y) = str
                End If
            End If
            ' Reset for each entry, so a match on one entry does not stop the next one from being
            ' appended.
            entryfound = False
        Next
        Return cleanList
    End Function

    Private Function AddGuest(ByVal webRequest As String) As String
        ' Saves a guest parsed from the request and reports the GuestID property of that parsed
        ' object after the save.
        Dim newGuest As Guest = Utilities.ParseNewGuestRequest(webRequest)
        Dim guestID As Integer = GuestManager.Save(newGuest)
        DebugLogging("Post results")

        Dim resHead As String = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE>"
        Dim toReturn As String = resHead & "<GuestID>" & newGuest.GuestID & "</GuestID>" & "</CGRESPONSE></DocumentElement>"
        DebugLogging(toReturn)
        Return toReturn
    End Function

    ''' <summary>
    ''' Runs a site search and returns the result rows as XML, or an error document. Group searches
    ''' only check that the group exists. Other searches check both dates and run the holiday
    ''' minimum-stay rule, whose ValidationException lands in the handler below and becomes the
    ''' error message.
    ''' </summary>
    Private Function DoAvailability(ByVal webRequest As String) As String
        Dim criteria As SearchCriteria = Nothing
        Dim errorMessage As String = ""
        Try
            DebugLogging("Parse request")
            criteria = Utilities.ParseAvailabilityCriteria(webRequest)
            If criteria.IsGroupReservation Then
                ' For group searches, both the group name and the group number must match an
                ' existing reservation. If not, the guest gets the long group-not-found message.
                If Not GroupExists(criteria) Then
                    Return GetError("Unable to find group information. Please verify that the exact group name and group reservation number were entered correctly and try again. If this problem continues, please contact your group host.", criteria.ID)
                End If
            Else
                DebugLogging("Validate search criteria")
                If Not ValidateSearch(criteria) Then
                    DebugLogging("Request failed validation")

                    Return GetError("Error: Data parse failed", criteria.ID)
                End If
                errorMessage = ""
                ' The ValidationException thrown for a too-short holiday stay skips the search.
                ' The shown ValidateStay never assigns errorMessage, so it stays empty.
                ValidateStay(criteria, errorMessage)
            End If
            DebugLogging("Do site search")
            ' A UseAmpFilter of 1 makes DoReservationSearch use the UI variant of the availability
            ' procedure.
            Dim resultsData As DataTable = DoReservationSearch(criteria, systemSetup.UseAmpFilter = 1)
            DebugLogging("Site search finished")
            If resultsData IsNot Nothing Then
                If resultsData.Rows.Count > 0 Then
                    DebugLogging("Found " & resultsData.Rows.Count & " sites")
                    Dim writer As New StringWriter
                    ' IgnoreSchema writes only the row data, so the caller gets plain DataTable
                    ' XML with no inline schema.
                    resultsData.WriteXml(writer, XmlWriteMode.IgnoreSchema)
                    Dim skipDecrypt As Boolean = False
                    ' A rig width of 999 is answered with "No sites found" even when rows were
                    ' found.
                    If criteria.RigInfo.UnitWidth = 999 Then
                        DebugLogging("999 Error")
                        Return GetError("No sites found", criteria.ID)
                    Else
                        Return writer.ToString
                    End If
                Else
                    Return GetError("No sites found", criteria.ID)
                End If
            Else
                DebugLogging("No sites found")
                ' A Nothing search result returns an error holding errorMessage, which is empty on
                ' this path.
                Return GetError(errorMessage, criteria.ID)
            End If
        Catch ex As Exception
            Dim response As String = ""
            ' If parsing failed before criteria was set, the reply is an empty string instead of
            ' an error document.
            If criteria IsNot Nothing Then
                response = GetError(ex.Message, criteria.ID)
            End If
            LogException("DoAvailability error: " & ex.Message)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Builds the XML error document used by search and dispatch. The message text is placed
    ''' between the tags unescaped. The customerID argument is not written to the output.
    ''' </summary>
    Private Function GetError(ByVal errorMessage As String, ByVal customerID As String) As String
        Return "<?xml version=""1.0"" standalone=""yes""?>" & _
          System.Environment.NewLine & _
          "<DocumentElement>" & _
          System.Environment.NewLine & _
          "<Status>Error</Status>" & _
          System.Environment.NewLine & _
          "<ErrorMsg>" & errorMessage & "</ErrorMsg>" & _
          System.Environment.NewLine & _
          "</DocumentElement>"
    End Function

#End Region

#Region ">>  Sheppard Timer"

#Region ">>  Start of Sheppard Functions"

    ''' <summary>
    ''' Runs every tick. It tracks whether web reservations are on, handles the test-run switch,
    ''' sends the morning and evening reminders, and runs a once-a-minute block: hold cleanup,
    ''' connection test, IP update, status stamp, new-reservation count and backup. It also posts
    ''' operations data and reloads setup. The Static locals keep their values from tick to tick.
    ''' </summary>
    Private Sub SheppardTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles sheppardTimer.Elapsed
        Dim sheppardCommand As String = "Update WebResSetup SET ServiceTag = "
        Dim responseData As String = ""
        Dim sheppardinboundTest As String = ""
        Dim InBoundTest As String = ""
        Static lastMSG As String = ""
        Static tryCount As Integer = 0
        ' The two flags make sure each notification hour sends once a day. Sending at 6 clears the
        ' evening flag, and sending at 18 clears the morning flag. A failed send leaves the flag
        ' clear, so it is retried on the following ticks within the same hour.
        Static sentSixAMNotifications As Boolean
        Static sentSixEMNotifications As Boolean
        Try
            ' With no setup loaded, this tick only loads it. The enabled state is judged on the
            ' next tick.
            If systemSetup IsNot Nothing Then
                If systemSetup.RTWebResEnabled = 0 Then
                    If webDisabledLogged = False Then
                        LogException("Web reservations not enabled")
                        webDisabledLogged = True
                        webEnabledLogged = False
                        WebReservationsEnabled = False
                    End If
                Else
                    If webEnabledLogged = False Then
                        LogException("Web reservations enabled")
                        webDisabledLogged = False
                        webEnabledLogged = True
                        WebReservationsEnabled = True
                    End If
                End If
            Else
                LogException("SystemSetup not loaded. Loading now.")
                systemSetup = BusinessLogic.SystemSetupManager.GetSystemSetup()
                LogException("SystemSetup loaded")
            End If

            sheppardTickCount += 1
            ' A registry value of "1" is reset to "0" first so it runs once. TestMode then stops
            ' both the timer and the listener, so the service stays idle until it is restarted.
            If Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "TestRun", "0") = "1" Then
                Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "TestRun", "0")
                TestMode()
                Exit Sub
            End If
            If Now.Hour = 6 Or Now.Hour = 18 Then
                ' Nothing is sent while a backup is running. The hour check runs again on every
                ' tick, so sending starts on the first tick after the backup ends within that
                ' hour.
                If Not Utilities.BackupRunning Then
                    If Now.Hour = 6 And Not sentSixAMNotifications Then
                        If SendNotificationEmails() Then sentSixAMNotifications = True
                        sentSixEMNotifications = False
                    End If
                    If Now.Hour = 18 And Not sentSixEMNotifications Then
                        If SendNotificationEmails() Then sentSixEMNotifications = True
                        sentSixAMNotifications = False
                    End If
                End If
            End If
            ' The tick count keeps rising while a backup runs, so the once-a-minute block runs on
            ' the first tick after the backup ends.
            If sheppardTickCount >= 6 And Not Utilities.BackupRunning Then
                systemSetupReloadCount += 1
                ' Saves the current time as the ServiceRunStamp item, a heartbeat other code can
                ' read.
                If Not Utilities.BackupRunning Then BusinessLogic.SystemDataManager.SaveItem(New SystemData("ServiceRunStamp", "DBMaintenance", Now.ToString))
                If WebReservationsEnabled Then
                    ' Releases expired group holds and deletes unfinished reservations for every
                    ' web order, only while web reservations are enabled.
                    WebReservationManager.UnHoldExpiredGroupReservations()
                    WebReservationManager.DeleteIncompleteReservations()
                    If String.IsNullOrEmpty(customerID) Then
                        customerID = CStr(DatabaseManager.GetSingleNumberValue("Select CustID FROM SystemTbl2", "CustID"))
                    End If
                    If testConnectLogging Then DebugLogging("Before TestConnect call")
                    'Web Request
                    responseData = Utilities.WebRequestPost(WEB_REQUEST_URL_START & "/testconnectenc.php", "{""CID"":" & customerID & ", ""Data"":""" & Utilities.EncryptData("TestConnect") & """}")
                    If testConnectLogging Then DebugLogging("After TestConnect call, response = " & responseData)

                    Dim tmsg As String
                    If String.IsNullOrEmpty(responseData) Then
                        tmsg = "No response from:  " & WEB_REQUEST_URL_START & "/testconnectenc.php For CID:" & customerID
                        LogError(lastMSG, tmsg, tryCount)
                        sheppardinboundTest = "failure"
                    Else
                        ' ParseIPResponse returns the "ip" value and puts the "inboundconnect"
                        ' value into sheppardinboundTest. A reply without an ip key returns an
                        ' empty string.
                        InBoundTest = ParseIPResponse(responseData, sheppardinboundTest)
                    End If
                    'Only change the IP address if its not set to static in the registry
                    If Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "CWDev", "0") <> "1" Then
                        If Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "UseStaticIP", "0") <> "1" Then
                            If Not String.IsNullOrEmpty(InBoundTest) Then
                                ' The remote record and the registry are only updated when the
                                ' reported address differs from the stored one, so an unchanged IP
                                ' causes no calls.
                                If Globals.Tools.GetStoredIP() <> InBoundTest Then
                                    Utilities.PostURLSource(WEB_REQUEST_URL_START & "/UpdateIP.php?clientid=" & customerID & "&ip=" & InBoundTest)
                                    Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "WebIP", InBoundTest)
                                    WebIP = InBoundTest
                                End If
                            Else
                                ' A missing IP is logged and the test is marked failed, even if
                                ' inboundconnect said success.
                                tmsg = WEB_REQUEST_URL_START & "/testconnectenc.php?CID=" & customerID & " - " & responseData
                                LogError(lastMSG, tmsg, tryCount)
                                sheppardinboundTest = "failure"
                            End If
                        End If
                    End If
                    If Not String.IsNullOrEmpty(sheppardinboundTest) Then
                        If sheppardinboundTest.ToLower.Trim = "success" Then
                            ' Now is sent as SQL text, so the database fills in its own current
                            ' time.
                            sheppardCommand &= "Now"
                        ElseIf sheppardinboundTest.ToLower.Trim = "decryptfailure" Then
                            ' A decryption failure stamps a separate sentinel date. KeyOut is then
                            ' called, and a new key is only made with True when the remote side
                            ' answers "ok", case-insensitively.
                            sheppardCommand &= "#1/1/1993#"
                            Dim decryptfail As String = "TestConnect Decryption failure."
                            LogError(lastMSG, decryptfail, tryCount)
                            Dim ret As String = Utilities.PostURLSource(WEB_REQUEST_URL_START & "/KeyOut.php?clientid=" & customerID)
                            If ret.ToLower = "ok" Then
                                Utilities.GenerateNewEncryptionKey(True)
                                DebugLogging("encryption repair complete")
                            Else
                                DebugLogging("encryption repair failed, keyout did not return success")
                            End If
                        Else
                            ' Any other result, including the "failure" set above, stamps the same
                            ' sentinel date that SITE_DOWN holds.
                            sheppardCommand &= "#1/1/1991#"
                            Dim tsmg As String = "Test connect failure - Response: " & responseData
                            LogError(lastMSG, tsmg, tryCount)
                            If String.IsNullOrEmpty(InBoundTest) Then
                                tmsg = "No IP returned. InBoundTest value: " & sheppardinboundTest
                                LogError(lastMSG, tmsg, tryCount)
                            End If
                        End If
                    Else
                        DebugLogging("InboundTest is null or empty")
                        sheppardCommand &= "#1/1/1991#"
                    End If
                    ' The ServiceTag write is skipped while a backup runs, so the stamp keeps its
                    ' last value.
                    If Not Utilities.BackupRunning Then
                        DatabaseManager.ExecuteActionQuery(sheppardCommand)
                    End If
                End If
                If Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "CWDev", "0") <> "1" Then
                    ' The new-reservation count and the backup run every minute whether or not web
                    ' reservations are enabled. Both are skipped on dev installs, during a backup
                    ' and while an operations post is running.
                    If Not Utilities.BackupRunning And Not OpsDataPostRunning Then Utilities.CountNewReservations(customerID)
                End If
                If Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "CWDev", "0") <> "1" Then
                    If Not Utilities.BackupRunning And Not OpsDataPostRunning Then Utilities.DoDatabaseBackup()
                End If
                sheppardTickCount = 0
            End If
            ' Called on every tick. SendOpsData itself limits posting to once per hour.
            If Not Utilities.BackupRunning And OpsDataEnabled Then
                SendOpsData()
            End If
            ' Every third once-a-minute block reloads setup and re-reads the optional feature
            ' switches. CleanupErrorLog only acts on the first day of the month.
            If systemSetupReloadCount >= 3 And Not Utilities.BackupRunning Then
                systemSetup = BusinessLogic.SystemSetupManager.GetSystemSetup()
                EnableDisableOptionalFeatures()
                systemSetupReloadCount = 0
                CleanupErrorLog()
            End If
        Catch ex As OleDbException
            LogError(lastMSG, "DB Error: " & ex.Message, 0)
            ' Any database exception in a tick logs and ends the whole process with exit code 1.
            Environment.Exit(1)

        Catch ex As Exception
            ' Other exceptions are logged, and the next tick runs normally.
            LogError(lastMSG, "SheppardTimer: " & ex.ToString, tryCount)
        End Try
    End Sub

    ''' <summary>
    ''' Emails a reminder for each uncancelled, not-yet-reminded reservation checking in between two
    ''' days from now and ReminderDays from now. It returns True when it finished or had nothing to
    ''' do, so the caller marks the hour done. It returns False only on an exception, so the next
    ''' tick retries.
    ''' </summary>
    Private Function SendNotificationEmails() As Boolean
        Dim lastPoint As String = "0"
        Try
            Dim notificationData As systemDataList = BusinessLogic.SystemDataManager.GetItemsBySection("Notifications")
            Dim reminderText As String = BusinessLogic.SystemDataManager.GetItem("ReminderEmailBody").BigData
            ' These settings go through CDbl, so a missing or non-numeric value throws and the
            ' method returns False.
            Dim ignoreSeasonal As Boolean = CDbl(notificationData.GetItem("RemindersIgnoreSeasonal").Data) = 1
            Dim sendCCReminder As Boolean = CDbl(notificationData.GetItem("CCStayReminder").Data) = 1
            If CDbl(notificationData.GetItem("SendEmailReminders").Data) <> 1 Then Return True
            Dim reminderdate As String
            Dim sql As String
            Dim reservList As ReservationList
            ' The upper bound is today plus ReminderDays with the time dropped. With ReminderDays
            ' 7, reservations checking in between 2 and 7 days from now qualify, and both bounds
            ' are inclusive.
            Dim tmpDate As Date = DateAdd(DateInterval.Day, CInt(notificationData.GetItem("ReminderDays").Data), Now)
            tmpDate = tmpDate.Date
            reminderdate = tmpDate.ToShortDateString
            sql = "WHERE CheckIn >= #" & Now.AddDays(2).ToShortDateString & "# AND CheckIn <= #" & reminderdate & "# AND (Status <> 'Cancelled' or Status Is Null) AND (ReminderSent <> 1 or ReminderSent Is Null) "
            reservList = BusinessLogic.ReservationManager.GetReservations(sql)
            If reservList Is Nothing Then Return True
            If String.IsNullOrEmpty(reminderText) Then
                LogException("No reminder email body setup")
                Return True
            End If
            lastPoint = "3"
            DebugLogging("Found " & reservList.Count & " reservations to email")
            For Each r As Reservation In reservList
                Dim error1 As String = ""
                ' When seasonal reservations are ignored, reservations on the monthly charge rate
                ' get no reminder.
                If Not ignoreSeasonal OrElse CType(r, WebReservation).ChargeRate <> Globals.ENUMS.ChargeRate.monthly Then
                    lastPoint = "4"
                    If r.ReminderSent <> 1 Then
                        lastPoint = "5"
                        If Not String.IsNullOrEmpty(CType(r, WebReservation).Guest.Email) Then
                            Dim mail As New Email
                            mail.Subject = "Reminder of your upcoming stay at " & systemSetup.CGName
                            mail.ToAddress = CType(r, WebReservation).Guest.Email
                            mail.Body = reminderText & System.Environment.NewLine &
                                System.Environment.NewLine &
                                "Guest Name: " & CType(r, WebReservation).Guest.FullName & System.Environment.NewLine &
                                "Check In:   " & CType(r, WebReservation).CheckInDate & System.Environment.NewLine &
                                "Check Out:  " & CType(r, WebReservation).CheckOutDate
                            If systemSetup.ShowRSNum = 1 Then
                                mail.Body &= System.Environment.NewLine &
                                CType(r, WebReservation).RentalSpace.SiteType & ": " &
                                CType(r, WebReservation).RentalSpace.SiteNumber
                            End If
                            lastPoint = "5"
                            ' ReminderSent is set to 1 only after a successful send, so a failed
                            ' send is tried again on the next run.
                            If Utilities.SendEmail(mail, error1, sendCCReminder) Then
                                DatabaseManager.ExecuteActionQuery("Update ReservTbl Set ReminderSent = 1 WHERE ResNum = " & CType(r, WebReservation).ReservationNumber)
                                ResLogManager.saveItem(New ResLog(CType(r, WebReservation).ReservationNumber, "Stay reminder email sent", 0, r.Balance, "CW Connect"))
                            Else
                                LogException("Notificaiton SendEmail failure : " & error1)
                            End If
                        End If
                    End If
                End If
                ' The two-second pause runs for every reservation, skipped ones too. Thirty
                ' reservations take about a minute, which spans several timer ticks.
                Thread.Sleep(2000)
            Next

            Return True
        Catch ex As Exception
            LogException("Send Notification Error : " & lastPoint & " " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs only on the first day of a month. It copies errorLog.txt beside the database to a name
    ''' with today's short date, slashes replaced by dashes, and then deletes the original. If the
    ''' copy already exists, nothing happens, so the many calls that day rotate the log once. All
    ''' errors are swallowed, including a missing log file.
    ''' </summary>
    Private Sub CleanupErrorLog()
        If Now.Date.Day <> 1 Then Exit Sub
        Try
            Dim nowdate As String = Now.ToShortDateString
            nowdate = nowdate.Replace("/".ToCharArray, "-".ToCharArray)
            Dim mdbPath As String = Globals.Tools.GetDatabasePath()
            Dim dbinfo As New FileInfo(mdbPath)
            Dim exportLog As String = Path.Combine(dbinfo.DirectoryName, "errorLog.txt")
            Dim copyLog As String = Path.Combine(dbinfo.DirectoryName, "errorLog" & nowdate & ".txt")
            If File.Exists(copyLog) Then Exit Sub
            File.Copy(exportLog, copyLog)
            Thread.Sleep(2000)
            File.Delete(exportLog)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Customer ids below 1000 turn both optional features off. Otherwise each feature is on only
    ''' when its system data item reads "true" in any case. A missing item turns it off, and a
    ''' lookup exception keeps the previous state.
    ''' </summary>
    Private Sub EnableDisableOptionalFeatures()
        If systemSetup.CustID < 1000 Then
            OnlineBackupEnabled = False
            OpsDataEnabled = False
        Else
            Dim systemItem As SystemData
            'Online Backup 
            Try
                systemItem = BusinessLogic.SystemDataManager.GetItem("OnlineBackupEnabled")
                If systemItem IsNot Nothing Then
                    If systemItem.Data.ToLower = "true" Then
                        OnlineBackupEnabled = True
                    Else
                        OnlineBackupEnabled = False
                    End If
                Else
                    OnlineBackupEnabled = False
                End If
            Catch ex As Exception
                DebugLogging("Error validating OnlineBackupEnabled: Current state. " & OnlineBackupEnabled.ToString)
            End Try
            Try
                systemItem = BusinessLogic.SystemDataManager.GetItem("CWConnectEnabled")
                If systemItem IsNot Nothing Then
                    If systemItem.Data.ToLower = "true" Then
                        OpsDataEnabled = True
                    Else
                        OpsDataEnabled = False
                    End If
                Else
                    OpsDataEnabled = False
                End If
            Catch ex As Exception
                DebugLogging("Error validating CWConnectEnabled: Current state. " & OpsDataEnabled.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Posts operations data at most once per clock hour, using the registry time of the last
    ''' successful post of today's data. A missing or invalid value counts as one hour ago. Days
    ''' missed since the last post are posted first, then today.
    ''' </summary>
    Private Sub SendOpsData()
        Dim lastPost As String = Globals.Tools.GetHKLMRegistryValue(Globals.Constants.HKLM_Node, "CWConnectPost", "")
        Dim lastPostDate As Date
        If Not IsDate(lastPost) Then
            lastPostDate = DateAdd(DateInterval.Hour, -1, Now)
        Else
            lastPostDate = CType(lastPost, Date)
        End If
        ' Same day, different hour: today is posted again. Same day and same hour: nothing is
        ' sent. A stored time later than today also sends nothing.
        If lastPostDate.Date = Now.Date Then
            If lastPostDate.Hour <> Now.Hour Then
                CollectOpsData()
            End If
        ElseIf lastPostDate.Date < Now.Date Then
            If DateDiff(DateInterval.Day, lastPostDate, Now) = 1 Then
                ' A last post yesterday before 11:00 gets yesterday's data posted once more before
                ' today's. A post at 11:00 or later only triggers today's.
                If lastPostDate.Hour < 11 Then
                    CollectOpsData(lastPostDate)
                    CollectOpsData()
                Else
                    CollectOpsData()
                End If
            Else
                ' A gap of two or more days posts each day from the last posted day up to
                ' yesterday, then today. With a last post three days ago, that is four posts.
                Dim postDate As Date = lastPostDate
                Do While postDate.Date <> Now.Date
                    CollectOpsData(postDate)
                    postDate = DateAdd(DateInterval.Day, 1, postDate)
                Loop
                CollectOpsData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Date.MinValue tells the other overload to report on today.
    ''' </summary>
    Private Sub CollectOpsData()
        CollectOpsData(Date.MinValue)
    End Sub

    ''' <summary>
    ''' Gathers sales, receipts, occupancy and operations figures for one day and posts them as
    ''' JSON. The JSON is encrypted and wrapped with the customer id. OpsDataPostRunning blocks
    ''' overlapping runs and is cleared in Finally even after a failure. Only a successful post of
    ''' today's data updates the registry time that SendOpsData reads.
    ''' </summary>
    Private Sub CollectOpsData(ByVal runDate As Date)
        If OpsDataPostRunning Then Exit Sub
        If runDate = Date.MinValue Then runDate = Now
        Dim reportDate As String = runDate.ToShortDateString
        ' POS data is included only when the setup key has a POSY segment.
        Dim posEnabled As Boolean = GetPOSEnabled()
        OpsDataPostRunning = True
        Dim response As String = ""
        Dim stepPoint As String = "1"
        Try
            Try
                Dim taxes As TaxList = BusinessLogic.CostManager.GetTaxes(runDate)
                Dim sales As List(Of CWSale) = BusinessLogic.OperationsManager.GetTotalSalesData(reportDate, taxes, posEnabled)
                Dim receipts As List(Of CWReceipt) = BusinessLogic.OperationsManager.GetTotalReceiptData(reportDate, posEnabled)
                Dim occupancy As List(Of CWOccupancy) = BusinessLogic.OperationsManager.GetOccupancyData(reportDate)
                Dim operations As List(Of CWOperations) = BusinessLogic.OperationsManager.GetOperationsData(reportDate, posEnabled)
                stepPoint = "2"
                Dim opsData As New PhoneAppManagement(systemSetup.CustID, runDate)
                opsData.Sales = sales
                opsData.Receipts = receipts
                opsData.Occupancy = occupancy
                opsData.Operations = operations
                stepPoint = "3"
                ' The dashboard password goes inside the data that is encrypted before sending.
                opsData.CWConnectPW = BusinessLogic.SystemDataManager.GetItem("CWConnectPW").Data
                Dim serializer As New JavaScriptSerializer
                Dim opsJson As String = serializer.Serialize(opsData)
                Dim postRequest As New GenericResponse(systemSetup.CustID, Utilities.EncryptData(opsJson))
                response = Utilities.SendRequest(WEB_REQUEST_CONNECT_URL_START & "/UpdateDashboard.php", serializer.Serialize(postRequest))
                ' The reply is matched by substring, ignoring case. Any text other than the two
                ' known markers is just logged, so the same hour is tried again on the next tick.
                If response.ToLower.Contains("successfully updated") Then
                    If runDate.Date = Now.Date Then Globals.Tools.SetHKLMRegistryValue(Globals.Constants.HKLM_Node, "CWConnectPost", CStr(Now))
                ElseIf response.ToLower.Contains("decryptionfailure") Then
                    DebugLogging("Ops Data encryption failure, attempting repair")
                    ' On a remote decryption failure the remote key is reset and a new local key
                    ' is made. The data itself waits for the next attempt.
                    Utilities.PostURLSource(WEB_REQUEST_URL_START & "/KeyOut.php?clientid=" & customerID)
                    Utilities.GenerateNewEncryptionKey(True)
                Else
                    DebugLogging("Ops Data failure: " & response)
                End If
            Catch ex As Exception
                ' stepPoint shows how far the gathering got, 1 to 3, and response shows the remote
                ' reply, if any.
                DebugLogging("Ops Data Post failure: " & stepPoint & " " & response & System.Environment.NewLine & ex.Message)
            End Try
        Finally
            OpsDataPostRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Splits the setup key on dashes and returns True if any segment is POSY in any case. For
    ''' "AB-posy-12" it returns True.
    ''' </summary>
    Private Function GetPOSEnabled() As Boolean
        Dim keyParts As String() = Split(systemSetup.CleanKey, "-")
        For Each keyPart As String In keyParts
            If keyPart.ToUpper = "POSY" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Parses a query-string style reply. Keys are compared without case, and each value is the
    ''' text between the first and second "=". Only inboundconnect and ip are taken, and a later
    ''' duplicate overwrites an earlier one. InboundTest is left unchanged if its key is missing.
    ''' </summary>
    Private Function ParseIPResponse(ByVal response As String, ByRef InboundTest As String) As String
        Dim pairs() As String
        Dim keyValue() As String
        Dim ipAddress As String = ""
        pairs = Split(response, "&")
        For i As Integer = 0 To pairs.GetUpperBound(0)
            keyValue = Split(pairs(i), "=")
            Select Case keyValue(0).ToLower
                Case "inboundconnect"
                    InboundTest = keyValue(1)
                Case "ip"
                    ipAddress = keyValue(1)
            End Select
        Next
        Return ipAddress
    End Function

    ''' <summary>
    ''' True when at least one reservation has both the group number and the group name. Val
    ''' followed by CLng turns "12abc" into 12 and an empty number into 0.
    ''' </summary>
    Private Function GroupExists(ByVal criteria As SearchCriteria) As Boolean
        Dim dt As DataTable
        Dim groupName As String = criteria.GroupName.Replace("'", "''")
        Dim sql As String = "Select top 1 ResNum, CheckIn, CheckOut From ReservTbl WHERE GroupResNum = " & CLng(Val(criteria.GroupResNumber)) & " AND GroupName = '" & groupName & "'"
        dt = DatabaseManager.GetTable(sql)
        If dt Is Nothing Then
            Return False
        Else
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

#End Region

#Region "Load testing and unit testing"

    ''' <summary>
    ''' Runs one availability search with the request text set just above. On the first non-empty
    ''' reply it stops this timer and throws.
    ''' </summary>
    Private Sub LoadTestTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles loadTestTimer.Elapsed
        Dim request As String = "SiteType=Campsite&InDate=10/10/2024&OutDate=10/11/2024&Elec=&Wat=&Sew=&Cab=&Phone=&Amps=&showall=yes&riglength=15&rigwidth=12&rigtype=RV&WONum=2031609&groupname=&groupresnum=&campsitetype=Any&cabintype=Any&roomtype=Any&reservebytype=0&rigamps=30&pets=0&2ndAC=0"
        request = "Site=C3&SiteType=Campsite&InDate=10/10/2024&OutDate=10/11/2024&Adults=2&Children=0&FreeChildren=0&Pets=0&WONum=2027619&groupname=GCID Test&groupblocksitelist=C3&groupresnum=&vehicles=&discount=None&reservebytype=0&riglength=42&rigwidth=11&rigtype=Fifth Wheel&rigamps=20&2ndAC=1&sitefee=0&tow=None&slides=&year=0&plateinfo="
        Dim response As String = DoAvailability(request)
        If Not String.IsNullOrEmpty(response) Then
            DebugLogging("Load test complete")
            loadTestTimer.Stop()
            Throw New Exception("Load test complete")
        End If
        Try
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer and the listener, clears expired holds, and then runs a hold request
    ''' followed by a confirmation request through ReservationRequest. The replies are thrown away.
    ''' After this the service takes no more requests until it is restarted.
    ''' </summary>
    Private Sub TestMode()
        sheppardTimer.Stop()
        listener.StopListening()

        WebReservationManager.UnHoldExpiredGroupReservations()
        WebReservationManager.DeleteIncompleteReservations()
        Dim request As String = "SiteType=Campsite&InDate=10/10/2024&OutDate=10/11/2024&Elec=&Wat=&Sew=&Cab=&Phone=&Amps=&showall=yes&riglength=32&rigwidth=12&rigtype=Camper&WONum=2076074&groupname=&groupresnum=&campsitetype=Any&cabintype=Any&roomtype=Any&sliptype=Any&reservebytype=0&rigamps=30&pets=0&2ndAC=0&slides=&tow=None&year=0&plateinfo="
        request = "Site=49&SiteType=Campsite&InDate=12/25/2024&OutDate=12/26/2024&Adults=2&Children=0&FreeChildren=0&Pets=0&WONum=1056&groupname=&groupblocksitelist=1&groupresnum=&vehicles=0&discount=None&reservebytype=0&riglength=22&rigwidth=8&rigtype=Motor Home&rigamps=30&2ndAC=0&sitefee=0&tents="
        Dim response As String = ReservationRequest(request)
        request = "mode=confirmres&WONum=2513335&lastname=Sample&firstname=Jane&address=100 Main St&city=Springfield&state=SD&country=USA&postalcode=00000&phone=(555) 555-0100&email=guest@mail.example&rigtype=Pull Behind&riglength=27&rigwidth=&rigamps=30&2ndAC=0&payamount=$260.98&webrescharge=2&testmode=FALSE&responsetext=0&transactionid=100000000001&approvalcode=000000&cardnum=XXXX0000&cardtype=VISA&alias=0000000000000000&expdate=0328&amount=260.98&debit=0&profileid=&savecard=N&NameOnCard=Jane Q Sample&groupname=&groupresnum=0&resnum=164314&notes=&employee=&slides=&year=&plateinfo=&savecard=N&tow=None&vehyear=&vehmake=&vehplate=&vehstate=&vehcolor=&rigstate="

        response = ReservationRequest(request)

    End Sub

#End Region

#End Region

#Region ">> Reservation Process"

    ''' <summary>
    ''' Confirms a held reservation with a payment and returns the status XML. A guest first name of
    ''' "ConfirmFail" forces a ConfirmFailed reply without touching any data. An already-confirmed
    ''' reservation returns an empty string, and other failures return ConfirmFailed.
    ''' </summary>
    Private Function ConfirmWebReservation(ByVal onlineRes As WebRes.BO.BusinessObjects.WebReservation, ByVal payment As Credit, ByRef success As Boolean, ByVal saveCCData As Boolean) As String
        Dim cancelConfirm As Boolean
        Dim strStatus As String = ""
        Dim confirmStatus As String
        Dim surchargeLog As ResLog
        If onlineRes.Guest.FirstName = "ConfirmFail" Then
            confirmStatus = "ConfirmFailed"
        Else
            'Normal Guest Confirmation
            If payment.CCSurcharge > 0 Then
                ' The surcharge is added before the confirmation, using the description of the
                ' "Credit" charge item or "Processing Fee" when that item is missing. surchargeLog
                ' receives the log entry, which is then handed to the confirmation.
                Dim surchageitem As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("Credit")
                Dim tmpRes As Reservation = BusinessLogic.ReservationManager.GetReservation(onlineRes.ReservationNumber)
                If tmpRes IsNot Nothing Then
                    If surchageitem Is Nothing Then
                        Utilities.AddCCSurcharge(onlineRes.ReservationNumber, "Processing Fee", payment.CCSurcharge, tmpRes.Balance, False, surchargeLog)
                    Else
                        Utilities.AddCCSurcharge(onlineRes.ReservationNumber, surchageitem.Description, payment.CCSurcharge, tmpRes.Balance, False, surchargeLog)
                    End If
                End If
            End If
            DebugLogging("Before confirm")
            ' cancelConfirm and strStatus come back through ByRef arguments. RTWebResAmountMethod
            ' is the same deposit method ProcessWebReservation uses.
            If WebReservationManager.ConfirmWebReservation(onlineRes, payment, cancelConfirm, strStatus, systemSetup.RTWebResAmountMethod, surchargeLog, saveCCData) Then
                'Update the group reservations GuestID and release any hold on the reservation
                If Not String.IsNullOrEmpty(onlineRes.GroupName) And onlineRes.GroupName <> "N/A" Then
                    ' After a group confirms, the paid reservation's WebTransDate is cleared. Rows
                    ' of the same web order and group still at GuestID -1 become -2, which marks
                    ' them as open slots that later joiners in ReservationRequest and
                    ' GetGroupAvailability look for. Group rows without a GCID get the paying
                    ' guest's id.
                    Dim groupName As String = onlineRes.GroupName.Replace("'", "''")
                    DatabaseManager.ExecuteActionQuery("Update ReservTbl Set WebTransDate = Null WHERE ResNum = " & onlineRes.ReservationNumber)
                    DebugLogging("Adding hold to remaining group reservations")
                    DatabaseManager.ExecuteActionQuery("Update ReservTbl Set WebTransDate = Null, GuestID = -2 WHERE GuestID = -1 AND WebOrderNumber = " & onlineRes.WebReservationNumber & " AND GroupName = '" & groupName & "'")
                    DatabaseManager.ExecuteActionQuery("Update ReservTbl Set GCID = " & onlineRes.Guest.GuestID & " WHERE GCID = 0 AND WebOrderNumber = " & onlineRes.WebReservationNumber & " AND GroupName = '" & groupName & "'")
                End If

                DebugLogging("Reservation confirmed")
                confirmStatus = "Confirmed"
                DebugLogging("Confirm successful")
                success = True
            Else
                success = False
                If cancelConfirm Then
                    DebugLogging("Confirm canceled, reservation already exists")
                    Return "" 'this avoids sending an error back to the web server if the reservation already is confirmed. The server can send a non-error confirmation message back to the web user
                Else
                    DebugLogging("Confirm not successful")
                    LogException("Error - " & strStatus)
                    confirmStatus = "ConfirmFailed"
                End If
            End If
        End If
        DebugLogging("Post confirm reservation results")
        Dim responseHeader As String = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE>"
        Dim returnVal As String
        ' The status XML reports the stored check-in and check-out dates along with the
        ' reservation number.
        returnVal = responseHeader & "<STATUS>" & confirmStatus & "</STATUS>" &
                    "<RESNUM>" & onlineRes.ReservationNumber & "</RESNUM>" &
                    "<CHECKIN>" & onlineRes.CheckInDate & "</CHECKIN>" &
                    "<CHECKOUT>" & onlineRes.CheckOutDate & "</CHECKOUT>" &
                    "</CGRESPONSE></DocumentElement>"
        DebugLogging(returnVal)
        Return returnVal
    End Function

    ''' <summary>
    ''' Turns a by-type request into a concrete site, and when a group list is given, into concrete
    ''' sites for every group entry. The list entries are "subtype|count". It returns False with
    ''' Unavailable XML in returnVal when the primary site or any entry's count cannot be filled.
    ''' </summary>
    Private Function GetSiteByType(ByRef onlineRes As WebReservation, ByRef groupSiteList As String(), ByRef returnVal As String) As Boolean
        Dim sc As New SearchCriteria
        Dim splitstr() As String
        Dim NewList(0) As String
        Dim sitenum As String = onlineRes.RentalSpace.SiteNumber
        Dim listIndex As Integer
        Dim us As String
        Dim uscast As String
        Dim origtype As String = onlineRes.RentalSpace.SiteType
        Dim result As DataTable
        Dim unavailData As String = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE>" &
            "<Status>Unavailable</Status>" &
            "<AMOUNT>" & Format(0, "#.00") & "</AMOUNT>" &
            "<RESNUM>" & onlineRes.ReservationNumber & "</RESNUM>" &
            "</CGRESPONSE></DocumentElement>"
        ' A named group with no check-out date takes both dates from the first reservation of that
        ' group number.
        If Not onlineRes.GroupName = "N/A" And onlineRes.CheckOutDate = #12:00:00 AM# Then
            Dim dt As DataTable
            dt = DatabaseManager.GetTable("Select Top 1 * FROM  ReservTbl WHERE GroupResNum = " & onlineRes.GroupReservationNumber)
            If dt Is Nothing Then
                returnVal = unavailData
                Return False
            Else
                onlineRes.CheckInDate = dt.Rows(0).Item("CheckIn")
                onlineRes.CheckOutDate = dt.Rows(0).Item("CheckOut")
            End If
        End If
        sc.StartDate = onlineRes.CheckInDate
        sc.EndDate = onlineRes.CheckOutDate
        sc.SpaceType = onlineRes.RentalSpace.SiteType
        ' In by-type requests the site number holds the subtype, so it becomes SubType for the
        ' search.
        sc.SubType = onlineRes.RentalSpace.SiteNumber
        sc.RigInfo.UnitLength = onlineRes.CampingUnit.UnitLength
        sc.RigInfo.UnitWidth = onlineRes.CampingUnit.UnitWidth
        sc.RigInfo.UnitType = onlineRes.CampingUnit.UnitType
        sc.RigInfo.UnitYear = onlineRes.CampingUnit.UnitYear
        sc.RigInfo.PlateInfo = onlineRes.CampingUnit.PlateInfo
        sc.ReserveByType = False
        sc.HookUps.ShowAll = True

        result = DoReservationSearch(sc, systemSetup.UseAmpFilter = 1)
        If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
            ' The first column of the first result row is taken as the site number. us and uscast
            ' record the chosen site and its subtype so it is not handed out again to a group
            ' entry.
            onlineRes.RentalSpace = BusinessLogic.SiteManager.GetSite(CType(result.Rows(0).Item(0), String), onlineRes.RentalSpace.SiteType)
            us = onlineRes.RentalSpace.SiteNumber
            uscast = sc.SubType
        Else
            returnVal = unavailData
            Return False
        End If
        ' Ends here when there is no group or the cleaned list has an empty first entry. The list
        ' must not be Nothing.
        If onlineRes.GroupName = "N/A" Or String.IsNullOrEmpty(groupSiteList(0)) Then
            Return True
        Else
            Dim count As Integer = 0
            For Each s As String In groupSiteList
                splitstr = Split(s, "|")
                If splitstr(0).ToLower = sitenum.ToLower Then
                    ' The primary site already fills one slot of its own subtype, so that entry's
                    ' count drops by one. With primary subtype "Pull" and {"Pull|3","Back|2"}, two
                    ' more Pull sites and two Back sites are needed, a total of 4.
                    splitstr(1) = Val(splitstr(1)) - 1
                End If
                count += Val(splitstr(1))
                Dim loopcount As Integer = 1
                If Val(splitstr(1)) > 0 Then
                    sc.SubType = splitstr(0)
                    result = DoReservationSearch(sc, systemSetup.UseAmpFilter = 1)
                    If result IsNot Nothing Then
                        ' An entry is filled only when the search returned at least as many rows
                        ' as its count. Otherwise it adds nothing, and the total check below
                        ' fails.
                        If result.Rows.Count >= splitstr(1) Then
                            For Each dr As DataRow In result.Rows
                                ' Skips the primary site when it shows up again under its own
                                ' subtype. loopcount stops each entry after exactly its count of
                                ' sites.
                                If Not (sc.SubType = uscast And dr(0) = us) Then
                                    ReDim Preserve NewList(listIndex)
                                    NewList(listIndex) = CStr(dr(0))
                                    listIndex = listIndex + 1
                                    If loopcount = Val(splitstr(1)) Then
                                        Exit For
                                    End If
                                    loopcount = loopcount + 1
                                End If
                            Next
                        End If
                    Else
                        returnVal = unavailData
                        Return False
                    End If
                End If
            Next
            ' Success needs the collected list's upper bound to equal the total count minus one.
            ' In the example, four sites give indices 0 to 3. The caller's list is then replaced
            ' by concrete site numbers.
            If NewList.GetUpperBound(0) = count - 1 Then
                groupSiteList = NewList
                Return True
            Else
                returnVal = unavailData
                Return False
            End If
        End If


    End Function

    Private Function ProcessGroupWebReservation(ByVal onlineRes As BO.BusinessObjects.WebReservation, ByVal groupSites As String()) As String
        'handle Group reservations
        Return ProcessGroupWebReservation(onlineRes, groupSites, False)
    End Function

    ''' <summary>
    ''' Creates the primary hold as member 1 of N with GuestID -1, then one hold per group site as
    ''' members 2 to N, each with a new Guest, one adult and no children. If any hold is
    ''' unavailable, the whole group is deleted. Only the primary's pricing XML is returned. A list
    ''' of three sites gives GroupCount 4.
    ''' </summary>
    Private Function ProcessGroupWebReservation(ByVal onlineRes As BO.BusinessObjects.WebReservation, ByVal groupSites As String(), ByVal isTest As Boolean) As String
        'handle Group reservations
        Dim siteAvailable As Boolean
        Dim response As String
        Dim curSiteNumber As Integer = 1
        Dim siteResponse As String
        Dim deleteConfirmations As Boolean
        Dim totalGroupCount As Integer = 1
        If groupSites IsNot Nothing Then totalGroupCount = groupSites.Count + 1
        onlineRes.GroupNumber = 1
        onlineRes.GroupCount = totalGroupCount
        onlineRes.Guest.GuestID = -1
        response = ProcessWebReservation(onlineRes, siteAvailable)
        ' The group number is read after the primary hold is made, and every member points to it.
        Dim masterResNum As Integer = onlineRes.GroupReservationNumber
        If Not siteAvailable Then
            deleteConfirmations = True
        Else
            If groupSites IsNot Nothing Then
                For Each groupSite As String In groupSites
                    curSiteNumber = curSiteNumber + 1
                    onlineRes.GroupNumber = curSiteNumber
                    onlineRes.GroupCount = totalGroupCount
                    onlineRes.GroupReservationNumber = masterResNum
                    onlineRes.RentalSpace.SiteNumber = groupSite
                    onlineRes.Guest = New Guest
                    onlineRes.Adults = 1
                    onlineRes.Children = 0
                    ' isGroupReservation is True here, so CreateTempWebRes keeps the master group
                    ' number instead of copying the member's own reservation number into it.
                    siteResponse = ProcessWebReservation(onlineRes, siteAvailable, True, False, False)
                    If Not siteAvailable Then
                        deleteConfirmations = True
                        Exit For
                    End If
                Next
            End If
        End If
        ' Any member failure or a failed primary deletes every reservation under the group number,
        ' so no partial block is left.
        If deleteConfirmations Then WebReservationManager.DeleteGroupReservation(onlineRes.GroupReservationNumber)
        Return response
    End Function

    Private Function ProcessWebReservation(ByRef onlineRes As BO.BusinessObjects.WebReservation, ByRef isAvailable As Boolean) As String
        Return ProcessWebReservation(onlineRes, isAvailable, False, False)
    End Function

    Private Function ProcessWebReservation(ByRef onlineRes As BO.BusinessObjects.WebReservation, ByRef isAvailable As Boolean, ByVal isGroupReservation As Boolean, ByVal exists As Boolean) As String
        Return ProcessWebReservation(onlineRes, isAvailable, isGroupReservation, exists, False)
    End Function

    ''' <summary>
    ''' Creates or updates the hold and prices the stay from the cost list plus discounts, fees,
    ''' vehicles and tents. It writes Balance and the requested deposit to the reservation and
    ''' returns XML with one Rate row per priced item. When the hold fails, only the status and zero
    ''' amounts are returned. On an exception it returns Nothing.
    ''' </summary>
    Private Function ProcessWebReservation(ByRef onlineRes As BO.BusinessObjects.WebReservation, ByRef isAvailable As Boolean, ByVal isGroupReservation As Boolean, ByVal exists As Boolean, ByVal IsTest As Boolean) As String
        Dim lastPoint As String = "0"
        Try
            Dim returnVal As String
            ' In test mode no hold is made and the status stays empty.
            If IsTest Then
                isAvailable = False
            Else
                If CreateTempWebRes(onlineRes, isAvailable, isGroupReservation, exists) Then
                    DebugLogging("Hold successful")
                    returnVal = "HoldSuccessful"
                Else
                    ' A failed hold with isAvailable False means the site was taken. A failed hold
                    ' with isAvailable True means the save failed, and it is then marked
                    ' unavailable so no pricing runs.
                    If Not isAvailable Then
                        DebugLogging("Site now unavailable")
                        returnVal = "Unavailable"
                    Else
                        DebugLogging("Unable to create a hold")
                        returnVal = "HoldFailed"
                        isAvailable = False
                    End If
                End If
            End If
            lastPoint = "1"
            'Get rate information
            Dim stayLength As Integer
            Dim costdetail As String = ""
            Dim siteRateCount As Integer = 0
            Dim rateCodeCount As Integer
            Dim baseCosts As Single
            Dim amtdepositamount As Single
            Dim amtdepositAmountSUR As Single
            If isAvailable Then
                DebugLogging("Collecting rate information")
                ' DateDiff counts nights, so a check-in and check-out on consecutive days give 1.
                stayLength = DateDiff(DateInterval.Day, onlineRes.CheckInDate, onlineRes.CheckOutDate)
                onlineRes.ChargeRate = Globals.ENUMS.ChargeRate.Daily
                ' More than six nights with weekly rates turned on switches to the weekly charge
                ' rate.
                If stayLength > 6 And systemSetup.WeeklyRates = 1 Then onlineRes.ChargeRate = Globals.ENUMS.ChargeRate.weekly
                lastPoint = "2"
                DebugLogging("Getting Costs")
                Dim costList As CostObjectList = CostManager.GetCosts(onlineRes, True, -1)
                Dim chargeList As CampChargeList = CampChargeManager.GetCampCharges(costList, onlineRes.CheckInDate)
                ' Camp charges are only saved for new holds, so updating an existing group
                ' placeholder does not save its charges again.
                If Not exists Then CampChargeManager.Save(chargeList)
                adultCharges = False
                childCharges = False
                petCharges = False
                Dim resTotalAmount As Single = 0
                Dim resDeductionAmount As Single
                Dim vehicleCharge As Single
                Dim webCharge As Single
                costdetail = ""
                ' First pass only decides which optional columns any cost needs. rateCodeCount
                ' counts costs whose LastCode starts with 7 or 6, and those days are taken out of
                ' the daily deposit divisor below.
                For Each cost As CostObject In costList
                    If cost.ExtraAdultCost > 0 Then adultCharges = True
                    If cost.ExtraChildrenCost > 0 Then childCharges = True
                    If cost.PetCharges > 0 Then petCharges = True
                    If cost.LastCode.StartsWith("7") Or cost.LastCode.StartsWith("6") Then rateCodeCount += 1
                Next
                lastPoint = "3"
                ' The first Rate row is a header whose cells hold column titles. Every later row
                ' must include the same optional columns.
                costdetail &= "<Rate>"
                costdetail &= "<DateRange>Dates</DateRange>"
                costdetail &= "<StayLength>Length</StayLength>"
                costdetail &= "<ChargeRate>Rate</ChargeRate>"
                costdetail &= "<RateCode>Description</RateCode>"
                If adultCharges Then costdetail &= "<AdultCharge>Adult Charge</AdultCharge>"
                If childCharges Then costdetail &= "<ChildCharge>Child Charge</ChildCharge>"
                If petCharges Then costdetail &= "<PetCharge>Pets</PetCharge>"
                costdetail &= "<SubTotal>Sub Total</SubTotal>"
                costdetail &= "</Rate>"
                For Each cost As CostObject In costList

                    ' Only costs with a site or day amount get a row and add to the total.
                    If cost.SiteCost > 0 Or cost.DayCost > 0 Then
                        If cost.DateRange = "" Then cost.DateRange = "-"
                        costdetail &= "<Rate>"
                        costdetail &= "<DateRange>" & cost.DateRange & "</DateRange>"
                        costdetail &= "<StayLength>" & cost.DayCount & "</StayLength>"
                        costdetail &= "<ChargeRate>" & Format(cost.SiteCost, "Currency") & "</ChargeRate>"
                        costdetail &= "<RateCode>" & cost.LastCode & "</RateCode>"
                        If adultCharges Then costdetail &= "<AdultCharge>" & Format(cost.ExtraAdultCost, "Currency") & "</AdultCharge>"
                        If childCharges Then costdetail &= "<ChildCharge>" & Format(cost.ExtraChildrenCost, "Currency") & "</ChildCharge>"
                        If petCharges Then costdetail &= "<PetCharge>" & Format(cost.PetCharges, "Currency") & "</PetCharge>"
                        costdetail &= "<SubTotal>" & Format(cost.DayCost, "Currency") & "</SubTotal>"
                        costdetail &= "</Rate>"
                        resTotalAmount += cost.DayCost
                        If siteRateCount = 0 Then
                            If onlineRes.ChargeRate = Globals.ENUMS.ChargeRate.Daily Then
                                baseCosts = cost.SiteCost
                            ElseIf onlineRes.ChargeRate = Globals.ENUMS.ChargeRate.weekly Then
                                baseCosts = cost.SiteCost / 7
                            ElseIf onlineRes.ChargeRate = Globals.ENUMS.ChargeRate.monthly Then
                                baseCosts = cost.SiteCost / 30
                            End If
                        End If
                        siteRateCount += 1
                    End If
                Next
                lastPoint = "4"
                resDeductionAmount = 0
                ' The discount is applied only when named and allowed, and before the fees, so the
                ' fees are added to the discounted total.
                If Not String.IsNullOrEmpty(onlineRes.DiscountName) Then
                    If CostManager.DiscountAllowed(0, onlineRes) Then costdetail &= AddWebDiscount(resTotalAmount, onlineRes, resDeductionAmount)
                End If
                lastPoint = "5"
                webCharge = 0
                ' The booking fee, cleaning fee and guarantee-space fee all add to webCharge as
                ' well as the total. The deposit formulas below treat webCharge as always due in
                ' full.
                If Not String.IsNullOrEmpty(systemSetup.BookingFeeCharge) Then costdetail &= AddWebResCharge(systemSetup.BookingFeeCharge, resTotalAmount, onlineRes, webCharge, Now)
                If Not String.IsNullOrEmpty(onlineRes.RentalSpace.CleanFee) Then costdetail &= AddWebResCharge(onlineRes.RentalSpace.CleanFee, resTotalAmount, onlineRes, webCharge, onlineRes.CheckInDate)
                If onlineRes.SiteRequestFee = 1 Then costdetail &= AddWebResCharge("", resTotalAmount, onlineRes, webCharge, "GuaranteeSpace", Date.Now)
                vehicleCharge = 0
                If Not String.IsNullOrEmpty(systemSetup.VehicleCharge) Then
                    ' Vehicle and tent charges add to the total but not to webCharge, so the daily
                    ' and percent deposits count them as part of the stay.
                    If onlineRes.VehicleCount > 0 Then costdetail &= AddVehicleCharge(resTotalAmount, onlineRes, vehicleCharge)
                End If
                Dim tentCharge As Single = 0
                If Not String.IsNullOrEmpty(systemSetup.ExtraTentCharge) Then
                    If onlineRes.Tents > 0 Then costdetail &= AddWebResCharge(systemSetup.ExtraTentCharge, resTotalAmount, onlineRes, tentCharge, onlineRes.CheckInDate)
                End If
                lastPoint = "6"
                ' Closing total row. Its SubTotal holds the full total after the discount and
                ' every fee.
                costdetail &= "<Rate>"
                costdetail &= "<DateRange>-</DateRange>"
                costdetail &= "<StayLength>-</StayLength>"
                costdetail &= "<ChargeRate>-</ChargeRate>"
                costdetail &= "<RateCode>Total</RateCode>"
                If adultCharges Then costdetail &= "<AdultCharge>-</AdultCharge>"
                If childCharges Then costdetail &= "<ChildCharge>-</ChildCharge>"
                If petCharges Then costdetail &= "<PetCharge>-</PetCharge>"
                costdetail &= "<SubTotal>" & Format(resTotalAmount, "Currency") & "</SubTotal>"
                costdetail &= "</Rate>"
                Dim amountMethod As Integer = systemSetup.RTWebResAmountMethod
                Dim amount As Single = systemSetup.RTWebResAmount
                Dim rates As RuleList = RateRulesManager.GetRateRules()
                Dim calcAmount As Single
                Dim lengthMultiplier As Integer
                If rates IsNot Nothing Then
                    ' The deposit method, amount and length multiplier go to ApplyDepositRules
                    ' only when rate rules exist. Without rules the multiplier stays 0.
                    CostManager.ApplyDepositRules(amountMethod, amount, calcAmount, lengthMultiplier, onlineRes, onlineRes.CheckInDate, rates)
                End If
                lastPoint = "7"
                ' Examples with a total of 330, webCharge 30 and 3 nights. Method 1 with one
                ' deposit day: 300/3×1+30 = 130. Method 3 at 25 percent: 300×0.25+30 = 105. Method
                ' 0: the amount plus 30. Methods 2 and 5: the full 330. Method 4 takes method 1's
                ' result and multiplies it by lengthMultiplier.
                Select Case amountMethod
                    Case 0 'flat fee
                        amtdepositamount = amount + webCharge
                    Case 1  'daily rate
                        ' Raises the shared setup value to at least one day, which also affects
                        ' later calls.
                        If systemSetup.DefaultDepositDays < 1 Then systemSetup.DefaultDepositDays = 1
                        If stayLength > 1 Then
                            amtdepositamount = ((resTotalAmount - webCharge) / (stayLength - rateCodeCount)) * systemSetup.DefaultDepositDays + webCharge
                        Else
                            ' Stays of one night, or zero, ask for the whole total as the deposit.
                            amtdepositamount = resTotalAmount 'get full amount due for day usage
                        End If
                    Case 2  'full amount
                        amtdepositamount = resTotalAmount
                    Case 3  'percent
                        ' The percent comes from systemSetup.RTWebResAmount directly, not from the
                        ' amount ApplyDepositRules may have changed.
                        amtdepositamount = ((resTotalAmount - webCharge) * (systemSetup.RTWebResAmount / 100)) + webCharge
                    Case 4  'Rate Rule
                        If stayLength > 1 Then
                            amtdepositamount = ((resTotalAmount - webCharge) / (stayLength - rateCodeCount)) * systemSetup.DefaultDepositDays + webCharge
                        Else
                            amtdepositamount = resTotalAmount 'get full amount due for day usage
                        End If
                        amtdepositamount *= lengthMultiplier
                    Case 5
                        amtdepositamount = resTotalAmount
                End Select
                Dim ratedcode As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("Credit")
                lastPoint = "8"
                If ratedcode IsNot Nothing Then
                    ' The surcharged deposit is the deposit raised by the Credit item's percent. A
                    ' deposit of 130 at 3 percent gives 133.90. With no item or a zero percent it
                    ' stays 0.
                    If ratedcode.Amount > 0 Then amtdepositAmountSUR = amtdepositamount * ((ratedcode.Amount / 100) + 1)
                End If
                ' Balance is set to the full priced total, and DepositAmountRequested to the
                ' deposit worked out above.
                Dim strSQL As String = "Update ReservTbl Set Balance = " & resTotalAmount & ", DepositAmountRequested = " & amtdepositamount & " WHERE ResNum = " & onlineRes.ReservationNumber
                DatabaseManager.ExecuteActionQuery(strSQL)
            End If
            lastPoint = "9"
            DebugLogging("Post results")
            Dim resHead As String = "<?xml version=""1.0"" standalone=""yes""?><DocumentElement><CGRESPONSE>"
            ' The "#.00" format shows a zero amount as ".00".
            Dim toReturn As String = resHead & "<Status>" & returnVal & "</Status>" _
                & costdetail _
                & "<AMOUNT>" & Format(amtdepositamount, "#.00") & "</AMOUNT>" _
                & "<AMOUNTSURCHARGE>" & Format(amtdepositAmountSUR, "#.00") & "</AMOUNTSURCHARGE>" _
                & "<RESNUM>" & onlineRes.ReservationNumber & "</RESNUM></CGRESPONSE></DocumentElement>"

            DebugLogging(toReturn)
            Return toReturn
        Catch ex As Exception
            ' Logs the step reached and the web order number. The function then returns Nothing,
            ' which the callers pass on.
            DebugLogging("Error in ProcessWebReservation: " & lastPoint & " - " & onlineRes.WebReservationNumber & " - " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Group searches are answered from the group's own reservations. Other searches first validate
    ''' the rate periods for the dates and type, then call the availability procedure, the UI
    ''' variant when filtering by amps.
    ''' </summary>
    Private Function DoReservationSearch(ByVal criteria As SearchCriteria, ByVal FilterForAmps As Boolean) As DataTable
        Dim ds As DataTable

        DebugLogging("In Date: " & criteria.StartDate & ", Out Date: " & criteria.EndDate & ", Space Type: " & criteria.SpaceType)

        DebugLogging("Call SUCRSAvailability")
        If criteria.IsGroupReservation Then
            ds = GetGroupAvailability(criteria)
        Else

            BusinessLogic.CostManager.ValidateRatePeriods(criteria.StartDate, criteria.EndDate, criteria.SpaceType)
            ds = If(FilterForAmps, BusinessLogic.ProcedureManager.SUCRSAvailabilityUI(criteria), BusinessLogic.ProcedureManager.SUCRSAvailability(criteria))
        End If

        Return ds

    End Function

    ''' <summary>
    ''' Fills an empty availability grid for the space type with sites tied to the named group. A
    ''' site counts when it allows simultaneous reservations or has a group row with GuestID -2.
    ''' Campsites and cabins map to different columns, other types add no rows, and an empty grid
    ''' returns Nothing.
    ''' </summary>
    Private Function GetGroupAvailability(ByVal criteria As SearchCriteria) As DataTable
        Dim ds As DataTable = BusinessLogic.ProcedureManager.GetdAvailabilityGridDataTable(criteria.SpaceType)
        Dim groupName As String = criteria.GroupName.Replace("'", "''")
        Dim checkmark As String = ChrW(9632)
        Dim subQuery As String = "Select a.SiteNum FROM SiteTbl a Inner Join ReservTbl b On a.SiteNum = b.SiteNum WHERE GroupName = '" & groupName & "' AND GroupResNum = " & CLng(Val(criteria.GroupResNumber)) & " AND (a.SimultaneousRes OR b.GuestID = -2)"
        Dim groupSQL As String = "SELECT * FROM SiteTbl where SiteType = '" & Replace(criteria.SpaceType, "'", "''") & "' AND SiteNum IN (" & subQuery & ")"
        Dim grpData As DataTable = BusinessLogic.DatabaseManager.GetTable(groupSQL)
        Dim dr As DataRow
        Dim sitedetail As Site
        Dim DBDB As New WebRes.DB.Gateway.DatabaseDB
        Dim siteDetailsDisp As Integer = 0
        Dim dbmajorver As Integer = DBDB.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")
        ' Extra site details and images are only read when the database major version is 22 or
        ' higher and DetailsPopUp is not 0.
        If dbmajorver >= 22 Then siteDetailsDisp = DBDB.GetSingleNumberValue("Select Top 1 * FROM WebResSetup", "DetailsPopUp")
        If grpData IsNot Nothing Then
            Select Case criteria.SpaceType
                Case SiteTypeToSiteName(Globals.ENUMS.SiteType.Campsite)
                    For Each row As System.Data.DataRow In grpData.Rows
                        dr = ds.NewRow
                        dr(0) = row("SiteNum")
                        dr("Type") = row("UnitType")
                        ' Each hookup shows the check mark when present and a single space
                        ' otherwise, so no cell is empty.
                        If CBool(row("HookupElec")) Then
                            dr("Elec") = checkmark
                        Else
                            dr("Elec") = " "
                        End If
                        If Not String.IsNullOrEmpty(row("HookupElecAmps").ToString) Then
                            dr("Amps") = row("HookupElecAmps")
                        Else
                            dr("Amps") = "N/A"
                        End If
                        If CBool(row("HookupWater")) Then
                            dr("Water") = checkmark
                        Else
                            dr("Water") = " "
                        End If
                        If CBool(row("HookupSewer")) Then
                            dr("Sewer") = checkmark
                        Else
                            dr("Sewer") = " "
                        End If
                        If CBool(row("HookupCable")) Then
                            dr("Cable") = checkmark
                        Else
                            dr("Cable") = " "
                        End If
                        If CBool(row("HookupPhone")) Then
                            dr("Phone") = checkmark
                        Else
                            dr("Phone") = " "
                        End If
                        dr("Location") = row("Location")
                        Dim tentAccess As Integer = CInt(row("SiteAccess"))
                        ' SiteAccess 0 maps to PT, 1 and 2 map to BI, and any other value maps to
                        ' N/A. The cabin branch below maps 0 to HC and everything else to Std.
                        If tentAccess = 0 Then
                            dr("Access") = "PT"
                        ElseIf tentAccess = 1 Then
                            dr("Access") = "BI"
                        ElseIf tentAccess = 2 Then
                            dr("Access") = "BI"
                        Else
                            dr("Access") = "N/A"
                        End If
                        dr("Amenities") = row("Amenities")
                        If String.IsNullOrEmpty(dr("Amenities")) Then dr("Amenities") = " "
                        dr("Max_Length") = CSng(row("MaxLength"))
                        dr("Max_Width") = CSng(row("MaxWidth"))
                        dr("Std_Occup") = CInt(row("StdOccup"))
                        ' A null MaxOccup becomes 0 for campsites. The cabin branch converts it
                        ' directly.
                        If IsDBNull(row("MaxOccup")) Then
                            dr("Max_Occup") = 0
                        Else
                            dr("Max_Occup") = row("MaxOccup")
                        End If
                        dr("AccessTypes") = row("AccessTypes")
                        dr("AddDetail") = ""
                        dr("SiteImg") = ""
                        If siteDetailsDisp <> 0 Then
                            sitedetail = DB.Gateway.SiteDB.GetItem(CStr(row("SiteNum")), CStr(row("SiteType")))
                            dr("AddDetail") = sitedetail.AdditionalDetails
                            If Not String.IsNullOrEmpty(sitedetail.Image) Then
                                ' Only the image's file name is returned, not its full path.
                                dr("SiteImg") = New FileInfo(sitedetail.Image).Name
                            End If
                        End If

                        If String.IsNullOrEmpty(dr("AccessTypes")) Then dr("AccessTypes") = " "
                        ds.Rows.Add(dr)
                    Next
                Case SiteTypeToSiteName(Globals.ENUMS.SiteType.Cabin)
                    For Each row As System.Data.DataRow In grpData.Rows
                        dr = ds.NewRow
                        dr("Cabin") = row("SiteNum")
                        dr("Type") = row("UnitType")
                        dr("Location") = row("Location")
                        dr("BedRooms") = CInt(row("BedRooms"))
                        dr("Sleeps") = CInt(row("NumSleeps"))
                        dr("Baths") = CInt(row("Baths"))
                        dr("Amenities") = row("Amenities")
                        If String.IsNullOrEmpty(dr("Amenities")) Then dr("Amenities") = " "
                        Dim tentAccess As Integer = CInt(row("SiteAccess"))
                        If tentAccess = 0 Then
                            dr("Access") = "HC"
                        Else
                            dr("Access") = "Std"
                        End If
                        dr("Max_Occup") = CInt(row("MaxOccup"))
                        dr("Std_Occup") = CInt(row("StdOccup"))
                        If siteDetailsDisp <> 0 Then
                            sitedetail = DB.Gateway.SiteDB.GetItem(CStr(row("SiteNum")), CStr(row("SiteType")))
                            dr("AddDetail") = sitedetail.AdditionalDetails
                            If Not String.IsNullOrEmpty(sitedetail.Image) Then
                                dr("SiteImg") = New FileInfo(sitedetail.Image).Name
                            End If
                        End If
                        ds.Rows.Add(dr)
                    Next
            End Select
        End If
        If ds.Rows.Count > 0 Then
            If criteria.ReserveByType Then
                If ds IsNot Nothing AndAlso ds.Rows.Count <> 0 Then
                    ' By-type requests turn the per-site grid into per-type data with
                    ' BuildSiteTypeData.
                    ds = BusinessLogic.ProcedureManager.BuildSiteTypeData(criteria, ds, systemSetup.DetailsPopUp = 1)
                End If
            End If
            Return ds
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same as the full overload with no ApplyTo filter.
    ''' </summary>
    Private Function AddWebResCharge(ByVal ChargeDescription As String, ByRef ResTotalAmount As Single, ByVal booking As WebReservation, ByRef WebCharge As Single, ByVal chargeDate As Date) As String
        Return AddWebResCharge(ChargeDescription, ResTotalAmount, booking, WebCharge, "", chargeDate)
    End Function

    ''' <summary>
    ''' Prices one named charge, quantity 1, on the given date through AddCharge, which also returns
    ''' its description. A positive charge adds a Rate row with dashes in the unused columns, raises
    ''' both the running total and WebCharge, and writes a log entry with the new total. Zero or
    ''' negative charges add nothing.
    ''' </summary>
    Private Function AddWebResCharge(ByVal ChargeDescription As String, ByRef ResTotalAmount As Single, ByVal booking As WebReservation, ByRef WebCharge As Single, ByVal ApplyTo As String, ByVal ChargeDate As Date) As String
        Dim responseHeader As String = ""
        Dim returnVal As String = ""
        Dim charge As Single = AddCharge(ChargeDescription, booking, returnVal, 1, ChargeDate, 0, ApplyTo)
        If charge > 0 Then
            responseHeader &= "<Rate>"
            responseHeader &= "<DateRange>-</DateRange>"
            responseHeader &= "<StayLength>-</StayLength>"
            responseHeader &= "<ChargeRate>-</ChargeRate>"
            responseHeader &= "<RateCode>" & returnVal & "</RateCode>"
            If adultCharges Then responseHeader &= "<AdultCharge>-</AdultCharge>"
            If childCharges Then responseHeader &= "<ChildCharge>-</ChildCharge>"
            If petCharges Then responseHeader &= "<PetCharge>-</PetCharge>"
            responseHeader &= "<SubTotal>" & Format(charge, "$#.00") & "</SubTotal>"
            responseHeader &= "</Rate>"
            ResTotalAmount += charge
            WebCharge += charge
            ResLogManager.saveItem(New ResLog(booking.ReservationNumber, returnVal, charge, ResTotalAmount))
        End If
        Return responseHeader
    End Function

    Private Function AddVehicleCharge(ByRef resTotalAmount As Single, ByVal booking As WebReservation, ByRef VehicleCharge As Single) As String
        Dim description As String = ""
        Dim returnVal As String = ""
        ' The quantity is the vehicle count, and VehicleCharge is overwritten with the result, not
        ' added to.
        VehicleCharge = AddCharge(systemSetup.VehicleCharge, booking, returnVal, booking.VehicleCount, booking.CheckInDate, 0, "")
        If VehicleCharge > 0 Then
            description &= "<Rate>"
            description &= "<DateRange>-</DateRange>"
            description &= "<StayLength>-</StayLength>"
            description &= "<ChargeRate>-</ChargeRate>"
            description &= "<RateCode>" & returnVal & "</RateCode>"
            If adultCharges Then description &= "<AdultCharge>-</AdultCharge>"
            If childCharges Then description &= "<ChildCharge>-</ChildCharge>"
            If petCharges Then description &= "<PetCharge>-</PetCharge>"
            description &= "<SubTotal>" & Format(VehicleCharge, "$#.00") & "</SubTotal>"
            description &= "</Rate>"
            resTotalAmount += VehicleCharge
            ResLogManager.saveItem(New ResLog(booking.ReservationNumber, returnVal, VehicleCharge, resTotalAmount))
        End If

        Return description

    End Function

    ''' <summary>
    ''' AddDiscount's result is added to the total with its sign unchanged, so a negative value
    ''' lowers it. Any nonzero amount gets a row and a log entry, and zero adds nothing.
    ''' </summary>
    Private Function AddWebDiscount(ByRef resTotalAmount As Single, ByVal booking As WebReservation, ByRef discountAmount As Single) As String
        Dim description As String = ""
        Dim returnVal As String = ""
        discountAmount = AddDiscount(booking.DiscountName, booking, returnVal)
        If discountAmount <> 0 Then
            description &= "<Rate>"
            description &= "<DateRange>-</DateRange>"
            description &= "<StayLength>-</StayLength>"
            description &= "<ChargeRate>-</ChargeRate>"
            description &= "<RateCode>" & returnVal & "</RateCode>"
            If adultCharges Then description &= "<AdultCharge>-</AdultCharge>"
            If childCharges Then description &= "<ChildCharge>-</ChildCharge>"
            If petCharges Then description &= "<PetCharge>-</PetCharge>"
            description &= "<SubTotal>" & Format(discountAmount, "$#.00") & "</SubTotal>"
            description &= "</Rate>"
            resTotalAmount += discountAmount
            ResLogManager.saveItem(New ResLog(booking.ReservationNumber, returnVal, discountAmount, resTotalAmount))
        End If
        Return description
    End Function

    ''' <summary>
    ''' Both dates must pass IsDate. No order between them is checked.
    ''' </summary>
    Private Function ValidateSearch(ByVal criteria As SearchCriteria) As Boolean
        If Not IsDate(criteria.StartDate) Then
            Return False
        ElseIf Not IsDate(criteria.EndDate) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Allows three retries by default.
    ''' </summary>
    Private Function GetURLSource(ByVal URL As String) As String
        Return GetURLSource(URL, 3)
    End Function

    ''' <summary>
    ''' Returns the HTTP status description of a GET, not the response body.
    ''' </summary>
    Private Function GetURLSourceNew(ByVal url As String, ByVal numberOfRetries As Integer) As String
        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
        Dim response As System.Net.WebResponse = request.GetResponse()
        Return CType(response, System.Net.HttpWebResponse).StatusDescription
    End Function

    ''' <summary>
    ''' Requires a "?" in the URL and returns "" without one. For "x?a=1" the query "a=1" becomes
    ''' form-encoded bytes sent as the body of a synchronous GET to the full URL. Three error codes
    ''' are handled: the first of them records whether the internet or only the site is down and
    ''' returns "". One other code is retried up to NumberOfRetries times, and any other error
    ''' returns Nothing.
    ''' </summary>
    Private Function GetURLSource(ByVal URL As String, ByVal NumberOfRetries As Integer) As String
        Dim postBytes() As Byte = Nothing
        Dim contentType As String
        Dim postData As Object
        Dim retryCount As Integer
        Dim responseText As String
        Dim queryPos As String = CStr(InStr(URL, "?"))
        If CDbl(queryPos) = 0 Then
            Return ""
        End If
        Dim baseURL As String = Left(URL, CInt(CDbl(queryPos) - 1))
        Dim queryString As String = Right(URL, CInt(Len(URL) - CDbl(queryPos)))
        Utilities.BuildPostData(postBytes, queryString)
        postData = postBytes
        contentType = "application/x-www-form-urlencoded"
        ' On Error stays in effect from here, so an error in creating, opening or sending the
        ' request jumps to ErrorHandler.
        On Error GoTo ErrorHandler
RetryRequest:
        Dim xmlHttp As Object = CreateObject("MSXML2.ServerXMLHTTP")
        xmlHttp.Open("GET", URL, False)
        xmlHttp.setRequestHeader("Content-Type", contentType)
        xmlHttp.Send(postData)
        responseText = xmlHttp.responseText
        xmlHttp = Nothing
        GetURLSource = responseText
        InternetWorks = True
        SiteWorks = True
        Exit Function
ErrorHandler:
        If Err.Number = -2147012889 Or Err.Number = -2147012794 Or Err.Number = -2147012866 Then
            If Err.Number = -2147012889 Then
                If Not Utilities.CheckForInternetConnection() Then
                    InternetWorks = False
                Else
                    SiteWorks = False
                End If
                Return ""
            End If
        Else
            If Err.Number = -2147012894 And retryCount < NumberOfRetries Then
                retryCount = retryCount + 1
                GoTo RetryRequest
            End If
        End If
    End Function

    ''' <summary>
    ''' For a new hold, the site is first checked for these dates, and if it is taken the method
    ''' returns False with isAvailable False. An existing hold is not checked again. The common
    ''' fields are stamped, then the reservation is saved as an update or created new, and that
    ''' call's result is returned.
    ''' </summary>
    Private Function CreateTempWebRes(ByRef onlineRes As WebRes.BO.BusinessObjects.WebReservation, ByRef isAvailable As Boolean, ByVal isGroupReservation As Boolean, ByVal exists As Boolean) As Boolean
        If Not exists Then
            Dim available As Boolean = BusinessLogic.ProcedureManager.SUCRSAvailable(onlineRes.RentalSpace.SiteNumber, onlineRes.RentalSpace.SiteType, onlineRes.CheckInDate, onlineRes.CheckOutDate)
            If Not available Then
                DebugLogging("SUCRSAvailable returned unavailable: " & onlineRes.RentalSpace.SiteNumber & ", " & onlineRes.RentalSpace.SiteType & ", " & onlineRes.CheckInDate & ", " & onlineRes.CheckOutDate)
                isAvailable = False
                Return False
            End If
        End If

        DebugLogging("SUCRSAvailable returned available")
        isAvailable = True

        ' New holds start with reservation number -1 before being created.
        If Not exists Then onlineRes.ReservationNumber = -1

        Dim adultCount As Integer
        Dim childCount As Integer
        ' Count adults and children
        Utilities.CountAdultsChildren(onlineRes, adultCount, childCount)

        With onlineRes
            If Not isGroupReservation Then
                DebugLogging("Not group")
                ' A standalone reservation uses its own number as its group number. For a new hold
                ' that is the -1 set above, at the time of creation.
                .GroupReservationNumber = .ReservationNumber
            End If

            .DateMade = Now.Date
            .GroupNumber = onlineRes.GroupNumber
            .GroupCount = onlineRes.GroupCount
            .GroupName = onlineRes.GroupName
            .Guest.GuestID = onlineRes.Guest.GuestID
            ' WebTransDate records when the hold was made.
            .WebTransDate = Now
            .FreeChildren = onlineRes.FreeChildren
            .RateCode = "N/A"
            .Maintenance = 0
            ' The setup's sixth-night and seventh-night free switches are stored inverted as
            ' No6thFree and No7thFree.
            .No6thFree = Not systemSetup.SixthFree
            .No7thFree = Not systemSetup.SeventhFree
            If String.IsNullOrEmpty(.EmployeeName) Then .EmployeeName = "Web Reservation"
        End With

        If exists Then
            DebugLogging("Updating reservation hold")
            Return WebReservationManager.SaveReservation(onlineRes)
        Else
            DebugLogging("Creating new hold")
            Return WebReservationManager.CreateReservation(onlineRes)
        End If

    End Function

    ''' <summary>
    ''' Checks each night from the start date up to the night before the end date for either holiday
    ''' kind. A stay with a holiday night that is shorter than HolidayMinStayLength throws
    ''' ValidationException with the formatted message. A two-night stay over a holiday with a
    ''' minimum of three throws.
    ''' </summary>
    Private Sub ValidateStay(ByVal criteria As SearchCriteria, ByRef errorMessage As String)
        Dim isHoliday As Boolean
        Dim stayLength As Integer = DateDiff(DateInterval.Day, CDate(criteria.StartDate), CDate(criteria.EndDate))
        For i As Integer = 0 To stayLength - 1
            If CostManager.IsHoliday(DateAdd(DateInterval.Day, i, CDate(criteria.StartDate)), 0) Or CostManager.IsHoliday(DateAdd(DateInterval.Day, i, CDate(criteria.StartDate)), 1) Then
                isHoliday = True
                Exit For
            End If
        Next
        ' systemSetup variable is usually loaded from parent method, but in the occasional case there can be a delay in set up
        If systemSetup Is Nothing Then
            systemSetup = BusinessLogic.SystemSetupManager.GetSystemSetup()
        End If

        ' The rule applies only when HolidayMinStay is set in the setup.
        If isHoliday And (systemSetup.HolidayMinStay) Then
            If stayLength < systemSetup.HolidayMinStayLength Then
                DebugLogging("Validation error - Is holiday, stay length too short.")
                Throw New ValidationException(String.Format(Vocab.Validation.Reservation.HolidayMinimumStay, systemSetup.HolidayMinStayLength))
            End If
        End If

    End Sub

#End Region

#Region ">> Name Resolution"

    ''' <summary>
    ''' Every non-probe request goes through here, so the whole payload, type character included,
    ''' arrives encrypted.
    ''' </summary>
    Private Function CheckEncryption(ByVal request As String) As String
        Dim newReq As String = Utilities.DecryptData(request)
        Return newReq
    End Function

    ''' <summary>
    ''' The listener raises RequestReceived, which RequestReceived below handles.
    ''' </summary>
    Private WithEvents listener As HttpRequestHandler = New HttpRequestHandler()
    ''' <summary>
    ''' A BlockingCollection created without a backing collection is a FIFO queue. Requests are
    ''' taken in arrival order, and several workers may handle them at once.
    ''' </summary>
    Private requestQueue As BlockingCollection(Of RequestMessage) = New BlockingCollection(Of RequestMessage)()
    Private isRunning As Boolean = True
    ''' <summary>
    ''' Pairs a request with the callback that hands its reply back to the waiting listener thread.
    ''' </summary>
    Private Class RequestMessage
        Public Request As String
        Public ResponseCallback As Action(Of String)
    End Class

    ''' <summary>
    ''' An empty request is answered at once. Any other request is queued, and the listener thread
    ''' blocks until a worker calls the callback. WaitOne has no timeout, and StartProcessing only
    ''' calls the callback after ProcessRequest returns normally.
    ''' </summary>
    Private Sub RequestReceived(ByVal request As String, ByRef response As String) Handles listener.RequestReceived
        If String.IsNullOrEmpty(request) Then
            response = "Request was null"
            Return
        End If

        Dim message = New RequestMessage()
        message.Request = request

        Dim reset = New ManualResetEvent(False)
        Dim result As String = Nothing
        ' The callback stores the reply before signalling, so the result read after WaitOne is the
        ' one the worker produced.
        message.ResponseCallback = Sub(resp)
                                       result = resp
                                       reset.Set()
                                   End Sub

        requestQueue.Add(message)
        reset.WaitOne()
        response = result

    End Sub

    ''' <summary>
    ''' Starts one long-running loop per logical processor, each taking requests from the queue as
    ''' they arrive. Take blocks while the queue is empty. After OnStop's CompleteAdding it throws
    ''' InvalidOperationException once the queue is drained.
    ''' </summary>
    Sub StartProcessing()
        Dim processorCount = Environment.ProcessorCount
        For i As Integer = 1 To processorCount
            DebugLogging(String.Format("Starting worker thread {0}", i))
            Task.Run(Sub()
                         While isRunning
                             Try
                                 Dim message = requestQueue.Take()
                                 Dim response As String
                                 response = ProcessRequest(message.Request)
                                 If testConnectLogging Then DebugLogging("Callback: " & response)
                                 message.ResponseCallback.Invoke(response)
                                 If testConnectLogging Then DebugLogging("After Callback")
                             Catch ex As InvalidOperationException
                                 DebugLogging("Queue has been completed, exiting thread.")
                                 Exit While
                             Catch ex As Exception
                                 ' Other exceptions are logged and the loop goes on to the next
                                 ' request, without calling the callback for the failed one.
                                 DebugLogging(String.Format("Error processing request: {0}", ex.Message))
                             End Try
                         End While
                     End Sub)
        Next
    End Sub

    ''' <summary>
    ''' Two plain probe strings are answered before decryption, and their replies are not encrypted.
    ''' Everything else is decrypted, rejected with an encrypted error during a backup, then routed
    ''' by JSON shape or by its first character.
    ''' </summary>
    Public Function ProcessRequest(ByVal request As String) As String
        If testConnectLogging Then DebugLogging("Processing started")
        If request = "100TestConnection" Then
            Return "Success"
        ElseIf request = "DecryptionFailure" Then
            Return "DecryptFailure"
        End If

        request = CheckEncryption(request)
        If testConnectLogging Then DebugLogging("After decrypt: " & Len(request) & " characters")
        ' The first character is the request type and the rest is the payload.
        ' "1SiteType=Campsite&..." gives type "1" and payload "SiteType=Campsite&...".
        Dim processID = Left(request, 1)
        Dim thedata = Right(request, Len(request) - 1)
        Dim response As String = ""
        If Utilities.BackupRunning Then Return Utilities.EncryptData(GetError("Nightly maintenance is currently running, please try again in 5 minutes", CStr(systemSetup.CustID)))
        If Not String.IsNullOrEmpty(request) Then DebugLogging("Request received: type " & processID & ", " & Len(request) & " characters")
        ' JSON requests start with "{", so they are checked before the type switch and the whole
        ' decrypted text is passed on.
        If request.StartsWith("{") Then
            response = HandlejSonRequest(request)
            Return Utilities.EncryptData(response)
        End If
        Select Case processID
            Case "1"
                'Searches for a group of sites
                If WebReservationsEnabled Then
                    response = DoAvailability(thedata)
                Else
                    response = "Online reservations are currently not being accepted. Please contact us to make a reservation."
                End If
            ' When web reservations are disabled, types 2 and 3 get an encrypted empty reply.
            Case "2", "3"
                'Handles reservation requests 2=reserve via request from app, 3=reserve via request from management
                If WebReservationsEnabled Then
                    response = ReservationRequest(thedata)
                End If
            ' Release requests are served whether or not web reservations are enabled.
            Case "4"
                'Handles reservation release requests
                response = ReservationReleaseRequest(thedata)
            Case Else
                response = GetError("Invalid request", CStr(systemSetup.CustID))
        End Select
        Return Utilities.EncryptData(response)
    End Function

    ''' <summary>
    ''' Deserializes the JSON into an AppWebRequest and routes on RequestType. Each handler returns
    ''' its own JSON or text, a parse failure returns "JSON Parser failed", and an unknown type
    ''' returns "".
    ''' </summary>
    Private Function HandlejSonRequest(ByVal value As String) As String
        Dim request As AppWebRequest
        Try
            Dim serializer = New JavaScriptSerializer
            request = serializer.Deserialize(Of AppWebRequest)(value)
        Catch ex As Exception
            DebugLogging("JSON Parser Failure: " & ex.Message)
            Return "JSON Parser failed"
        End Try
        Dim receiptKey As String = ""
        Select Case request.RequestType
            Case "ResStatus"
                Return GetGuestStatus(request.Email)
            Case "ReceiptRequest"
                Return GuestReceipt(request)
            Case "ResDetails"
                ' Reservation notes are included only when the supplied id passes the
                ' authorization check.
                Return GetReservationDetails(request.ResNum, ManagementTools.IsAuthorized(request.CWConnectID))
            Case "GuestReservations"
                ' With no dates given, the Nothing arguments become the default Date value in the
                ' other overload.
                Return GetGuestList(request.Email, Globals.ENUMS.ReservationSearch.CheckedOutDate, False)
            Case "GuestReservationsByDate"
                Try
                    ' The start and end dates are converted with CDate, so an unparseable date
                    ' returns "Bad Request: " plus the raw JSON.
                    Return GetGuestList(request.Email, CDate(request.StartDate), CDate(request.EndDate), Globals.ENUMS.ReservationSearch.ChekedInDate, False)
                Catch ex As Exception
                    DebugLogging("GuestReservationByDate Fail: " & ex.Message)
                    Return "Bad Request: " & value
                End Try
            Case "GuestReservationsByDateCheckOut"
                Try
                    Return GetGuestList(request.Email, CDate(request.StartDate), CDate(request.EndDate), Globals.ENUMS.ReservationSearch.CheckedOutDate, False)
                Catch ex As Exception
                    DebugLogging("GuestReservationByDateCheckOut Fail: " & ex.Message)
                    Return "Bad Request: " & value
                End Try
            Case "CheckOut"
                Return CheckOutGuest(request)
            Case "CheckinInitiate"
                Return InitiatCheckIn(request)
            Case "CheckInFinalize"
                Dim response As String = FinalizeCheckIn(request)
                If Not String.IsNullOrEmpty(response) Then
                    DebugLogging(response)
                Else
                    DebugLogging("Nothing Returned")
                End If
                Return response
            Case "NewPayment"
                Return ApplyPayment(request)
            Case "MgmtReservations"
                Return ManagementTools.GetReservationList(request)
            Case "EditRes"
                Return ManagementTools.EditReservation(request)
            Case "Notification"
                Return ManagementTools.Notification(request)
            Case "HouseKeepingList"
                Return ManagementTools.GetHouseKeepingList(request)
            Case "UpdateHKStatus"
                Return ManagementTools.UpdateHousekeepingStatus(request)
            Case "MgmtConfirmRes"
                Return ManagementTools.ConfirmReservation(request)
            Case "GuestConfirmRes"
                Return ManagementTools.GuestConfirmReservation(request)
            Case "ReservedDates"
                Return ManagementTools.GetSiteBookedDates(request)
            Case "GuestCategories"
                Return ManagementTools.GetGuestCategories(request)
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Prints the check-in receipt for the reservation and emails it to the requested address. A
    ''' print failure with a message returns that message. A print that gives no file and no error
    ''' still sends the mail with no attachment. A failed send still reports success with a note,
    ''' and pc records the step reached for the error log.
    ''' </summary>
    Private Function GuestReceipt(request As AppWebRequest) As String
        Dim returnStatus As New GuestCheckInStatus
        Dim guestRes As Reservation = BusinessLogic.ReservationManager.GetReservation(request.ResNum)
        Dim serializer = New JavaScriptSerializer
        Dim bodyString As String = "Attached is the receipt you recently requested for your stay at " & systemSetup.CGName & ". Have a great day!"
        Dim errorString As String = ""
        Dim receiptName As String
        Dim attachments As New List(Of String)
        Dim pc As Integer = 1
        Try
            receiptName = Utilities.PrintCheckinReceipt(CType(guestRes, WebReservation), errorString)
            pc = pc + 1
            If String.IsNullOrEmpty(receiptName) Then
                If Not String.IsNullOrEmpty(errorString) Then
                    returnStatus.Status = errorString
                    Return serializer.Serialize(returnStatus)
                End If
            Else
                attachments.Add(receiptName)
            End If

            pc = pc + 1
            Dim mail As New Email
            mail.Subject = "Email Receipt for stay at " & systemSetup.CGName
            mail.Body = bodyString & System.Environment.NewLine & System.Environment.NewLine & Utilities.GetCampgroundEmailFooter()
            mail.ToAddress = request.Email
            mail.Attachments = attachments
            pc = pc + 1
            returnStatus.Status = "Success"
            If Not Utilities.SendEmail(mail, errorString, True) Then
                returnStatus.Status = "Success, email send failure"
                DebugLogging("Payment Email Failure: " & errorString)
            End If
            pc = pc + 1
            Try
                Application.DoEvents()
                ' The receipt file is deleted after sending, and a failed delete is ignored.
                If Not String.IsNullOrEmpty(receiptName) Then File.Delete(receiptName)
            Catch
            End Try
            pc = pc + 1
            Return serializer.Serialize(returnStatus)
        Catch ex As Exception
            returnStatus.Status = ex.Message
            DebugLogging("Error: " & pc & " - " & ex.Message)
            Return serializer.Serialize(returnStatus)
        End Try
    End Function

    ''' <summary>
    ''' Same as GuestReceipt, except the confirmation letter HTML goes in the mail body instead of a
    ''' PDF attachment. An empty letter returns "Confirmation letter not found" and nothing is sent.
    ''' </summary>
    Private Function GuestReceiptHTML(request As AppWebRequest) As String
        Dim returnStatus As New GuestCheckInStatus
        Dim guestRes As Reservation = BusinessLogic.ReservationManager.GetReservation(request.ResNum)
        Dim serializer = New JavaScriptSerializer
        Dim bodyString As String = "Attached is the receipt you recently requested for your stay at " & systemSetup.CGName & ". Have a great day!"
        Dim errorString As String = ""
        Dim attachments As New List(Of String)
        Dim pc As Integer = 1
        Try
            pc = pc + 1
            Dim reservationHTML As String = Utilities.GetConfirmationLetterHTML(request.ResNum, systemSetup.ShowRSNum <> 0, "")
            If String.IsNullOrEmpty(reservationHTML) Then
                returnStatus.Status = "Confirmation letter not found"
                Return serializer.Serialize(returnStatus)
            Else
                bodyString &= System.Environment.NewLine & System.Environment.NewLine & reservationHTML
            End If

            Dim mail As New Email
            mail.Subject = "Email Receipt for stay at " & systemSetup.CGName
            mail.Body = bodyString & System.Environment.NewLine & System.Environment.NewLine & Utilities.GetCampgroundEmailFooter()
            mail.ToAddress = request.Email
            pc = pc + 1
            returnStatus.Status = "Success"
            If Not Utilities.SendEmail(mail, errorString, True, True) Then
                returnStatus.Status = "Success, email send failure"
                DebugLogging("Payment Email Failure: " & errorString)
            End If
            pc = pc + 1
            Return serializer.Serialize(returnStatus)
        Catch ex As Exception
            returnStatus.Status = ex.Message
            DebugLogging("Error: " & pc & " - " & ex.Message)
            Return serializer.Serialize(returnStatus)
        End Try
    End Function

    ''' <summary>
    ''' Records an online payment for an existing reservation. The amount must be positive and its
    ''' transaction id not already stored. It adds any card surcharge, saves the payment and the
    ''' card when asked, updates the balance, logs it and emails a receipt. Every outcome,
    ''' exceptions included, is returned as a serialized status.
    ''' </summary>
    Private Function ApplyPayment(request As AppWebRequest) As String
        Dim returnStatus As New GuestCheckInStatus
        Dim serializer = New JavaScriptSerializer
        Try
            Dim guestRes As Reservation = BusinessLogic.ReservationManager.GetReservation(request.ResNum)
            If guestRes Is Nothing Then
                returnStatus.Status = "Failed: Reservation does not exist"
                Return serializer.Serialize(returnStatus)
            End If
            Dim rentalSiteType As Site = BusinessLogic.SiteManager.GetSite(CType(guestRes, WebReservation).RentalSpace.SiteNumber, CType(guestRes, WebReservation).RentalSpace.SiteType)
            If request.Amount > 0 Then
                Dim payment As Credit = Utilities.ParsePayment(request)
                ' A transaction id that already exists is rejected before anything is written, so
                ' repeated submissions do not post twice.
                If PaymentManager.TransactionExists(payment.XCTransID) Then
                    returnStatus.Status = "Failed: Transaction ID exists"
                    Return serializer.Serialize(returnStatus)
                Else
                    If payment.CCSurcharge > 0 Then
                        Dim surchageitem As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("Credit")
                        If surchageitem Is Nothing Then
                            Utilities.AddCCSurcharge(CInt(request.ResNum), "Processing Fee", payment.CCSurcharge, guestRes.Balance)
                        Else
                            Utilities.AddCCSurcharge(CInt(request.ResNum), surchageitem.Description, payment.CCSurcharge, guestRes.Balance)
                        End If
                    End If
                    payment.GroupResNum = CType(guestRes, WebReservation).GroupReservationNumber
                    payment.PayCredType = "Std. Payment"
                    If PaymentManager.SavePayment(payment) Then
                        Try
                            ' A card save failure is ignored, since the payment is already saved.
                            If request.SaveCard = "Y" Then
                                Dim card As CreditCard = WebReservationManager.CreateCreditCardData(payment, CType(guestRes, WebReservation).Guest.GuestID)
                                CreditCardManager.SaveItem(card)
                            End If
                        Catch ex As Exception
                        End Try
                        If payment.SplitPay Then WebReservationManager.SaveSplitPay(payment, guestRes)
                        ' The new balance is the old balance plus the surcharge minus the applied
                        ' amount, rounded to cents. A balance of 100 with a 3 surcharge and 50
                        ' applied becomes 53.00.
                        guestRes.Balance = CSng(Format(guestRes.Balance + payment.CCSurcharge - payment.AmountApplied, "#0.00"))

                        ReservationManager.SaveReservation(guestRes, False)
                        ResLogManager.saveItem(New ResLog(CType(guestRes, WebReservation).ReservationNumber, "Std Payment", CSng(payment.AmountApplied), guestRes.Balance, "CW Connect"))
                        ' Send email
                        Dim emailBodyData As String = "This email serves as your receipt of payment to " & systemSetup.CGName & ".  We have received your payment of $" & payment.AmountApplied & " on " & DateTime.Now.ToShortDateString & " and credited it to your reservation #" & request.ResNum & "."
                        Dim mail As New Email
                        mail.Subject = systemSetup.CGName & " Payment Receipt"
                        mail.Body = emailBodyData & System.Environment.NewLine & System.Environment.NewLine & Utilities.GetCampgroundEmailFooter()
                        mail.ToAddress = CType(guestRes, WebReservation).Guest.Email
                        returnStatus.Status = "Success"
                        Dim errMsg As String = ""
                        If Not Utilities.SendEmail(mail, errMsg, True) Then
                            returnStatus.Status = "Success, email send failure"
                            DebugLogging("Payment Email Failure: " & errMsg)
                        End If
                    Else
                        returnStatus.Status = "Failed: Unable to save payment"
                    End If
                End If
            Else
                returnStatus.Status = "Failed"
            End If
            Return serializer.Serialize(returnStatus)
        Catch ex As Exception
            returnStatus.Status = ex.Message
            Return serializer.Serialize(returnStatus)
        End Try
    End Function

    Private Function GetGuestList(ByVal emailAddress As String, ByVal reservationStatus As Globals.ENUMS.ReservationSearch, ByVal includeNotes As Boolean) As String
        Return GetGuestList(emailAddress, Nothing, Nothing, reservationStatus, includeNotes)
    End Function

    ''' <summary>
    ''' Finds the guest by email, loads their reservations for the date range and search mode, then
    ''' adds rig details and each reservation's last payment before serializing. An unknown guest,
    ''' no list or any exception returns "".
    ''' </summary>
    Private Function GetGuestList(ByVal emailAddress As String, ByVal startDate As Date, ByVal endDate As Date, ByVal reservationSearch As Globals.ENUMS.ReservationSearch, ByVal includeNotes As Boolean) As String
        Dim foundGuest As Guest = BusinessLogic.GuestManager.GetGuestByEmail(emailAddress)
        If foundGuest Is Nothing Then
            DebugLogging("Guest Not Found - " & emailAddress)
            Return ""
        End If
        Dim resList As GuestReservationList
        Try
            resList = WebReservationManager.GetReservationsForGuestByDate(foundGuest.GuestID, startDate, endDate, reservationSearch, includeNotes)
            If resList IsNot Nothing Then
                resList.Guest = foundGuest
                resList = CampingUnitManager.LoadRigInfoForGuestResList(resList)
                For Each res As GuestReservation In resList
                    res.LastPayment = PaymentManager.GetLastPayment(res.ReservationNumber)
                Next
            Else
                Return ""
            End If
        Catch ex As Exception
            DebugLogging("Error Occurred " & ex.Message)
            ' log error
            Return ""
        End Try
        DebugLogging("Success")
        Dim serializer = New JavaScriptSerializer
        Return serializer.Serialize(resList)
    End Function

    ''' <summary>
    ''' Reports whether the guest has checked-in reservations and, across them, the earliest
    ''' check-in and latest check-out. The earliest starts at the current time, so only earlier
    ''' check-ins lower it. An unknown guest returns the default status, and an exception returns
    ''' not checked in with empty dates.
    ''' </summary>
    Private Function GetGuestStatus(ByVal emailAddress As String) As String
        Dim status As GuestStatus = New GuestStatus
        Dim foundGuest As Guest = BusinessLogic.GuestManager.GetGuestByEmail(emailAddress)
        Dim lastCheckout As Date = Date.MinValue
        Dim firstCheckin As Date = Now
        Try
            If foundGuest IsNot Nothing Then
                Dim checkedInList As ReservationList = BusinessLogic.ReservationManager.GetCheckedInReservationsByGuest(foundGuest)
                If checkedInList IsNot Nothing Then
                    status.CheckedIn = True
                    For Each r As Reservation In checkedInList
                        If CType(r, WebReservation).CheckOutDate > lastCheckout Then lastCheckout = CType(r, WebReservation).CheckOutDate
                        If CType(r, WebReservation).CheckInDate < firstCheckin Then firstCheckin = CType(r, WebReservation).CheckInDate
                    Next
                    status.CheckInDate = firstCheckin.ToShortDateString
                    status.CheckOutDate = lastCheckout.ToShortDateString
                Else
                    status.CheckedIn = False
                    status.CheckInDate = ""
                    status.CheckOutDate = ""
                End If
            End If
        Catch ex As Exception
            status.CheckedIn = False
            status.CheckInDate = ""
            status.CheckOutDate = ""
        End Try

        Dim serializer = New JavaScriptSerializer
        Return serializer.Serialize(status)
    End Function

    ''' <summary>
    ''' Applies an optional check-out payment with its surcharge, split pay and balance update, then
    ''' sets the status to "Checked Out" and saves. This path saves the card data for every payment.
    ''' The final save writes both the status and the new balance.
    ''' </summary>
    Private Function CheckOutGuest(ByVal request As AppWebRequest) As String
        Dim returnStatus As New GuestCheckInStatus
        Dim serializer = New JavaScriptSerializer
        Try
            Dim guestRes As Reservation = BusinessLogic.ReservationManager.GetReservation(request.ResNum)
            Dim rentalSiteType As Site = BusinessLogic.SiteManager.GetSite(CType(guestRes, WebReservation).RentalSpace.SiteNumber, CType(guestRes, WebReservation).RentalSpace.SiteType)
            If guestRes Is Nothing Then
                returnStatus.Status = "Failed: Reservation does not exist"
                Return serializer.Serialize(returnStatus)
            End If
            If request.Amount > 0 Then
                Dim payment As Credit = Utilities.ParsePayment(request)
                payment.GroupResNum = CType(guestRes, WebReservation).GroupReservationNumber
                If payment.CCSurcharge > 0 Then
                    Dim surchageitem As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("Credit")
                    If surchageitem Is Nothing Then
                        Utilities.AddCCSurcharge(CInt(request.ResNum), "Processing Fee", payment.CCSurcharge, guestRes.Balance)
                    Else
                        Utilities.AddCCSurcharge(CInt(request.ResNum), surchageitem.Description, payment.CCSurcharge, guestRes.Balance)
                    End If
                End If
                PaymentManager.SavePayment(payment)
                Dim card As CreditCard = WebReservationManager.CreateCreditCardData(payment, CType(guestRes, WebReservation).Guest.GuestID)
                CreditCardManager.SaveItem(card)
                If payment.SplitPay Then WebReservationManager.SaveSplitPay(payment, guestRes)
                guestRes.Balance = CSng(Format(guestRes.Balance + payment.CCSurcharge - payment.AmountApplied, "#0.00"))
                ResLogManager.saveItem(New ResLog(CType(guestRes, WebReservation).ReservationNumber, "Check Out Payment", CSng(payment.AmountApplied), guestRes.Balance, "CW Connect"))

            End If
            guestRes.ReservationStatus = "Checked Out"
            ReservationManager.SaveReservation(guestRes, False)
            ResLogManager.saveItem(New ResLog(CType(guestRes, WebReservation).ReservationNumber, "Check Out Complete", 0, guestRes.Balance))
            returnStatus.Status = "Success"
            Return serializer.Serialize(returnStatus)
        Catch ex As Exception
            returnStatus.Status = ex.Message
            Return serializer.Serialize(returnStatus)
        End Try
    End Function

    ''' <summary>
    ''' Returns the cost summary of one reservation, with its camping unit loaded first. A missing
    ''' reservation returns a GuestReservation that carries the "Reservation Not Found" message.
    ''' </summary>
    Private Function GetReservationDetails(ByVal reservationNumber As Integer, ByVal includeNotes As Boolean) As String
        Dim booking As Reservation = BusinessLogic.ReservationManager.GetReservation(reservationNumber, includeNotes)
        Dim errorMessage As String = ""
        Dim serializer = New JavaScriptSerializer
        If booking Is Nothing Then
            errorMessage = "Reservation Not Found"
            Return serializer.Serialize(New GuestReservation(errorMessage))
        End If
        CType(booking, WebReservation).CampingUnit = BusinessLogic.CampingUnitManager.GetUnitForReservation(CType(booking, WebReservation).ReservationNumber)
        Return serializer.Serialize(BusinessLogic.CostManager.GetCostSummary(booking, includeNotes))
    End Function

    ''' <summary>
    ''' Starts an online check-in. It links a known vehicle or adds a new one, appends the estimated
    ''' arrival to the reservation note and logs the step, then returns the cost summary. A missing
    ''' reservation or any exception returns a GuestReservation that carries the error message.
    ''' </summary>
    Private Function InitiatCheckIn(ByVal request As AppWebRequest) As String
        Dim booking As Reservation = BusinessLogic.ReservationManager.GetReservation(request.ResNum)
        Dim errorMessage As String = ""
        Dim originName As String = "CW Connect"
        If booking Is Nothing Then
            errorMessage = "Reservation Not Found"
        Else
            Try

                If Not String.IsNullOrEmpty(request.Employee) Then originName = request.Employee
                If Not String.IsNullOrEmpty(request.VehYear) Or Not String.IsNullOrEmpty(request.VehMake) Then
                    Dim vehichle As New Vehicle
                    Dim vehList As VehicleList = VehicleManager.GetVehiclesByGuestID(CType(booking, WebReservation).Guest.GuestID)
                    Dim vehfound As Boolean
                    ' A vehicle matches only when its year text equals the requested year and its
                    ' MakeModel equals make and model joined by one space.
                    For Each veh As Vehicle In vehList
                        If veh.Year.ToString = request.VehYear Then
                            If veh.MakeModel = (request.VehMake & " " & request.VehModel) Then
                                vehfound = True
                                vehichle = veh
                                Exit For
                            End If
                        End If
                    Next
                    vehichle.ReservationNumber = CType(booking, WebReservation).ReservationNumber
                    If Not vehfound Then
                        vehichle.GuestID = CType(booking, WebReservation).Guest.GuestID
                        vehichle.MakeModel = request.VehMake & " " & request.VehModel
                        vehichle.Color = If(String.IsNullOrEmpty(request.VehColor), "", request.VehColor)
                        vehichle.License = If(String.IsNullOrEmpty(request.VehLic), "", request.VehLic)
                        vehichle.State = If(String.IsNullOrEmpty(request.VehState), "", request.VehState)
                        ' The year is set only when it is numeric, so a new vehicle may be saved
                        ' with no year.
                        If IsNumeric(request.VehYear) Then vehichle.Year = CInt(request.VehYear)
                        VehicleManager.AddVehicle(vehichle)
                    Else
                        VehicleManager.LinkVehicle(vehichle)
                    End If
                End If

                Dim note As ReservationNote = ReservationNoteManager.GetNote(request.ResNum)
                If note IsNot Nothing Then
                    note.AddNote("Online Checkin initiated. Estimated arrival time: " & request.EstArrival)
                Else
                    note = New ReservationNote("Online Checkin initiated. Estimated arrival time: " & request.EstArrival)
                End If
                ResLogManager.saveItem(New ResLog(CType(booking, WebReservation).ReservationNumber, "Check In initiated", 0, booking.Balance, originName))
                ReservationNoteManager.Save(note)

            Catch ex As Exception
                errorMessage = ex.Message
            End Try
        End If

        Dim serializer = New JavaScriptSerializer
        If String.IsNullOrEmpty(errorMessage) Then
            Return serializer.Serialize(BusinessLogic.CostManager.GetCostSummary(booking, False))
        Else
            Return serializer.Serialize(New GuestReservation(errorMessage))
        End If
    End Function

    ''' <summary>
    ''' Completes an online check-in. An optional payment is applied first, then the sale date and
    ''' "Checked In" status are saved and logged, then a receipt is printed and emailed with the
    ''' site and any payment. These are saved before the receipt is printed, so a print error
    ''' returned here does not undo the check-in.
    ''' </summary>
    Private Function FinalizeCheckIn(ByVal request As AppWebRequest) As String
        Dim returnStatus As New GuestCheckInStatus
        Dim serializer = New JavaScriptSerializer
        Dim errorMessage As String = ""
        Dim attachments As New List(Of String)
        Try
            Dim guestRes As Reservation = BusinessLogic.ReservationManager.GetReservation(request.ResNum)
            Dim rentalSiteType As Site = BusinessLogic.SiteManager.GetSite(CType(guestRes, WebReservation).RentalSpace.SiteNumber, CType(guestRes, WebReservation).RentalSpace.SiteType)
            Dim empname As String
            ' The reservation's employee name is used in the log entries, or the default origin
            ' name when it is blank.
            If String.IsNullOrEmpty(CType(guestRes, WebReservation).EmployeeName) Then
                empname = "CW Connect"
            Else
                empname = CType(guestRes, WebReservation).EmployeeName
            End If
            If guestRes Is Nothing Then
                returnStatus.Status = "Failed: Reservation does not exist"
                Return serializer.Serialize(returnStatus)
            End If
            Dim paid As Single = 0
            If request.Amount > 0 Then
                Dim payment As Credit = Utilities.ParsePayment(request)
                payment.GroupResNum = CType(guestRes, WebReservation).GroupReservationNumber
                If payment.CCSurcharge > 0 Then
                    Dim surchageitem As ChargeDiscountItem = ChargeDiscountItemManager.GetItemByApplyTo("Credit")
                    If surchageitem Is Nothing Then
                        Utilities.AddCCSurcharge(CInt(request.ResNum), "Processing Fee", payment.CCSurcharge, guestRes.Balance)
                    Else
                        Utilities.AddCCSurcharge(CInt(request.ResNum), surchageitem.Description, payment.CCSurcharge, guestRes.Balance)
                    End If
                End If
                PaymentManager.SavePayment(payment)
                Dim card As CreditCard = WebReservationManager.CreateCreditCardData(payment, CType(guestRes, WebReservation).Guest.GuestID)
                CreditCardManager.SaveItem(card)
                If payment.SplitPay Then WebReservationManager.SaveSplitPay(payment, guestRes)
                paid = payment.AmountApplied
                guestRes.Balance = CSng(Format(guestRes.Balance + payment.CCSurcharge - payment.AmountApplied, "#0.00"))
                ResLogManager.saveItem(New ResLog(CType(guestRes, WebReservation).ReservationNumber, "Check In Payment", payment.AmountApplied, guestRes.Balance, empname))
            End If
            guestRes.SaleDate = Now
            guestRes.ReservationStatus = "Checked In"
            ReservationManager.SaveReservation(guestRes, False)
            ResLogManager.saveItem(New ResLog(CType(guestRes, WebReservation).ReservationNumber, "Check In Complete", 0, guestRes.Balance, empname))
            Dim mail As New Email
            Dim receiptName As String = Utilities.PrintCheckinReceipt(CType(guestRes, WebReservation), errorMessage)
            If String.IsNullOrEmpty(receiptName) Then
                If Not String.IsNullOrEmpty(errorMessage) Then
                    returnStatus.Status = errorMessage
                    Return serializer.Serialize(returnStatus)
                End If
            Else
                attachments.Add(receiptName)
                mail.Attachments = attachments
            End If
            mail.Subject = systemSetup.CGName & " Online Check In"
            mail.Body = "Your check in is complete for " & CType(guestRes, WebReservation).CheckInDate.ToShortDateString & System.Environment.NewLine & System.Environment.NewLine &
                "Rental Space Type: " & rentalSiteType.SiteType & "-" & rentalSiteType.UnitType & System.Environment.NewLine &
                "Rental Space:" & rentalSiteType.SiteNumber & System.Environment.NewLine
            ' Payment and balance lines are added to the mail only when a payment was applied in
            ' this call.
            If paid > 0 Then
                mail.Body &= "Payment: " & Format(paid, "$#0.00") & System.Environment.NewLine &
                "Balance: " & Format(guestRes.Balance, "$#0.00")
            End If
            mail.Body &= System.Environment.NewLine &
                "Your receipt is attached. We hope you enjoy your stay. If you have any problems or questions, please contact us for assistance" & System.Environment.NewLine & System.Environment.NewLine & System.Environment.NewLine &
                "Sincerely," & System.Environment.NewLine & System.Environment.NewLine & Utilities.GetCampgroundEmailFooter()
            mail.ToAddress = CType(guestRes, WebReservation).Guest.Email
            returnStatus.Status = "Success"
            If Not Utilities.SendEmail(mail, errorMessage, True) Then
                returnStatus.Status = "Success, email send failure"
                DebugLogging("Email Failure: " & errorMessage)
            End If
            returnStatus.SiteType = rentalSiteType.SiteType & "-" & rentalSiteType.UnitType
            returnStatus.SiteNum = CType(guestRes, WebReservation).RentalSpace.SiteNumber
            Try
                Application.DoEvents()
                ' When no receipt was printed, the delete fails inside the empty handler and the
                ' status is still returned.
                File.Delete(receiptName)
            Catch
            End Try
            Return serializer.Serialize(returnStatus)
        Catch ex As Exception
            returnStatus.Status = ex.Message
            Return serializer.Serialize(returnStatus)
        End Try
    End Function

#End Region

#Region "Component Designer"

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is only disposed when disposing and it is set. The base class is disposed in
        ' every case.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Runs this one service in the process. ServiceBase.Run returns only when the service
        ' stops.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.ServiceName = "WebRes"

    End Sub

#End Region

End Class
