Imports System.Text

''' <summary>
''' Names and message format of the named pipe between the supervisor and its
''' client apps.
''' Message format: one ASCII line per message,
''' "VERB key=value key=value ..." (spaces inside values are %20-encoded).
''' </summary>
Public NotInheritable Class PipeProtocol
    Public Const PipeName As String = "EAPointerLimiter"

    Public Const Hello As String = "HELLO"
    Public Const Bye As String = "BYE"
    Public Const Display As String = "DISPLAY"
    Public Const Ping As String = "PING"

    Public Const Hold As String = "HOLD"
    Public Const Move As String = "MOVE"
    Public Const Vibrate As String = "VIBRATE"

    '' argument keys
    Public Const KeyLength As String = "length"
    Public Const KeyPower As String = "power"
    Public Const KeySource As String = "source"
    Public Const KeyDevice As String = "device"
    Public Const KeyProcessId As String = "pid"
    Public Const KeyApp As String = "app"
    Public Const KeyWindow As String = "hwnd"

    '' No frame from the app for this long means it is gone.
    Public Const ClientTimeoutMs As Integer = 15000

    '' Keepalive period, well inside the client timeout.
    Public Const PingIntervalMs As Integer = 5000

    Private Sub New()
    End Sub
End Class

Public Class PipeMessage
    Public Property Verb As String = String.Empty

    ''' <summary>
    ''' Keys are case-insensitive, and setting a key again keeps only the last value.
    ''' </summary>
    Private _Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Values As Dictionary(Of String, String)
        Get
            Return _Values
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(verb As String)
        Me.Verb = verb
    End Sub

    Default Public Property Item(key As String) As String
        Get
            Dim v As String = Nothing
            ' A missing key reads as an empty string, never Nothing, so GetInt and GetLong return
            ' the fallback.
            Return If(Values.TryGetValue(key, v), v, String.Empty)
        End Get
        Set(value As String)
            Values(key) = If(value, String.Empty)
        End Set
    End Property

    Public Function GetInt(key As String, Optional fallback As Integer = 0) As Integer
        Dim v As Integer
        Return If(Integer.TryParse(Me(key), v), v, fallback)
    End Function

    Public Function GetLong(key As String, Optional fallback As Long = 0) As Long
        Dim v As Long
        Return If(Long.TryParse(Me(key), v), v, fallback)
    End Function

    '' Serialises to one newline-free ASCII line (values %20-encoded).
    Public Function Format() As String
        Dim sb As New StringBuilder(Verb)
        For Each kv In Values
            ' Keys are written unencoded, so they must contain no space or '=' to parse back
            ' unchanged.
            sb.Append(" "c).Append(kv.Key).Append("="c).Append(Encode(kv.Value))
        Next
        Return sb.ToString
    End Function

    Public Shared Function Parse(line As String) As PipeMessage
        If String.IsNullOrWhiteSpace(line) Then Return Nothing
        ' Repeated spaces produce empty parts, which are skipped below.
        Dim parts As String() = line.Trim().Split(" "c)
        ' The verb is upper-cased, so "hello" parses as HELLO.
        Dim msg As PipeMessage = New PipeMessage(parts(0).ToUpperInvariant())
        For i As Integer = 1 To parts.Length - 1
            Dim part As String = parts(i)
            If part.Length = 0 Then Continue For
            Dim eq As Integer = part.IndexOf("="c)
            ' Parts without '=' or starting with '=' are ignored. A value may itself contain '='.
            If eq > 0 Then msg(part.Substring(0, eq)) = Decode(part.Substring(eq + 1))
        Next
        Return msg
    End Function

    Private Shared Function Encode(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        '' CR/LF would break the line framing; the rest keep the parse unambiguous.
        Return value.Replace(vbCr, "").Replace(vbLf, "").Replace("%", "%25").Replace(" ", "%20")
    End Function

    Private Shared Function Decode(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        ' The reverse order keeps a literal "%20": "%2520" decodes to "%20".
        Return value.Replace("%20", " ").Replace("%25", "%")
    End Function
End Class

''' <summary>
''' One connected client app as the supervisor sees it.
''' </summary>
Public Class PipeClientInfo
    Public Property ProcessId As Integer
    Public Property AppName As String
    Public Property DisplayDeviceName As String
    Public Property WindowHandle As IntPtr
    Public Property LastSeen As Date       ' last frame from the app

    '' Live monitor name for the client's window; falls back.
    Public ReadOnly Property EffectiveDisplayName As String
        Get
            ' The live monitor of the window wins. The reported name is used when there is no
            ' handle or the lookup is empty, and the result is never Nothing.
            If WindowHandle <> IntPtr.Zero Then
                Dim dev As String = MonitorHelper.GetDeviceNameForWindow(WindowHandle)
                If Not String.IsNullOrEmpty(dev) Then Return dev
            End If
            Return If(DisplayDeviceName, String.Empty)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"{AppName} (pid {ProcessId}) → {EffectiveDisplayName}"
    End Function
End Class
