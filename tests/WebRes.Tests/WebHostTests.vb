' Tests that run the service's private timer handler by reflection against a local web host, then
' check what the host received and what the registry and database hold. The constructor gives each
' test a fresh test database, a host on a free loopback port and a new encryption key. Dispose
' stops the host and turns ops data off again. Tick is the only way the tests drive the service,
' and ServiceTag reads back the stamp the exchange leaves.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports WebRes.BLL.BusinessLogic
Imports WebRes.Util.Globals
Imports Xunit

''' <summary>
''' The service's exchange with the maker's web host, here the stand-in stubs/WebHost on a free port
''' of 127.0.0.1: the key it hands over, the TestConnect tick and the dashboard post.
''' </summary>
Public Class WebHostTests
    Implements IDisposable

    Private ReadOnly host As WebHost.Host

    Public Sub New()
        TestDatabase.Create()
        ' Binding port 0 lets the system choose a free port. The listener is stopped at once so
        ' the host can bind that same port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        host = New WebHost.Host(port)
        host.Start()
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebRequestURL", "http://127.0.0.1:" & port)
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "WebIP", "")
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "LastBackup", Now.ToString) ' the nightly backup is done
        ' systemSetup is a shared cached value, so it is reloaded here and again in any test that
        ' changes SystemTbl2.
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
        Utilities.GenerateNewEncryptionKey(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Dispose()
        ' OpsDataEnabled is shared, so resetting it keeps the dashboard test's True from reaching
        ' other tests.
        Utilities.OpsDataEnabled = False
    End Sub

    ''' <summary>A timer tick; the 6th runs the web host exchange.</summary>
    Private Shared Sub Tick(service As Service1, sixth As Boolean)
        ' Presetting the private counter to 5 makes this call count as the sixth tick. With False
        ' the counter keeps its new-service value.
        If sixth Then GetType(Service1).GetField("sheppardTickCount", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, 5)
        ' The handler is private, so it is invoked by reflection, with both sender and event
        ' arguments passed as Nothing.
        GetType(Service1).GetMethod("SheppardTimer_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, {Nothing, Nothing})
    End Sub

    Private Shared Function ServiceTag() As Date
        Return CDate(DatabaseManager.GetTable("Select ServiceTag From WebResSetup").Rows(0)(0))
    End Function

    <Fact>
    Public Sub TestConnectTickSetsServiceTagAndReportsTheIPAndTheCount()
        TestDatabase.Insert("ReservTbl", "ResNum", 1, "GuestID", 5, "DateMade", Now.Date.AddDays(-2))
        DatabaseManager.UpdateColumnIDIsNumeric("SystemTbl2", "CustID", 0, "PPRStartDate", Now.Date.AddDays(-3).ToString("MM/dd/yyyy"))
        Utilities.systemSetup = SystemSetupManager.GetSystemSetup()
        Using service As New Service1
            Tick(service, True)
        End Using
        Assert.Equal(Now.Date, ServiceTag().Date)
        Assert.Equal({"TestConnect"}, host.ReceivedAt("testconnectenc.php"))
        ' WebIP was cleared in the constructor, so the tick reports and stores the loopback
        ' address.
        Assert.Equal({"clientid=0&ip=127.0.0.1"}, host.ReceivedAt("UpdateIP.php"))
        Assert.Equal("127.0.0.1", Tools.GetStoredIP())
        Assert.Equal({"clientid=0&count=1&from=" & Now.AddDays(-3).ToString("yyyy-MM-dd") & "&to=" & Now.AddDays(-1).ToString("yyyy-MM-dd")}, host.ReceivedAt("ResCount.php"))
        Assert.Equal(Now.Date, SystemSetupManager.GetSystemSetup().PPRLastCounted.Value)
    End Sub

    <Fact>
    Public Sub DataRoundTripsAndAKeyTheHostCannotUseIsRepaired()
        Dim sealedText As String = Utilities.EncryptData("1SiteType=Campsite")
        Assert.Equal("1SiteType=Campsite", Utilities.DecryptData(sealedText))
        ' After this the host cannot read what the service sends, which leads to the reset tag,
        ' the single KeyOut post and the registry taking the host's key.
        host.Key = Sodium.SecretBox.GenerateKey() ' the host holds another key

        Using service As New Service1
            Tick(service, True)
        End Using
        Assert.Equal(#1/1/1993#, ServiceTag())
        Assert.Single(host.ReceivedAt("KeyOut.php"))
        Assert.Equal(Tools.GetHKLMRegistryValue(Constants.HKLM_Node, "EncryptionKey", ""), Convert.ToBase64String(host.Key))
        ' DecryptData hands back text it cannot open unchanged.
        Assert.Equal(sealedText, Utilities.DecryptData(sealedText)) ' the old key is gone
    End Sub

    <Fact>
    Public Sub DashboardPostsReachTheHostAsJsonWithMissedDaysFilledIn()
        TestDatabase.Insert("AppSystem", "ID", "CWConnectPW", "Data", "secret")
        ' A last post two days ago makes one tick post today-2, today-1 and today in order, then
        ' stamp today.
        Tools.SetHKLMRegistryValue(Constants.HKLM_Node, "CWConnectPost", Now.AddDays(-2).ToString)
        Utilities.OpsDataEnabled = True

        Using service As New Service1
            Tick(service, False)
        End Using
        Dim serializer As New JavaScriptSerializer
        ' Only each body's UploadDate is kept, in the order the host received the bodies.
        Dim dates As List(Of String) = host.ReceivedAt("UpdateDashboard.php").Select(Function(json) CStr(serializer.Deserialize(Of Dictionary(Of String, Object))(json)("UploadDate"))).ToList()
        Assert.Equal({Now.AddDays(-2), Now.AddDays(-1), Now}.Select(Function(d) d.ToString("yyyy-MM-dd")), dates)
        Assert.Equal(Now.Date, CDate(Tools.GetHKLMRegistryValue(Constants.HKLM_Node, "CWConnectPost", "")).Date)
    End Sub

End Class
