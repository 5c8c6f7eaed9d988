Imports System.IO.Pipes
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>Helpers shared by the tests: message pumping, the simulated presenter and free ports.</summary>
Friend Module TestSupport

    ''' <summary>Pumps the test thread's messages until the condition holds or the time is up.</summary>
    Public Function Pump(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(5)
        Loop While clock.ElapsedMilliseconds < timeoutMs
        Return condition()
    End Function

    ''' <summary>Sends a command to the simulated presenter of stubs/win32 (see stubs/spotlight).</summary>
    Public Sub Spotlight(command As String)
        Dim fifo = Environment.GetEnvironmentVariable("POINTERLIMITER_SPOTLIGHT")
        Assert.True(Pump(Function() File.Exists(fifo)), "no simulated presenter at " & fifo)
        Using stream As New FileStream(fifo, FileMode.Open, FileAccess.Write)
            Dim line = Text.Encoding.ASCII.GetBytes(command & vbLf)
            stream.Write(line, 0, line.Length)
        End Using
    End Sub

    ''' <summary>The stand-in's log from the given length on.</summary>
    Public Function StubLog(Optional from As Long = 0) As String
        Dim path = Environment.GetEnvironmentVariable("POINTERLIMITER_STUB_LOG")
        If Not File.Exists(path) Then Return String.Empty
        Dim text = File.ReadAllText(path)
        Return text.Substring(CInt(Math.Min(from, text.Length)))
    End Function

    Public Function StubLogLength() As Long
        Return StubLog().Length
    End Function

    ''' <summary>Pumps until the stand-in has logged the text after the mark.</summary>
    Public Sub WaitForStub(mark As Long, text As String)
        Assert.True(Pump(Function() StubLog(mark).Contains(text)), "the stand-in did not log """ & text & """: " & StubLog(mark))
    End Sub

    Public Function FreeTcpPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Under Mono a disposed PipeServer's pending accept stays open and would take the
    ''' next server's first client; one connection ends it.</summary>
    Public Sub EndStaleAccept()
        Using client As New NamedPipeClientStream(".", PipeProtocol.PipeName, PipeDirection.InOut)
            client.Connect(5000)
        End Using
    End Sub

    ''' <summary>A private field of the object: the parts that the program keeps to itself.</summary>
    Public Function PrivateField(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner), T)
    End Function

    ''' <summary>The button with this text anywhere on the control.</summary>
    Public Function FindButton(parent As Control, text As String) As Button
        For Each child As Control In parent.Controls
            Dim found = If(TypeOf child Is Button AndAlso child.Text = text, DirectCast(child, Button), FindButton(child, text))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>The folder that holds both parts, found upwards from the test assembly.</summary>
    Public Function RepositoryRoot() As String
        Dim dir = New DirectoryInfo(Path.GetDirectoryName(GetType(TestSupport).Assembly.Location))
        While Not Directory.Exists(Path.Combine(dir.FullName, "src"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function
End Module
