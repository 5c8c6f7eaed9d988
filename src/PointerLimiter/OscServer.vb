Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>OSC 1.0 over UDP on all interfaces, e.g. for a show controller. Raises <see cref="Message"/>
''' for every message of a packet, those inside (nested) bundles included. Arguments of type
''' i (int32), f (float32) and s (string) are read; a malformed packet only raises a Diagnostic.</summary>
Public NotInheritable Class OscServer
    Implements IDisposable

    ''' <summary>
    ''' Replaced on each Start. The receive loop compares its own socket with this field to learn
    ''' that it has been superseded.
    ''' </summary>
    Private _udp As UdpClient
    Private _thread As Thread
    ''' <summary>
    ''' Stop clears this before closing the socket, so the loop treats the resulting receive error
    ''' as a shutdown and does not report it.
    ''' </summary>
    Private _running As Boolean

    ''' <summary>
    ''' Raised on the background receive thread, not on the thread that called Start.
    ''' </summary>
    Public Event Message(msg As OscMessage)
    Public Event Diagnostic(text As String)

    Public ReadOnly Property IsListening As Boolean
        Get
            Return _running
        End Get
    End Property

    Public Sub Start(port As Integer)
        ' Closes any previous socket first, so Start also works as a restart on a new port.
        [Stop]()
        ' Valid UDP ports are 1 through IPEndPoint.MaxPort (65535).
        If port <= 0 OrElse port > IPEndPoint.MaxPort Then
            RaiseEvent Diagnostic("OSC: port " & port.ToString() & " is out of range, not listening.") : Return
        End If
        Try
            _udp = New UdpClient(New IPEndPoint(IPAddress.Any, port))
            _running = True
            ' The thread keeps its own socket reference. After a restart, the old loop sees that
            ' udp no longer equals _udp and ends.
            Dim udp = _udp
            ' A background thread does not keep the process alive when it exits.
            _thread = New Thread(Sub() ReceiveLoop(udp)) With {.IsBackground = True, .Name = "PridaTorOsc"}
            _thread.Start()
            RaiseEvent Diagnostic("OSC: listening on UDP " & port.ToString() & ".")
        Catch ex As Exception
            _running = False
            _udp = Nothing
            RaiseEvent Diagnostic("OSC: cannot listen on UDP " & port.ToString() & " - " & ex.Message)
        End Try
    End Sub

    Public Sub [Stop]()
        _running = False
        Try
            ' Closing the socket makes the blocking Receive in the loop throw, which ends the
            ' loop.
            If _udp IsNot Nothing Then _udp.Close()
        Catch
        End Try
        _udp = Nothing
        _thread = Nothing
    End Sub

    Private Sub ReceiveLoop(udp As UdpClient)
        While _running AndAlso udp Is _udp
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim data As Byte()
            Try
                data = udp.Receive(sender)
            Catch ex As Exception
                ' After Stop or a restart, this error is expected and is not reported.
                If _running AndAlso udp Is _udp Then RaiseEvent Diagnostic("OSC: receive failed - " & ex.Message)
                Exit While
            End Try
            ' The whole packet is read before anything is raised, so a broken one raises nothing.
            Dim messages As New List(Of OscMessage)()
            Try
                ReadPacket(data, 0, data.Length, sender.Address.ToString(), messages)
            Catch ex As Exception
                RaiseEvent Diagnostic("OSC: malformed packet from " & sender.Address.ToString() & " - " & ex.Message)
                ' A bad packet is dropped, and the loop keeps listening.
                Continue While
            End Try
            For Each msg In messages
                RaiseEvent Message(msg)
            Next
        End While
    End Sub

    ''' <summary>Reads a message or a #bundle (time tag, then size-prefixed elements).</summary>
    Private Shared Sub ReadPacket(data As Byte(), start As Integer, length As Integer, from As String, into As List(Of OscMessage))
        Dim pos = start
        Dim [end] = start + length
        Dim head = ReadString(data, pos, [end])
        If head = "#bundle" Then
            ' Skips the 8-byte time tag without reading it. The head "#bundle" plus its NUL has
            ' already used 8 bytes.
            pos += 8 ' time tag
            If pos > [end] Then Throw New FormatException("bundle without a time tag")
            While pos < [end]
                Dim size = ReadInt32(data, pos, [end])
                ' Each element is an int32 size followed by that many bytes, which are read
                ' recursively as a message or a nested bundle.
                If size < 0 OrElse pos + size > [end] Then Throw New FormatException("bundle element beyond the packet")
                ReadPacket(data, pos, size, from, into)
                pos += size
            End While
            Return
        End If

        If Not head.StartsWith("/") Then Throw New FormatException("no OSC address")
        Dim msg As New OscMessage(head, from)
        ' A message that ends right after its address has no type tags and is read as having no
        ' arguments.
        Dim tags = If(pos < [end], ReadString(data, pos, [end]), ",")
        If Not tags.StartsWith(",") Then Throw New FormatException("no type tag string")
        For Each tag In tags.Substring(1)
            Select Case tag
                Case "i"c
                    msg.Arguments.Add(ReadInt32(data, pos, [end]))
                Case "f"c
                    ' The four big-endian bytes are read as an int and then reinterpreted bit for
                    ' bit as a float32.
                    msg.Arguments.Add(BitConverter.ToSingle(BitConverter.GetBytes(ReadInt32(data, pos, [end])), 0))
                Case "s"c
                    msg.Arguments.Add(ReadString(data, pos, [end]))
                Case Else
                    ' One unknown tag rejects the whole packet, because nothing is raised until
                    ' every part of it has been read.
                    Throw New FormatException("argument type '" & tag & "' is not supported")
            End Select
        Next
        into.Add(msg)
    End Sub

    ''' <summary>A NUL-terminated string padded to a multiple of 4 bytes.</summary>
    Private Shared Function ReadString(data As Byte(), ByRef pos As Integer, [end] As Integer) As String
        ' Searches for the NUL only within the current packet or bundle element.
        Dim nul = Array.IndexOf(data, CByte(0), pos, [end] - pos)
        If nul < 0 Then Throw New FormatException("unterminated string")
        Dim text = Encoding.UTF8.GetString(data, pos, nul - pos)
        ' Moves past the text, its NUL and the padding to the next 4-byte boundary. Two characters
        ' take 4 bytes; four characters take 8, because the NUL needs a byte of its own.
        pos += ((nul - pos) \ 4 + 1) * 4
        If pos > [end] Then Throw New FormatException("string padding beyond the packet")
        Return text
    End Function

    ''' <summary>A big-endian 32-bit integer.</summary>
    Private Shared Function ReadInt32(data As Byte(), ByRef pos As Integer, [end] As Integer) As Integer
        If pos + 4 > [end] Then Throw New FormatException("packet cut short")
        ' Most significant byte first, as OSC requires.
        Dim value = (CInt(data(pos)) << 24) Or (CInt(data(pos + 1)) << 16) Or (CInt(data(pos + 2)) << 8) Or data(pos + 3)
        pos += 4
        Return value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class
