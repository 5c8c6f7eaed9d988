Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading

''' <summary>The supervisor end of the named pipe <see cref="PipeProtocol.PipeName"/>. Any number of
''' client apps connect, one connection each; HELLO registers a client, DISPLAY updates its display,
''' BYE or a closed connection removes it. Every other verb is raised as <see cref="MessageReceived"/>
''' on the connection's reader thread.</summary>
Public NotInheritable Class PipeServer
    Implements IDisposable

    ''' <summary>Open connections; the value stays Nothing until the app says HELLO.</summary>
    Private ReadOnly _connections As New Dictionary(Of NamedPipeServerStream, PipeClientInfo)()
    ''' <summary>
    ''' Created anew on each Start; cancelling it in Dispose makes the pending connection wait in
    ''' ListenLoop throw, which ends that loop.
    ''' </summary>
    Private _cancel As CancellationTokenSource
    ''' <summary>
    ''' Runs DropSilentClients on a thread-pool thread, first one ping interval after Start and then
    ''' once every interval.
    ''' </summary>
    Private _sweep As Timer
    ''' <summary>
    ''' Keeps ListenLoop and every ReadLoop going, makes a second Start do nothing, and makes
    ''' Dispose do nothing once the server has stopped.
    ''' </summary>
    Private _running As Boolean

    ''' <summary>
    ''' Raised on the connection's reader thread, or on the caller's thread for Inject, and always
    ''' after the lock on the client table is released.
    ''' </summary>
    Public Event MessageReceived(msg As PipeMessage)
    ''' <summary>
    ''' Raised after HELLO or DISPLAY changes a client record, and when Drop removes a connection
    ''' that had said HELLO; connections that never said HELLO come and go without it.
    ''' </summary>
    Public Event ClientsChanged()
    Public Event Diagnostic(text As String)

    ''' <summary>
    ''' Starts one listener thread and the sweep timer.
    ''' </summary>
    Public Sub Start()
        If _running Then Return
        _running = True
        _cancel = New CancellationTokenSource()
        Dim listener As New Thread(AddressOf ListenLoop) With {.IsBackground = True, .Name = "PridaTorPipe"}
        listener.Start()
        _sweep = New Timer(AddressOf DropSilentClients, Nothing, PipeProtocol.PingIntervalMs, PipeProtocol.PingIntervalMs)
    End Sub

    ''' <summary>Raises <see cref="MessageReceived"/> as if a client had sent the message.</summary>
    Public Sub Inject(msg As PipeMessage)
        ' Skips parsing, the client table and the HELLO, DISPLAY, PING and BYE handling, so every
        ' verb, HELLO included, reaches subscribers.
        RaiseEvent MessageReceived(msg)
    End Sub

    ''' <summary>A snapshot of the registered clients.</summary>
    Public Function GetClients() As List(Of PipeClientInfo)
        ' The copy is taken under the lock so callers can enumerate it while reader threads add or
        ' remove entries; connections whose value is still Nothing are left out.
        SyncLock _connections
            Return _connections.Values.Where(Function(c) c IsNot Nothing).ToList()
        End SyncLock
    End Function

    Public Function FindClient(processId As Integer) As PipeClientInfo
        Return GetClients().FirstOrDefault(Function(c) c.ProcessId = processId)
    End Function

    Private Sub ListenLoop()
        While _running
            ' A new instance is offered as soon as the previous one has a client.
            Dim server As NamedPipeServerStream = Nothing
            Try
                ' MaxAllowedServerInstances lets one instance per connected client exist beside
                ' the one still waiting; Asynchronous is needed for the cancellable wait.
                server = New NamedPipeServerStream(PipeProtocol.PipeName, PipeDirection.InOut,
                                                   NamedPipeServerStream.MaxAllowedServerInstances,
                                                   PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                server.WaitForConnectionAsync(_cancel.Token).Wait()
            Catch ex As Exception
                ' Any failure ends listening for good, cancellation included; the diagnostic is
                ' skipped when Dispose has already cleared _running.
                If server IsNot Nothing Then server.Dispose()
                If _running Then RaiseEvent Diagnostic("Pipe: cannot listen - " & ex.GetBaseException().Message)
                Exit While
            End Try
            SyncLock _connections
                ' A Nothing value marks a connection that is open but anonymous; HandleFrame
                ' ignores frames from any connection missing from the table.
                _connections(server) = Nothing
            End SyncLock
            ' The server variable is declared inside the loop, so each reader thread captures its
            ' own connection.
            Dim reader As New Thread(Sub() ReadLoop(server)) With {.IsBackground = True, .Name = "PridaTorPipeClient"}
            reader.Start()
        End While
    End Sub

    Private Sub ReadLoop(server As NamedPipeServerStream)
        Try
            Dim reader As New StreamReader(server, Encoding.ASCII)
            While _running
                Dim line = reader.ReadLine()
                ' ReadLine returns Nothing once the client closes its end, which ends the
                ' connection just as BYE does.
                If line Is Nothing Then Exit While
                HandleFrame(server, line)
            End While
        Catch
            ' A broken connection ends like a closed one.
        End Try
        ' Reached on close, on a broken pipe, or once _running is false; if BYE, the sweep or
        ' Dispose already removed this connection, Drop returns at once.
        Drop(server)
    End Sub

    Private Sub HandleFrame(server As NamedPipeServerStream, line As String)
        Dim msg = PipeMessage.Parse(line)
        ' The line is reported and skipped; the connection stays open and LastSeen is not
        ' refreshed.
        If msg Is Nothing Then
            RaiseEvent Diagnostic("Pipe: unreadable frame """ & line & """")
            Return
        End If
        Dim changed As Boolean = False
        SyncLock _connections
            Dim client As PipeClientInfo = Nothing
            ' A connection already dropped by the sweep or Dispose is gone from the table, so a
            ' late frame from it raises nothing.
            If Not _connections.TryGetValue(server, client) Then Return
            Select Case msg.Verb
                Case PipeProtocol.Hello
                    ' A repeated HELLO replaces the earlier record with one built from this frame
                    ' alone.
                    client = New PipeClientInfo With {
                        .ProcessId = msg.GetInt(PipeProtocol.KeyProcessId),
                        .AppName = msg(PipeProtocol.KeyApp),
                        .DisplayDeviceName = msg(PipeProtocol.KeyDevice),
                        .WindowHandle = New IntPtr(msg.GetLong(PipeProtocol.KeyWindow))}
                    _connections(server) = client
                    changed = True
                ' DISPLAY before HELLO is ignored, as there is no record to update.
                Case PipeProtocol.Display
                    If client IsNot Nothing Then
                        client.DisplayDeviceName = msg(PipeProtocol.KeyDevice)
                        changed = True
                    End If
            End Select
            ' Every frame, PING included, is a sign of life.
            If client IsNot Nothing Then client.LastSeen = Date.UtcNow
        End SyncLock

        Select Case msg.Verb
            Case PipeProtocol.Hello, PipeProtocol.Display, PipeProtocol.Ping
            Case PipeProtocol.Bye
                ' Drop disposes the pipe, so ReadLine in this connection's ReadLoop ends and its
                ' own Drop call finds nothing left to remove.
                Drop(server)
            Case Else
                RaiseEvent MessageReceived(msg)
        End Select
        If changed Then RaiseEvent ClientsChanged()
    End Sub

    ''' <summary>
    ''' Anonymous connections never time out here. Because the check runs once per ping interval, a
    ''' silent client can last up to ClientTimeoutMs plus one PingIntervalMs.
    ''' </summary>
    Private Sub DropSilentClients(state As Object)
        Dim silent As List(Of KeyValuePair(Of NamedPipeServerStream, PipeClientInfo))
        SyncLock _connections
            silent = _connections.Where(Function(pair) pair.Value IsNot Nothing AndAlso
                (Date.UtcNow - pair.Value.LastSeen).TotalMilliseconds > PipeProtocol.ClientTimeoutMs).ToList()
        End SyncLock
        For Each pair In silent
            RaiseEvent Diagnostic("Pipe: " & pair.Value.AppName & " (pid " & pair.Value.ProcessId & ") was silent too long - dropped.")
            ' Drop is called outside the lock, so ClientsChanged handlers run without holding it.
            Drop(pair.Key)
        Next
    End Sub

    ''' <summary>Closes the connection and forgets its client; a second call does nothing.</summary>
    Private Sub Drop(server As NamedPipeServerStream)
        Dim client As PipeClientInfo = Nothing
        SyncLock _connections
            ' Removal happens under the lock, so when the reader, BYE, the sweep and Dispose race,
            ' only one of them disposes the pipe and raises the event.
            If Not _connections.TryGetValue(server, client) Then Return
            _connections.Remove(server)
        End SyncLock
        Try
            server.Dispose()
        Catch
        End Try
        If client IsNot Nothing Then RaiseEvent ClientsChanged()
    End Sub

    ''' <summary>
    ''' Only the first call after Start does anything: it stops the sweep, cancels the pending
    ''' accept, then closes every open connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _running Then Return
        _running = False
        _sweep.Dispose()
        _cancel.Cancel()
        Dim open As List(Of NamedPipeServerStream)
        SyncLock _connections
            ' Clearing the table under the lock makes the Drop calls that reader threads then make
            ' return early, with no ClientsChanged.
            open = _connections.Keys.ToList()
            _connections.Clear()
        End SyncLock
        For Each server In open
            Try
                server.Dispose()
            Catch
            End Try
        Next
    End Sub

End Class
