Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Networking
    ''' <summary>
    ''' Sends one HTTP/1.1 request over TLS to already resolved addresses. The server certificate is
    ''' checked against the host name as usual.
    ''' </summary>
    Public NotInheritable Class DirectTlsHttp
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The addresses are tried in turn until one accepts the connection. Past the time a
        ''' TimeoutException is thrown; a cancelled token gives OperationCanceledException.
        ''' </summary>
        Public Shared Function Send(host As String, addresses As IPAddress(), port As Integer, method As String, pathAndQuery As String,
                                    headers As List(Of KeyValuePair(Of String, String)), body As Byte(),
                                    timeoutMilliseconds As Integer, cancellationToken As CancellationToken) As RawHttpResponse
            ' One deadline covers the whole call, meaning every connect attempt plus the TLS
            ' exchange. Math.Max keeps a zero or negative timeout at 1 ms. For example, with 30000
            ' ms, if the first address fails after 10 s, about 20 s are left for everything after.
            Dim deadline = DateTime.UtcNow.AddMilliseconds(Math.Max(1, timeoutMilliseconds))
            ' Keeps the SocketException of the latest failed connect, to become the inner
            ' exception at the end. If addresses is empty, it stays Nothing.
            Dim lastError As Exception = Nothing
            For Each address In addresses
                ' A fresh client is created for each address, with that address's family, so IPv6
                ' addresses get an IPv6 socket. Using closes a failed client before the next
                ' address is tried.
                Using client As New TcpClient(address.AddressFamily)
                    Try
                        ' Only SocketException moves on to the next address. A timeout or
                        ' cancellation during connect leaves Send at once. WaitOrAbort unwraps the
                        ' AggregateException, which is how a refused connect arrives here as
                        ' SocketException.
                        WaitOrAbort(client.ConnectAsync(address, port), deadline, cancellationToken, client)
                    Catch ex As SocketException
                        lastError = ex
                        Continue For
                    End Try

                    ' The blocking exchange runs on a pool thread so that this thread can stop
                    ' waiting at the deadline or on the token.
                    Dim pending = Task.Run(Function() Exchange(client.GetStream(), host, port, method, pathAndQuery, headers, body))
                    ' The wait gets only the time the connect attempts left over. A failure inside
                    ' Exchange, such as a bad certificate or a malformed response, propagates out
                    ' and does not try the next address.
                    WaitOrAbort(pending, deadline, cancellationToken, client)
                    ' WaitOrAbort returns only when the task has completed without fault, so
                    ' Result neither blocks nor wraps an exception here.
                    Return pending.Result
                End Using
            Next
            ' Reached only when every address refused the connection, or when addresses is empty.
            Throw New IOException("Could not connect to " & host & ".", lastError)
        End Function

        ''' <summary>
        ''' Closing the connection ends a read or connect that outlives the deadline or the token.
        ''' </summary>
        Private Shared Sub WaitOrAbort(work As Task, deadline As DateTime, cancellationToken As CancellationToken, client As TcpClient)
            Dim finished As Boolean
            Try
                ' The remaining time is recomputed on each call and clamped at 0. Once the
                ' deadline has passed, Wait returns False at once unless the task has already
                ' finished.
                finished = work.Wait(CInt(Math.Max(0, (deadline - DateTime.UtcNow).TotalMilliseconds)), cancellationToken)
            Catch ex As OperationCanceledException
                client.Close()
                Throw
            Catch ex As AggregateException
                ' Task.Wait wraps the task's failure in AggregateException. Unwrapping it lets
                ' Send catch SocketException and lets callers see IOException and similar types
                ' directly.
                Throw ex.GetBaseException()
            End Try
            If Not finished Then
                client.Close()
                Throw New TimeoutException("The request timed out.")
            End If
        End Sub

        Private Shared Function Exchange(network As Stream, host As String, port As Integer, method As String, pathAndQuery As String,
                                         headers As List(Of KeyValuePair(Of String, String)), body As Byte()) As RawHttpResponse
            ' Passing False means disposing the SslStream also disposes the network stream beneath
            ' it.
            Using tls As New SslStream(network, False)
                ' The certificate is validated against host, not against the IP address that was
                ' dialled, so connecting by address still checks the name.
                tls.AuthenticateAsClient(host)

                Dim head As New StringBuilder()
                head.Append(method).Append(" ").Append(pathAndQuery).Append(" HTTP/1.1").Append(vbCrLf)
                ' The port is left out only for 443. For example, port 8443 gives "Host:
                ' name:8443".
                head.Append("Host: ").Append(If(port = 443, host, host & ":" & port)).Append(vbCrLf)
                ' A Nothing list of headers is treated as empty. The headers are written in the
                ' order given, after Host.
                For Each header In If(headers, New List(Of KeyValuePair(Of String, String))())
                    head.Append(header.Key).Append(": ").Append(header.Value).Append(vbCrLf)
                Next
                ' A zero-length array still sends "Content-Length: 0". A Nothing body sends no
                ' length.
                If body IsNot Nothing Then head.Append("Content-Length: ").Append(body.Length).Append(vbCrLf)
                ' Asking the server to close the connection is what lets the read-to-end branch
                ' below finish.
                head.Append("Connection: close").Append(vbCrLf).Append(vbCrLf)
                Dim headBytes = Encoding.UTF8.GetBytes(head.ToString())
                tls.Write(headBytes, 0, headBytes.Length)
                If body IsNot Nothing Then tls.Write(body, 0, body.Length)
                tls.Flush()

                ' The buffer spares ReadLine one SslStream read per byte. All later reads must go
                ' through reader, because it may already hold body bytes read past the head.
                Dim reader As New BufferedStream(tls)
                Dim response As New RawHttpResponse()
                ' "HTTP/1.1 200 OK" gives 200 and "OK".
                Dim statusParts = ReadLine(reader).Split(New Char() {" "c}, 3)
                ' A status line without a space, such as an empty one, is rejected. A non-numeric
                ' code makes Integer.Parse throw FormatException.
                If statusParts.Length < 2 Then Throw New IOException("Invalid HTTP status line.")
                response.StatusCode = Integer.Parse(statusParts(1))
                response.ReasonPhrase = If(statusParts.Length > 2, statusParts(2), String.Empty)
                Do
                    Dim line = ReadLine(reader)
                    If line.Length = 0 Then Exit Do
                    Dim colon = line.IndexOf(":"c)
                    ' Lines with no colon, or with the colon first, are skipped. Repeated header
                    ' names are all kept, in order.
                    If colon > 0 Then response.Headers.Add(New KeyValuePair(Of String, String)(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()))
                Loop

                Dim content As New MemoryStream()
                Dim contentLength As Long
                ' HEAD and status codes 204 and 304 never carry a body, even when a Content-Length
                ' is present.
                If String.Equals(method, "HEAD", StringComparison.OrdinalIgnoreCase) OrElse response.StatusCode = 204 OrElse response.StatusCode = 304 Then
                    ' No body follows.
                ElseIf If(response.FindHeader("Transfer-Encoding"), String.Empty).IndexOf("chunked", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Do
                        Dim sizeLine = ReadLine(reader)
                        Dim extension = sizeLine.IndexOf(";"c)
                        ' The chunk size is hexadecimal and any ";extension" is dropped. For
                        ' example, "1a;x" gives 26 bytes. Text that is not hexadecimal throws
                        ' FormatException.
                        Dim size = Convert.ToInt64(If(extension >= 0, sizeLine.Substring(0, extension), sizeLine).Trim(), 16)
                        If size = 0 Then Exit Do
                        CopyBytes(reader, content, size)
                        ' This consumes the CRLF that ends each chunk's data.
                        ReadLine(reader)
                    Loop
                    ' Trailer lines end with an empty one.
                    Do While ReadLine(reader).Length > 0
                    Loop
                ElseIf Long.TryParse(response.FindHeader("Content-Length"), contentLength) Then
                    ' Exactly contentLength bytes are read. An early close throws
                    ' EndOfStreamException.
                    CopyBytes(reader, content, contentLength)
                Else
                    ' With neither a chunked encoding nor a length, the body is everything until
                    ' the server closes the connection.
                    reader.CopyTo(content)
                End If
                response.Body = content.ToArray()
                Return response
            End Using
        End Function

        Private Shared Function ReadLine(stream As Stream) As String
            Dim bytes As New List(Of Byte)()
            Do
                ' LF ends the line and CR bytes are dropped wherever they appear. The bytes are
                ' decoded once at the end, so multibyte UTF-8 characters are never split.
                Dim value = stream.ReadByte()
                If value < 0 Then
                    ' A close with nothing read throws, so the header and trailer loops cannot end
                    ' silently. A close after a partial line returns that partial line.
                    If bytes.Count = 0 Then Throw New EndOfStreamException("The connection closed before the response ended.")
                    Exit Do
                End If
                If value = 10 Then Exit Do
                If value <> 13 Then bytes.Add(CByte(value))
            Loop
            Return Encoding.UTF8.GetString(bytes.ToArray())
        End Function

        Private Shared Sub CopyBytes(source As Stream, target As Stream, count As Long)
            Dim buffer(8191) As Byte
            Do While count > 0
                ' Math.Min stops the read at count, so bytes of the next chunk stay in reader. For
                ' example, 20000 bytes are read as 8192, 8192, then 3616.
                Dim read = source.Read(buffer, 0, CInt(Math.Min(buffer.Length, count)))
                If read = 0 Then Throw New EndOfStreamException("The connection closed before the response ended.")
                target.Write(buffer, 0, read)
                count -= read
            Loop
        End Sub
    End Class
End Namespace
