' Stand-in for the maker's web host, which is not part of this project: the host that relays guests'
' and managers' requests to the service's listener and receives the service's reports. Its
' endpoints, on 127.0.0.1, by the last part of the path:
'   KeyIn.php            keeps the key the service hands over ({"CID":..,"Key":".."})
'   KeyOut.php           drops the key it holds, answers ok
'   testconnectenc.php   opens Data with its key: inboundconnect=success&ip=<caller>, or
'                        inboundconnect=decryptfailure&ip=<caller> when it cannot
'   UpdateIP.php, ResCount.php   recorded, answers ok
'   UpdateDashboard.php  opens Data and keeps the dashboard JSON: Successfully updated, or
'                        DecryptionFailure / Invalid data
' Commands (with the service's MONO_REGISTRY_PATH):
'   WebHost serve <port> [<ftp host:port>]   points the registry's WebRequestURL (and FTPHost) at
'                                            this machine and serves until stopped; start it
'                                            before the service
'   WebHost relay "<request line or JSON>"   encrypts it with the service's key (the registry's
'                                            EncryptionKey), posts it to the service's listener
'                                            (the registry's port) and prints the decrypted reply

Public Module Program

    Public Function Main(args() As String) As Integer
        If args.Length >= 2 AndAlso args(0) = "serve" Then
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(WebRes.Util.Globals.Constants.HKLM_Node)
                key.SetValue("WebRequestURL", "http://127.0.0.1:" & args(1))
                If args.Length > 2 Then key.SetValue("FTPHost", args(2))
                key.Flush() 'on disk before the service starts (Mono's registry is a folder each process reads once)
            End Using
            Dim host As New Host(CInt(args(1))) With {.Echo = True}
            host.Start()
            Console.WriteLine("Web host stand-in on http://127.0.0.1:" & args(1) & "/")
            Thread.Sleep(Timeout.Infinite)
        ElseIf args.Length >= 2 AndAlso args(0) = "relay" Then
            Console.WriteLine(Relay(args(1)))
        Else
            Console.Error.WriteLine("usage: WebHost serve <port> [<ftp host:port>] | WebHost relay ""<request>""")
            Return 2
        End If
        Return 0
    End Function

    ''' <summary>
    ''' As the host hands a request on: 100TestConnection and DecryptionFailure plain, the rest
    ''' encrypted; the reply decrypted.
    ''' </summary>
    Public Function Relay(request As String) As String
        If WebRes.Util.Globals.Tools.GetHKLMRegistryValue(WebRes.Util.Globals.Constants.HKLM_Node, "EncryptionKey", "") = "" Then Return "No key in the registry yet: start the service first"
        Dim body As String = If(request = "100TestConnection" Or request = "DecryptionFailure", request, WebRes.Utilities.EncryptData(request))
        Using client As New WebClient
            Return WebRes.Utilities.DecryptData(client.UploadString("http://127.0.0.1:" & WebRes.Util.Globals.Tools.GetHKLMRegistryValue(WebRes.Util.Globals.Constants.HKLM_Node, "port", "") & "/", body))
        End Using
    End Function

End Module

Public Class Host
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Private ReadOnly serializer As New JavaScriptSerializer
    ''' <summary>The key the service handed over; Nothing after KeyOut.php.</summary>
    Public Key As Byte()
    ''' <summary>What each endpoint received ("UpdateIP.php clientid=..", "UpdateDashboard.php {json}").</summary>
    Public ReadOnly Received As New List(Of String)
    Public Echo As Boolean

    Public Sub New(port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        Sodium.SodiumCore.Init()
        listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    ''' <summary>The entries received at the endpoint, without its name.</summary>
    Public Function ReceivedAt(endpoint As String) As List(Of String)
        SyncLock Received
            Return Received.Where(Function(r) r.StartsWith(endpoint & " ")).Select(Function(r) r.Substring(endpoint.Length + 1)).ToList()
        End SyncLock
    End Function

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit Do 'stopped
            End Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim reply As String
            Try
                reply = Answer(Path.GetFileName(context.Request.Url.AbsolutePath), body, context.Request.RemoteEndPoint.Address.ToString)
            Catch ex As Exception
                reply = "error: " & ex.Message
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.OutputStream.Close()
        Loop
    End Sub

    Private Function Answer(endpoint As String, body As String, caller As String) As String
        Select Case endpoint.ToLower
            Case "keyin.php"
                Key = Convert.FromBase64String(CStr(serializer.Deserialize(Of Dictionary(Of String, Object))(body)("Key")))
                Record(endpoint, "key received")
                Return "ok"
            Case "keyout.php"
                Key = Nothing
                Record(endpoint, body)
                Return "ok"
            Case "testconnectenc.php"
                Dim data As String = Open(CStr(serializer.Deserialize(Of Dictionary(Of String, Object))(body)("Data")))
                Record(endpoint, If(data, "(not opened)"))
                Return "inboundconnect=" & If(data = "TestConnect", "success", "decryptfailure") & "&ip=" & caller
            Case "updatedashboard.php"
                Dim json As String = Open(CStr(serializer.Deserialize(Of Dictionary(Of String, Object))(body)("Data")))
                If json Is Nothing Then Return "DecryptionFailure"
                Try
                    serializer.DeserializeObject(json)
                Catch ex As Exception
                    Return "Invalid data"
                End Try
                Record(endpoint, json)
                Return "Successfully updated"
            Case Else
                Record(endpoint, WebUtility.UrlDecode(body))
                Return "ok"
        End Select
    End Function

    ''' <summary>Data as the service seals it (base64 of the 24-byte nonce and the secretbox), opened with the key held; Nothing when it does not open.</summary>
    Private Function Open(data As String) As String
        Try
            Dim bytes As Byte() = Convert.FromBase64String(data)
            Return Encoding.UTF8.GetString(Sodium.SecretBox.Open(bytes.Skip(24).ToArray(), bytes.Take(24).ToArray(), Key))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub Record(endpoint As String, text As String)
        SyncLock Received
            Received.Add(endpoint & " " & text)
        End SyncLock
        If Echo Then Console.WriteLine(endpoint & " " & text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

End Class
