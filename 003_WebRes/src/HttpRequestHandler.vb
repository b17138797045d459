' Accepts HTTP requests on one prefix and answers each with the text that a RequestReceived
' handler leaves in the ByRef response. ListenAsynchronously must run first, because it creates
' the listener that ContextReceived and StopListening use. Each accepted context re-arms the
' accept loop before its worker thread starts, so requests are served concurrently. Read and
' handler failures are logged, and a reply is still attempted, empty when no handler set one.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' The service's listener on System.Net.HttpListener: each request's body is raised on a thread of
''' its own through RequestReceived, and the response the handler sets is written back as the body.
''' </summary>
Public Class HttpRequestHandler

    Private listener As HttpListener

    ''' <summary>
    ''' Handlers run on the request's worker thread, not on the thread that started listening.
    ''' Whatever is left in response after they return becomes the reply body.
    ''' </summary>
    Public Event RequestReceived(ByVal request As String, ByRef response As String)

    Public Sub ListenAsynchronously(ByVal prefix As String)
        listener = New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        ' Only one accept is pending at a time; each later accept is armed from ContextReceived.
        listener.BeginGetContext(AddressOf ContextReceived, Nothing)
    End Sub

    Public Sub StopListening()
        If listener IsNot Nothing AndAlso listener.IsListening Then
            listener.Stop()
            listener.Close()
        End If
    End Sub

    Private Sub ContextReceived(ByVal result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            ' After Stop or Close, EndGetContext throws. Returning here without re-arming ends the
            ' accept loop.
            context = listener.EndGetContext(result)
        Catch ex As Exception
            Return 'the listener was stopped
        End Try
        ' Re-arming before the work is handed off means a slow handler does not hold back the next
        ' request.
        listener.BeginGetContext(AddressOf ContextReceived, Nothing)
        Dim worker As New Thread(Sub() HandleRequest(context))
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub HandleRequest(ByVal context As HttpListenerContext)
        Dim response As String = ""
        Try
            Dim request As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                request = reader.ReadToEnd()
            End Using
            RaiseEvent RequestReceived(request, response)
        Catch ex As Exception
            LogException("Listener: " & ex.Message)
        Finally
            Try
                ' A handler may set response to Nothing, so it is replaced by an empty body.
                Dim buffer As Byte() = Encoding.UTF8.GetBytes(If(response, ""))
                context.Response.ContentType = "text/plain; charset=utf-8"
                context.Response.ContentLength64 = buffer.Length
                context.Response.OutputStream.Write(buffer, 0, buffer.Length)
                ' Closing the output stream completes the response and sends it to the client.
                context.Response.OutputStream.Close()
            Catch ex As Exception
                LogException("Listener response: " & ex.Message)
            End Try
        End Try
    End Sub

End Class
