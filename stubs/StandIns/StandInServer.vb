' Stand-in test server base: an HttpListener on 127.0.0.1 that answers with JSON and prints each
' request it serves. It is not part of the agent.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Public MustInherit Class StandInServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()

    Protected Overridable ReadOnly Property JsonContentType As String = "application/json"

    ''' <summary>
    ''' Listens on http://127.0.0.1:httpPort/ and, when httpsPort is above 0, on https://*:httpsPort/
    ''' with the certificate that stubs/make-certs.sh left in Mono's httplistener folder.
    ''' </summary>
    Public Sub Start(httpPort As Integer, Optional httpsPort As Integer = 0)
        If httpPort > 0 Then _listener.Prefixes.Add("http://127.0.0.1:" & httpPort & "/")
        If httpsPort > 0 Then
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener")
            File.Copy(Path.Combine(folder, "server.cer"), Path.Combine(folder, httpsPort & ".cer"), True)
            File.Copy(Path.Combine(folder, "server.pvk"), Path.Combine(folder, httpsPort & ".pvk"), True)
            _listener.Prefixes.Add("https://*:" & httpsPort & "/")
        End If
        _listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Answer(context))
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim status As Integer = 200
        Dim reply As Object
        Try
            Dim body = New StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
            reply = Handle(context.Request, body, status)
        Catch ex As Exception
            status = 500
            reply = New Dictionary(Of String, Object) From {{"message", ex.Message}}
        End Try
        Console.WriteLine("{0:HH:mm:ss} {1} {2} {3} -> {4}", DateTime.Now, [GetType]().Name, context.Request.HttpMethod, context.Request.Url.PathAndQuery, status)

        Try
            context.Response.StatusCode = status
            Dim bytes = TryCast(reply, Byte())
            If bytes IsNot Nothing Then
                ' Files go out chunked, as a streaming server would send them.
                context.Response.ContentType = "application/zip"
                context.Response.SendChunked = True
            Else
                context.Response.ContentType = JsonContentType
                bytes = Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(reply))
                context.Response.ContentLength64 = bytes.Length
            End If
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Catch ex As Exception
            Console.WriteLine("  reply failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the reply, a JSON-serializable object or the bytes of a file, and sets status.
    ''' </summary>
    Protected MustOverride Function Handle(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object

    Protected Shared Function Message(text As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"message", text}}
    End Function

    Protected Shared Function ParseJson(body As String) As Dictionary(Of String, Object)
        Return If(TryCast(New JavaScriptSerializer().DeserializeObject(If(body, String.Empty)), Dictionary(Of String, Object)), New Dictionary(Of String, Object)())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
