Imports System.Collections.Concurrent
Imports System.IO.Pipes
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

Public Class SettingsTests

    <Fact>
    Public Sub SaveThenLoad_KeepsEveryValue()
        ' The values include negatives, fractions and a semi-transparent colour, so a lossy save
        ' or load shows up.
        Dim saved As New AppSettings With {
            .DisplayDeviceName = "Display 1", .Language = "cs", .IgnoreSpotlightClick = False,
            .OscEnabled = False, .OscPort = 9100, .OscVibrateAddress = "/buzz",
            .HttpEnabled = True, .HttpPort = 9111, .HttpVibratePath = "/b",
            .Sensitivity = 1.75, .DriftX = -2.5, .DriftY = 3.25, .Style = PointerStyle.Magnify,
            .CircleDiameter = 40, .CircleFill = Color.FromArgb(128, 10, 20, 30), .CircleFillOpacity = 70,
            .CircleOutline = Color.Red, .CircleOutlineWidth = 1.5F,
            .HighlightDiameter = 300, .HighlightDimOpacity = 80, .HighlightDim = Color.Navy, .HighlightEdgeSoftness = 4,
            .MagnifyDiameter = 200, .MagnifyZoom = 3.5, .MagnifyOutline = Color.White, .MagnifyOutlineWidth = 2.0F}
        saved.Save()

        Dim loaded = AppSettings.Load()
        ' Every public instance property is compared by reflection, with its name as the failure
        ' message, so a property added later is covered too.
        For Each p In GetType(AppSettings).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            Assert.True(Equals(p.GetValue(saved), p.GetValue(loaded)), p.Name)
        Next
        ' The alpha of 128 must survive along with the colour channels.
        Assert.Equal(Color.FromArgb(128, 10, 20, 30).ToArgb(), loaded.CircleFill.ToArgb())
    End Sub

    <Fact>
    Public Sub Load_CorruptFile_GivesDefaults()
        Directory.CreateDirectory(AppSettings.FolderPath)
        ' Truncated XML with a non-numeric port: Load must not throw but give the defaults, port
        ' 9000 and the Circle style.
        File.WriteAllText(AppSettings.FilePath, "<EAPointerLimiter><OscPort>nine")
        Dim loaded = AppSettings.Load()
        Assert.Equal(9000, loaded.OscPort)
        Assert.Equal(PointerStyle.Circle, loaded.Style)
    End Sub
End Class

Public Class ProtocolTests

    <Fact>
    Public Sub PipeMessage_FormatThenParse_KeepsValuesAndIgnoresKeyCase()
        Dim msg As New PipeMessage(PipeProtocol.Hello)
        msg(PipeProtocol.KeyApp) = "Slide Show 100% a=b %20"
        msg(PipeProtocol.KeyDevice) = "\\.\DISPLAY2"
        ' Format escapes the spaces, "%" and "=" inside values, so the line splits into exactly
        ' three parts: the verb and two key=value pairs.
        Dim line = msg.Format()
        Assert.Equal(3, line.Split(" "c).Length)

        Dim parsed = PipeMessage.Parse(line)
        Assert.Equal(PipeProtocol.Hello, parsed.Verb)
        ' The keys are read back in other letter cases, which shows lookups ignore case.
        Assert.Equal("Slide Show 100% a=b %20", parsed("APP"))
        Assert.Equal("\\.\DISPLAY2", parsed("Device"))
    End Sub

    <Fact>
    Public Sub BytePattern_WildcardsMatch_ShortDataAndBlankPatternDoNot()
        ' The pattern text mixes space, hyphen and comma separators with two wildcard forms; data
        ' longer than the pattern matches on its prefix, one differing fixed byte fails, and data
        ' shorter than the pattern fails.
        Dim pattern = BytePattern.Parse("11 ?? 0A-*,3D")
        Assert.True(pattern.Matches(New Byte() {&H11, &HFF, &HA, 0, &H3D, 9}))
        Assert.False(pattern.Matches(New Byte() {&H11, &HFF, &HB, 0, &H3D}))
        Assert.False(pattern.Matches(New Byte() {&H11, &HFF, &HA, 0}))
        ' Blank text gives Nothing rather than an empty pattern.
        Assert.Null(BytePattern.Parse("  "))
    End Sub
End Class

Public Class HttpTriggerTests

    <Fact>
    Public Sub AnswersByMethodAndHandling()
        Using trigger As New HttpTrigger()
            ' Only /vibrate with length=3 counts as handled; IntOf returns its default of 0 when
            ' the value is missing.
            AddHandler trigger.Request, Sub(r) r.Handled = r.Path = "/vibrate" AndAlso r.IntOf("length", 0) = 3
            Dim port = FreeTcpPort()
            trigger.Start(port)
            ' Handled GET gives 200, unhandled GET 404, HEAD 200 whether handled or not, and POST
            ' 405.
            Assert.Equal(200, Status(port, "GET", "/vibrate?length=3"))
            Assert.Equal(404, Status(port, "GET", "/other"))
            Assert.Equal(200, Status(port, "HEAD", "/other"))
            Assert.Equal(405, Status(port, "POST", "/vibrate"))
            ' Only this machine is answered, and no page of another origin may read the answer.
            Assert.DoesNotContain("Access-Control-Allow-Origin", Answer("127.0.0.1", port, "GET", "/vibrate?length=3"))
            ' Picks the first non-loopback IPv4 address; connecting there must be refused, since
            ' the listener answers only this machine.
            Dim lan = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
                SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).Select(Function(a) a.Address).
                First(Function(a) a.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a))
            Assert.Throws(Of SocketException)(Function() Answer(lan.ToString(), port, "GET", "/vibrate?length=3"))
        End Using
    End Sub

    <Fact>
    Public Sub PortOutOfRange_OnlyReports()
        Using trigger As New HttpTrigger()
            Dim said As New List(Of String)()
            AddHandler trigger.Diagnostic, Sub(t) said.Add(t)
            ' 70000 is beyond the highest TCP port, 65535, so Start reports the problem instead of
            ' throwing.
            trigger.Start(70000)
            Assert.False(trigger.IsListening)
            Assert.Contains("out of range", said.Single())
        End Using
    End Sub

    Private Shared Function Status(port As Integer, method As String, target As String) As Integer
        ' The status code is the second token of the status line, e.g. "HTTP/1.1 404 Not Found".
        Return Integer.Parse(Answer("127.0.0.1", port, method, target).Split(" "c)(1))
    End Function

    Private Shared Function Answer(host As String, port As Integer, method As String, target As String) As String
        Using client As New TcpClient(host, port)
            Dim stream = client.GetStream()
            Dim request = Text.Encoding.ASCII.GetBytes(method & " " & target & " HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf)
            stream.Write(request, 0, request.Length)
            ' ReadToEnd returns only once the server closes the connection after its answer.
            Return New StreamReader(stream).ReadToEnd()
        End Using
    End Function
End Class

Public Class OscTests

    <Fact>
    Public Sub Message_GivesAddressArgumentsAndSender()
        Dim messages = Receive(OscPacket("/pointer/vibrate", ",ii", 3, 200), Nothing)
        Dim msg = messages.Single()
        Assert.Equal("/pointer/vibrate", msg.Address)
        Assert.Equal(3, msg.IntAt(0, 5))
        Assert.Equal(200, msg.IntAt(1, 255))
        ' IntAt falls back to its default only when the index has no argument; index 2 does not
        ' exist here.
        Assert.Equal(255, msg.IntAt(2, 255))
        Assert.Equal("127.0.0.1", msg.From)
        Assert.Equal("/pointer/vibrate 3 200", msg.ToString())
    End Sub

    <Fact>
    Public Sub Bundle_GivesEveryMessage_FloatsRoundedAndStringsFallBack()
        Dim inner = Bundle(OscPacket("/b", ",s", "x"))
        ' A message and a nested bundle come out as one flat list, in order.
        Dim messages = Receive(Bundle(OscPacket("/a", ",f", 2.6F), inner), Nothing)
        Assert.Equal({"/a", "/b"}, messages.Select(Function(m) m.Address).ToArray())
        ' The float 2.6 is rounded to 3.
        Assert.Equal(3, messages(0).IntAt(0, 0))
        ' A string argument gives the default, 7.
        Assert.Equal(7, messages(1).IntAt(0, 7))
    End Sub

    <Fact>
    Public Sub TruncatedPacket_OnlyReports()
        Dim packet = OscPacket("/pointer/vibrate", ",ii", 3, 200)
        Dim said As New ConcurrentQueue(Of String)()
        ' Cutting the last 4 bytes removes the second integer; the whole packet is rejected, with
        ' nothing raised and one malformed report.
        Dim messages = Receive(packet.Take(packet.Length - 4).ToArray(), said)
        Assert.Empty(messages)
        Assert.Contains("malformed", said.Single())
    End Sub

    ''' <summary>Sends the packet to a fresh server and collects what it raises.</summary>
    Private Shared Function Receive(packet As Byte(), said As ConcurrentQueue(Of String)) As List(Of OscMessage)
        Dim messages As New ConcurrentQueue(Of OscMessage)()
        If said Is Nothing Then said = New ConcurrentQueue(Of String)()
        Using server As New OscServer(), sender As New UdpClient()
            AddHandler server.Message, Sub(m) messages.Enqueue(m)
            ' Only malformed reports are kept, so the caller's Single ignores any other
            ' diagnostics.
            AddHandler server.Diagnostic, Sub(t) If t.StartsWith("OSC: malformed") Then said.Enqueue(t)
            Dim port = FreeTcpPort()
            server.Start(port)
            sender.Send(packet, packet.Length, "127.0.0.1", port)
            ' The test waits up to 3 s for the first event, then 100 ms more so the rest of a
            ' bundle arrives before the server is disposed.
            Pump(Function() messages.Count > 0 OrElse said.Count > 0, 3000)
            Thread.Sleep(100)
        End Using
        Return messages.ToList()
    End Function

    Private Shared Function OscPacket(address As String, tags As String, ParamArray args As Object()) As Byte()
        Dim bytes As New List(Of Byte)(OscString(address).Concat(OscString(tags)))
        For Each arg In args
            If TypeOf arg Is String Then
                bytes.AddRange(OscString(CStr(arg)))
            Else
                Dim raw = If(TypeOf arg Is Single, BitConverter.GetBytes(CSng(arg)), BitConverter.GetBytes(CInt(arg)))
                ' BitConverter uses the machine's byte order; reversing gives OSC's big-endian
                ' order on little-endian machines.
                bytes.AddRange(raw.Reverse())
            End If
        Next
        Return bytes.ToArray()
    End Function

    Private Shared Function Bundle(ParamArray elements As Byte()()) As Byte()
        Dim bytes As New List(Of Byte)(OscString("#bundle"))
        ' The 8-byte time tag holds 1, which OSC defines as "immediately".
        bytes.AddRange({0, 0, 0, 0, 0, 0, 0, 1})
        For Each element In elements
            ' Each element is preceded by its length as a big-endian 32-bit integer.
            bytes.AddRange(BitConverter.GetBytes(element.Length).Reverse())
            bytes.AddRange(element)
        Next
        Return bytes.ToArray()
    End Function

    Private Shared Function OscString(value As String) As Byte()
        Dim bytes = Text.Encoding.ASCII.GetBytes(value)
        ' Pads with zeros up to the next multiple of 4, always adding at least one zero as
        ' terminator: "/a" (2 bytes) becomes 4 bytes, "#bundle" (7) becomes 8, and a 4-byte string
        ' becomes 8.
        ReDim Preserve bytes((bytes.Length \ 4 + 1) * 4 - 1)
        Return bytes
    End Function
End Class

Public Class PipeServerTests

    <Fact>
    Public Sub RegistersClients_PassesRequests_DropsOnBye()
        Dim received As New ConcurrentQueue(Of PipeMessage)()
        Dim changes As Integer = 0
        Using server As New PipeServer()
            AddHandler server.MessageReceived, Sub(m) received.Enqueue(m)
            AddHandler server.ClientsChanged, Sub() Interlocked.Increment(changes)
            server.Start()
            Using client As New NamedPipeClientStream(".", PipeProtocol.PipeName, PipeDirection.InOut)
                client.Connect(5000)
                Dim writer As New StreamWriter(client) With {.AutoFlush = True}
                ' "%20" in the device value comes back as a space.
                writer.WriteLine("HELLO pid=4242 app=Slides device=Display%201")
                Assert.True(Pump(Function() server.GetClients().Count = 1))
                Assert.Equal("Slides", server.FindClient(4242).AppName)
                Assert.Equal("Display 1", server.FindClient(4242).DisplayDeviceName)

                writer.WriteLine("VIBRATE length=3")
                Assert.True(Pump(Function() received.Any(Function(m) m.Verb = "VIBRATE" AndAlso m.GetInt("length") = 3)))

                writer.WriteLine("BYE")
                ' Two changes: one from HELLO, one from the Drop after BYE.
                Assert.True(Pump(Function() server.GetClients().Count = 0 AndAlso changes = 2))
            End Using

            Dim injected As New PipeMessage("VIBRATE")
            injected("source") = "OSC"
            ' Inject raises the event synchronously, so the check needs no waiting even though the
            ' client has gone.
            server.Inject(injected)
            Assert.Contains(received, Function(m) m("source") = "OSC")
        End Using
        EndStaleAccept()
    End Sub

    <Fact>
    Public Sub SilentClient_IsDroppedAfterTheTimeout()
        Dim changes As Integer = 0
        Using server As New PipeServer()
            AddHandler server.ClientsChanged, Sub() Interlocked.Increment(changes)
            server.Start()
            Using client As New NamedPipeClientStream(".", PipeProtocol.PipeName, PipeDirection.InOut)
                client.Connect(5000)
                Call New StreamWriter(client) With {.AutoFlush = True}.WriteLine("HELLO pid=4243 app=Quiet")
                Assert.True(Pump(Function() server.GetClients().Count = 1))
                Dim clock = Stopwatch.StartNew()
                ' The sweep runs only once per ping interval, so the drop can come as late as the
                ' timeout plus one interval; 2000 ms more is slack.
                Assert.True(Pump(Function() changes = 2, PipeProtocol.ClientTimeoutMs + PipeProtocol.PingIntervalMs + 2000))
                ' The lower bound shows the client was not dropped early; 500 ms is allowed
                ' because the clock starts only after HELLO was seen.
                Assert.InRange(clock.ElapsedMilliseconds, PipeProtocol.ClientTimeoutMs - 500, Long.MaxValue)
                Assert.Empty(server.GetClients())
            End Using
        End Using
        EndStaleAccept()
    End Sub
End Class
