Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Web.Script.Serialization

Friend Module UpdateManager

    ''' <summary>
    ''' Manifest address read by FetchAsync, which appends a query string before each request.
    ''' </summary>
    Private Const ManifestUrl As String = "https://updates.example/public/pointerlimiter/update.json"
    ''' <summary>
    ''' Used by OpenDownloadPage and DownloadAndRunInstallerAsync whenever no manifest has supplied
    ''' a download url.
    ''' </summary>
    Private Const InstallerFallbackUrl As String = "https://updates.example/download/PridaTor-Setup.exe"
    Private Const InstallerFileName As String = "PridaTor-Setup.exe"
    ''' <summary>
    ''' Minimum gap between background checks, measured against _checkedUtc.
    ''' </summary>
    Private Const CheckEveryHours As Double = 24

    ''' <summary>
    ''' Date.MinValue lets the first CheckInBackground call pass the interval gate; it is set only
    ''' after a fetch and parse succeed, so failed checks are retried on the next call.
    ''' </summary>
    Private _checkedUtc As Date = Date.MinValue
    ''' <summary>
    ''' Stays Nothing until a manifest version parses; a later manifest without a parsable version
    ''' keeps the previous value.
    ''' </summary>
    Private _latest   As Version = Nothing
    Private _url      As String  = Nothing
    Private _notes    As String  = Nothing

    ''' <summary>
    ''' Raised with a Nothing sender after each successful fetch, on whatever context resumes
    ''' FetchAsync.
    ''' </summary>
    Public Event StateChanged As EventHandler

    Public ReadOnly Property CurrentVersion As Version
        Get
            Try
                Return If(Assembly.GetExecutingAssembly().GetName().Version, New Version(0, 0, 0, 0))
            Catch
                Return New Version(0, 0, 0, 0)
            End Try
        End Get
    End Property

    Public ReadOnly Property LatestVersion As Version
        Get
            Return _latest
        End Get
    End Property

    Public ReadOnly Property Notes As String
        Get
            Return If(_notes, String.Empty)
        End Get
    End Property

    Public ReadOnly Property UpdateAvailable As Boolean
        Get
            Return _latest IsNot Nothing AndAlso Normalize(_latest) > Normalize(CurrentVersion)
        End Get
    End Property

    Private Sub Parse(json As String)
        ' An empty body leaves all earlier state untouched.
        If String.IsNullOrEmpty(json) Then Return
        Try
            Dim ser = New JavaScriptSerializer()
            Dim d = ser.Deserialize(Of Dictionary(Of String, Object))(json)
            If d Is Nothing Then Return

            ' Keys are tried in order and the first non-empty value wins; CleanVersion turns "
            ' v1.4.2+abc " into "1.4.2".
            Dim verStr As String  = CleanVersion(FirstString(d, "version", "Version"))
            Dim urlStr As String  = FirstString(d, "url", "Url", "installerUrl", "download_url")
            Dim noteStr As String = FirstString(d, "notes", "Notes")

            Dim ver As Version = Nothing
            ' An unparsable version is ignored without error, keeping the old _latest.
            If Not String.IsNullOrEmpty(verStr) AndAlso Version.TryParse(verStr, ver) Then _latest = ver
            If Not String.IsNullOrEmpty(urlStr) Then _url = urlStr
            ' Notes are overwritten even when absent, so stale notes clear to Nothing and the
            ' Notes property then returns an empty string.
            _notes = noteStr
        Catch ex As Exception
            ' Malformed or unexpected JSON fails the check, so it is not taken as a success.
            Throw New InvalidDataException("The update manifest could not be read: " & ex.Message, ex)
        End Try
    End Sub

    Public Sub OpenDownloadPage()
        Try
            Dim targetUrl = If(String.IsNullOrEmpty(_url), InstallerFallbackUrl, _url)
            ' Shell execute hands the url to its default handler; any failure is swallowed.
            Process.Start(New ProcessStartInfo(targetUrl) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Private Function FirstString(d As Dictionary(Of String, Object), ParamArray keys As String()) As String
        For Each k In keys
            Dim v As Object = Nothing
            If d.TryGetValue(k, v) AndAlso v IsNot Nothing Then
                ' Non-string values are converted with the invariant culture, so a numeric 2
                ' becomes "2".
                Dim s = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                If Not String.IsNullOrEmpty(s) Then Return s
            End If
        Next
        Return Nothing
    End Function

    Private Function CleanVersion(s As String) As String
        Dim v = If(s, String.Empty).Trim()
        ' Only one leading v is removed.
        If v.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then v = v.Substring(1)
        Dim plus = v.IndexOf("+"c)
        If plus >= 0 Then v = v.Substring(0, plus)
        Return v.Trim()
    End Function

    Private Function Normalize(v As Version) As Version
        Return New Version(
            Math.Max(0, v.Major),
            Math.Max(0, v.Minor),
            Math.Max(0, v.Build),
            Math.Max(0, v.Revision))
    End Function

    Private Function HttpGet(url As String) As String
        ' Called before each request so the protocol setting is in place when the connection
        ' opens.
        Call NetCheck.EnableTls12()

        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "GET"
        req.Accept = "application/json"
        req.UserAgent = "PridaTor"
        ' Ten seconds each for getting the response and for reading its body.
        req.Timeout = 10000
        req.ReadWriteTimeout = 10000

        Try
            Using resp = CType(req.GetResponse(), HttpWebResponse)
                Using sr = New StreamReader(resp.GetResponseStream(), Text.Encoding.UTF8)
                    Return sr.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' An HTTP error status fails the check; the error response is released first.
            ex.Response.Dispose()
            Throw
        End Try
    End Function

    Public Async Sub CheckInBackground()
        ' Exceptions escaping an Async Sub cannot be observed by the caller, so every failure is
        ' swallowed here.
        Try
            Dim sinceLast = DateTime.UtcNow - _checkedUtc
            If sinceLast.TotalHours < CheckEveryHours Then Return
            Dim online = Await NetCheck.IsOnlineAsync(3000)
            If Not online Then Return
            Await FetchAsync()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Skips the interval gate and returns Nothing on success, or a localized message when offline
    ''' or on any failure.
    ''' </summary>
    Public Async Function CheckNowAsync() As Task(Of String)
        Try
            Dim online = Await NetCheck.IsOnlineAsync(3000)
            If Not online Then Return Loc.T("Upd_Offline")
            Await FetchAsync()
            Return Nothing
        Catch
            Return Loc.T("Upd_Error")
        End Try
    End Function

    Private Async Function FetchAsync() As Task
        ' The ticks value makes every request url distinct, so caches cannot serve an older
        ' manifest.
        Dim fetchUrl = ManifestUrl & "?_=" & DateTime.UtcNow.Ticks.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The blocking HttpGet runs on the thread pool.
        Dim json = Await Task.Run(Function() HttpGet(fetchUrl))
        Parse(json)
        ' Reached only after Parse succeeds; a thrown error skips the timestamp and the event.
        _checkedUtc = DateTime.UtcNow
        RaiseEvent StateChanged(Nothing, EventArgs.Empty)
    End Function

    Public Async Function DownloadAndRunInstallerAsync(progress As Action(Of Integer)) As Task(Of String)
        Dim targetUrl As String = If(String.IsNullOrEmpty(_url), InstallerFallbackUrl, _url)
        Try
            ' The installer always goes to the same per-user folder and file name, so each
            ' download overwrites the previous one.
            Dim tmpDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EA Pointer Limiter")
            Directory.CreateDirectory(tmpDir)
            Dim tmpFile = Path.Combine(tmpDir, InstallerFileName)

            Call NetCheck.EnableTls12()
            Using wc = New WebClient()
                If progress IsNot Nothing Then
                    ' The handler forwards percentages as they arrive, and progress(0) reports the
                    ' start before any event fires.
                    AddHandler wc.DownloadProgressChanged, Sub(sender, e) progress(e.ProgressPercentage)
                    progress(0)
                End If
                Await wc.DownloadFileTaskAsync(New Uri(targetUrl), tmpFile)
            End Using

            ' Runs only after the download completes and the client is disposed; the method
            ' returns without waiting for the installer to exit.
            Process.Start(New ProcessStartInfo(tmpFile, "/SILENT") With {.UseShellExecute = True})
            Return Nothing
        Catch ex As Exception
            ' The format receives the url as {0} and the error text as {1}.
            Return String.Format(Loc.T("Upd_DownloadFailedFmt"), targetUrl, ex.Message)
        End Try
    End Function

End Module
