Imports System.IO
Imports System.Text

Namespace Ipc
    ''' <summary>
    ''' Length-prefixed transport over a <see cref="Stream"/>:
    ''' [int32 length, little-endian][UTF-8 payload bytes].
    ''' Used both by the server and the client so payloads never require terminators and are safe
    ''' for arbitrary UTF-8 (phone numbers, messages with newlines, etc.).
    ''' </summary>
    Friend NotInheritable Class PipeTransport
        ''' <summary>
        ''' 4 MiB is 4,194,304 bytes. Only the reader enforces this limit.
        ''' </summary>
        Private Const MaxMessageLength As Integer = 4 * 1024 * 1024

        Private Sub New()
        End Sub

        Public Shared Sub WriteMessage(stream As Stream, payload As String)
            Dim body As Byte() = Encoding.UTF8.GetBytes(If(payload, String.Empty))
            ' BitConverter uses the machine's byte order, which is little-endian on Windows
            ' x86/x64. Both ends use it, so they agree. Example: "OK" is sent as 02 00 00 00
            ' followed by 2 body bytes.
            Dim header As Byte() = BitConverter.GetBytes(body.Length)
            stream.Write(header, 0, 4)
            If body.Length > 0 Then stream.Write(body, 0, body.Length)
            ' Flushing makes sure the peer's blocking read receives the whole frame.
            stream.Flush()
        End Sub

        ''' <summary>
        ''' Reads a complete message from the stream. Throws <see cref="EndOfStreamException"/> if the
        ''' peer closes the pipe, <see cref="IOException"/> on protocol violation, or
        ''' <see cref="TimeoutException"/> if the deadline passes before the message is received.
        ''' </summary>
        Public Shared Function ReadMessage(stream As Stream, timeoutMilliseconds As Integer) As String
            ' The read runs on a worker task so that the wait can be bounded by the timeout.
            Dim readTask As Task(Of String) = Task.Run(Function() ReadMessageCore(stream))
            Dim finished As Boolean = False
            Try
                finished = readTask.Wait(timeoutMilliseconds)
            Catch ex As AggregateException
                ' The AggregateException is unwrapped so callers can catch EndOfStreamException or
                ' IOException by type, as ServerLoop does.
                Throw ex.GetBaseException()
            End Try
            If Not finished Then Throw New TimeoutException("Agent pipe read timed out.")
            Return readTask.Result
        End Function

        Private Shared Function ReadMessageCore(stream As Stream) As String
            Dim header As Byte() = New Byte(3) {}
            ReadFully(stream, header, 4)
            Dim length As Integer = BitConverter.ToInt32(header, 0)
            ' A negative or oversized header is rejected before any buffer is allocated.
            If length < 0 OrElse length > MaxMessageLength Then
                Throw New IOException("Invalid pipe message length.")
            End If
            If length = 0 Then Return String.Empty
            Dim body As Byte() = New Byte(length - 1) {}
            ReadFully(stream, body, length)
            Return Encoding.UTF8.GetString(body)
        End Function

        Private Shared Sub ReadFully(stream As Stream, buffer As Byte(), count As Integer)
            Dim totalRead As Integer = 0
            While totalRead < count
                ' Read may return fewer bytes than asked for. A return of zero means the peer
                ' closed the pipe.
                Dim read As Integer = stream.Read(buffer, totalRead, count - totalRead)
                If read = 0 Then
                    Throw New EndOfStreamException("Pipe stream closed by peer.")
                End If
                totalRead += read
            End While
        End Sub
    End Class
End Namespace
