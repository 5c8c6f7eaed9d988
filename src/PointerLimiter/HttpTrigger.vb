Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>A small HTTP trigger on a TCP port of this machine (loopback only), e.g. for a Stream Deck.
''' Minimal HTTP/1.1 over a TcpListener. Raises <see cref="Request"/> with the path and parsed query.
''' A request the consumer marks Handled yields 200; otherwise 404. HEAD yields 200, other methods 405.</summary>
Public NotInheritable Class HttpTrigger
    Implements IDisposable

    ''' <summary>
    ''' Bound only to IPAddress.Loopback by Start; Stop sets it back to Nothing.
    ''' </summary>
    Private _listener As TcpListener
    Private _thread As Thread
    ''' <summary>
    ''' Shared between Start/Stop and the accept thread: AcceptLoop checks it on each pass, and
    ''' after Stop clears it, accept errors are dropped without a diagnostic.
    ''' </summary>
    Private _running As Boolean

    Public Event Request(req As HttpTriggerRequest)
    Public Event Diagnostic(text As String)

    Public ReadOnly Property IsListening As Boolean
        Get
            Return _running
        End Get
    End Property

    Public Sub Start(port As Integer)
        ' Stopping first releases any earlier listener, so calling Start again with another port
        ' rebinds cleanly.
        [Stop]()
        ' Port 0 is rejected here, so the listener never takes an ephemeral port; the upper bound
        ' is 65535.
        If port <= 0 OrElse port > IPEndPoint.MaxPort Then
            RaiseEvent Diagnostic("HTTP: port " & port.ToString() & " is out of range, not listening.") : Return
        End If
        Try
            _listener = New TcpListener(IPAddress.Loopback, port)
            _listener.Start()
            ' Set before the thread starts; otherwise AcceptLoop could see False and exit at once.
            _running = True
            ' A background thread does not keep the process alive when the application exits.
            _thread = New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "PridaTorHttp"}
            _thread.Start()
            RaiseEvent Diagnostic("HTTP: listening on TCP " & port.ToString() & ".")
        Catch ex As Exception
            ' If binding fails, for example because the port is taken, the object is left in the
            ' same state as after Stop.
            _running = False
            _listener = Nothing
            RaiseEvent Diagnostic("HTTP: cannot listen on TCP " & port.ToString() & " - " & ex.Message)
        End Try
    End Sub

    Public Sub [Stop]()
        ' Cleared before the listener stops, so the exception that unblocks AcceptTcpClient is
        ' treated as a normal shutdown and not reported.
        _running = False
        Try
            If _listener IsNot Nothing Then _listener.Stop()
        Catch
        End Try
        _listener = Nothing
        ' The thread is not joined; it ends by itself once its blocked accept throws.
        _thread = Nothing
    End Sub

    Private Sub AcceptLoop()
        While _running
            Dim client As TcpClient = Nothing
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As SocketException
                If _running Then RaiseEvent Diagnostic("HTTP: accept failed - " & ex.Message)
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As Exception
                If _running Then RaiseEvent Diagnostic("HTTP: accept failed - " & ex.Message)
                Exit While
            End Try
            Dim captured As TcpClient = client
            ' Each connection is served on the thread pool, so Request handlers can run on several
            ' threads at once.
            ThreadPool.QueueUserWorkItem(Sub() Serve(captured))
        End While
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                ' Timeouts are in milliseconds; a client that stalls causes an IOException, which
                ' the outer Catch reports.
                client.ReceiveTimeout = 2000
                client.SendTimeout = 2000
                Using stream = client.GetStream()
                    Dim requestLine = ReadLine(stream)
                    ' A connection that closes or sends a blank first line is dropped without any
                    ' response.
                    If String.IsNullOrEmpty(requestLine) Then Return
                    ' Drain the remaining headers.
                    For i = 0 To 99
                        Dim header = ReadLine(stream)
                        If header Is Nothing OrElse header.Length = 0 Then Exit For
                    Next
                    ' For "GET /next?x=1 HTTP/1.1", parts(0) is "GET" and parts(1) is "/next?x=1".
                    Dim parts = requestLine.Split(" "c)
                    If parts.Length < 2 Then Respond(stream, 400, "Bad Request") : Return
                    Dim method = parts(0).ToUpperInvariant()
                    Dim target = parts(1)
                    If method <> "GET" AndAlso method <> "HEAD" Then
                        Respond(stream, 405, "Method Not Allowed") : Return
                    End If

                    Dim path = target
                    ' Keys match case-insensitively, and a repeated key keeps its last value.
                    Dim query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Dim qm = target.IndexOf("?"c)
                    If qm >= 0 Then
                        path = target.Substring(0, qm)
                        ' For "/next?x=1&Y=a+b", path becomes "/next" and query holds x="1" and
                        ' Y="a b".
                        ParseQuery(target.Substring(qm + 1), query)
                    End If

                    Dim from As String = "?"
                    Try
                        Dim ep = TryCast(client.Client.RemoteEndPoint, IPEndPoint)
                        If ep IsNot Nothing Then from = ep.Address.ToString()
                    Catch
                    End Try

                    ' HEAD is answered before Request is raised, so it never runs a command.
                    If method = "HEAD" Then Respond(stream, 200, "OK", False) : Return

                    Dim req As New HttpTriggerRequest(Unescape(path), query, from)
                    ' Handlers run synchronously on this thread, and the response waits until they
                    ' return.
                    RaiseEvent Request(req)
                    If req.Handled Then
                        Respond(stream, 200, "OK")
                    Else
                        Respond(stream, 404, "Unknown command")
                    End If
                End Using
            End Using
        Catch ex As Exception
            RaiseEvent Diagnostic("HTTP: request failed - " & ex.Message)
        End Try
    End Sub

    Private Shared Function ReadLine(stream As NetworkStream) As String
        Dim sb As New StringBuilder()
        ' A line is capped at 4096 characters; anything beyond the cap is read as the next line.
        While sb.Length < 4096
            Dim v = stream.ReadByte()
            ' Nothing means end of stream with no data, which differs from an empty line, the
            ' header terminator.
            If v < 0 Then Return If(sb.Length = 0, Nothing, sb.ToString())
            If v = 10 Then Return sb.ToString()
            ' Dropping CR lets both CRLF and bare LF end a line; each byte becomes one character.
            If v <> 13 Then sb.Append(ChrW(v))
        End While
        Return sb.ToString()
    End Function

    Private Shared Sub ParseQuery(text As String, into As Dictionary(Of String, String))
        For Each pair As String In text.Split("&"c)
            If pair.Length = 0 Then Continue For
            Dim eq = pair.IndexOf("="c)
            If eq < 0 Then
                ' A bare key such as "mute" is stored with an empty value.
                into(Unescape(pair)) = String.Empty
            Else
                into(Unescape(pair.Substring(0, eq))) = Unescape(pair.Substring(eq + 1))
            End If
        Next
    End Sub

    Private Shared Function Unescape(value As String) As String
        Try
            ' "+" becomes a space before percent-decoding, so only an encoded "%2B" yields a
            ' literal plus.
            Return Uri.UnescapeDataString(value.Replace("+", " "))
        Catch
            Return value
        End Try
    End Function

    Private Shared Sub Respond(stream As NetworkStream, code As Integer, text As String, Optional withBody As Boolean = True)
        ' The body is the status text plus LF, and Content-Length always reflects it, even for
        ' HEAD, where the body is not written.
        Dim body = Encoding.UTF8.GetBytes(text & vbLf)
        Dim sb As New StringBuilder()
        sb.Append("HTTP/1.1 ").Append(code.ToString(CultureInfo.InvariantCulture)).Append(" ").Append(text).Append(vbCrLf)
        sb.Append("Content-Type: text/plain; charset=utf-8").Append(vbCrLf)
        sb.Append("Content-Length: ").Append(body.Length.ToString(CultureInfo.InvariantCulture)).Append(vbCrLf)
        ' Each connection carries exactly one request, and Serve closes it after responding.
        sb.Append("Connection: close").Append(vbCrLf).Append(vbCrLf)
        Dim heading = Encoding.ASCII.GetBytes(sb.ToString())
        stream.Write(heading, 0, heading.Length)
        If withBody Then stream.Write(body, 0, body.Length)
        stream.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class
