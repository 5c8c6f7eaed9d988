Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization

''' <summary>
''' The licence: a trial of 30 days from the first start, or a key that the licence server has
''' accepted. The first start and the key are kept in license.xml beside settings.xml.
''' </summary>
Friend Module LicenseManager

    ''' <summary>
    ''' Length of the trial in whole days, counted from LicenseRecord.FirstStartUtc. It is also the
    ''' upper limit of TrialDaysLeft.
    ''' </summary>
    Private Const TrialDays As Integer = 30
    ''' <summary>
    ''' Built-in base address of the licence server. AskServer removes any trailing slash and
    ''' appends /activate.
    ''' </summary>
    Private Const ServerBaseUrl As String = "https://licensing.example/api/pointerlimiter"
    ''' <summary>Replaces ServerBaseUrl when set.</summary>
    Private Const ServerVariable As String = "POINTERLIMITER_LICENSE_SERVER"

    ''' <summary>
    ''' Log lines wait here until the host collects them through DrainDiagnostics or
    ''' PeekDiagnostics. Every access locks this list because Log is also called from AskServer,
    ''' which runs on a thread-pool task.
    ''' </summary>
    Private ReadOnly _diagnostics As New List(Of String)()
    ''' <summary>
    ''' StartupGateAsync replaces this with the loaded record or a fresh one. ActivateAsync writes
    ''' an accepted key into it before saving.
    ''' </summary>
    Private _record As New LicenseRecord()
    ''' <summary>
    ''' Starts as Locked, so IsAllowed stays False until StartupGateAsync or ActivateAsync has run.
    ''' </summary>
    Private _state As LicenseState = LicenseState.Locked
    ''' <summary>
    ''' Set only by the trial branch of StartupGateAsync. The licensed path returns before touching
    ''' it.
    ''' </summary>
    Private _trialDaysLeft As Integer
    ''' <summary>
    ''' True only when a stored key was kept because AskServer returned Nothing. ActivateAsync
    ''' clears it.
    ''' </summary>
    Private _unverified As Boolean

    Public ReadOnly Property State As LicenseState
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property IsAllowed As Boolean
        Get
            Return _state <> LicenseState.Locked
        End Get
    End Property

    Public ReadOnly Property TrialDaysLeft As Integer
        Get
            Return _trialDaysLeft
        End Get
    End Property

    Public ReadOnly Property CurrentKey As String
        Get
            Return _record.Key
        End Get
    End Property

    ''' <summary>Licensed by a stored key that the server could not confirm at this start.</summary>
    Public ReadOnly Property Unverified As Boolean
        Get
            Return _unverified
        End Get
    End Property

    Private ReadOnly Property FilePath As String
        Get
            ' Sits in the settings folder, which is why SaveRecord creates that folder before
            ' writing.
            Return Path.Combine(AppSettings.FolderPath, "license.xml")
        End Get
    End Property

    ''' <summary>One line for the licence dialog.</summary>
    Public Function StatusText() As String
        Select Case _state
            Case LicenseState.Licensed
                Return Loc.T(If(_unverified, "Lic_StatusUnverified", "Lic_StatusLicensed"))
            Case LicenseState.Trial
                Return Loc.T("Lic_StatusTrialFmt", _trialDaysLeft)
            Case Else
                Return Loc.T("Lic_StatusLocked")
        End Select
    End Function

    ''' <summary>Reads the licence file, has the server confirm a stored key and works out the
    ''' state. True when the program may start.</summary>
    Public Async Function StartupGateAsync() As Task(Of Boolean)
        ' LoadRecord returns Nothing both for a missing file and for any read or XML error, so
        ' both cases lead to a new first start.
        _record = LoadRecord()
        If _record Is Nothing Then
            ' A missing or unreadable licence file counts as the first start.
            _record = New LicenseRecord With {.FirstStartUtc = Date.UtcNow}
            SaveRecord()
        End If
        ' Reset on every call so that an earlier unverified result does not carry over.
        _unverified = False
        If Not String.IsNullOrEmpty(_record.Key) Then
            ' AskServer blocks on the network for up to its timeout, so it runs on the thread pool
            ' while the caller's context waits for the result.
            Dim reply = Await Task.Run(Function() AskServer(_record.Key))
            If reply Is Nothing Then
                _unverified = True
                Log("License: the stored key stays in use unverified.")
            ElseIf Not reply.Valid Then
                Log("License: the server refused the stored key - " & reply.Message)
            End If
            ' An unreachable server keeps a stored key working. Only an explicit refusal falls
            ' through to the trial calculation below, and the refused key stays in the record.
            If reply Is Nothing OrElse reply.Valid Then
                _state = LicenseState.Licensed
                Return True
            End If
        End If
        Dim used As TimeSpan = Date.UtcNow - _record.FirstStartUtc
        ' Whole days used are floored and the result is clamped to 0..TrialDays. For example, 2.7
        ' days used gives 30 - 2 = 28 days left, and 30.1 days gives 0. If the clock is set before
        ' FirstStartUtc, the span is negative: -1.5 days floors to -2, which gives 32, and Min
        ' caps that at 30.
        _trialDaysLeft = Math.Max(0, Math.Min(TrialDays, TrialDays - CInt(Math.Floor(used.TotalDays))))
        ' No days left locks the program, and IsAllowed then returns False.
        _state = If(_trialDaysLeft > 0, LicenseState.Trial, LicenseState.Locked)
        Return IsAllowed
    End Function

    ''' <summary>Has the server check the key. Nothing on success, else the message to show.</summary>
    Public Async Function ActivateAsync(key As String) As Task(Of String)
        ' A Nothing key counts as empty. Surrounding whitespace is removed before both the empty
        ' check and the stored value.
        Dim trimmed As String = If(key, String.Empty).Trim()
        If trimmed.Length = 0 Then Return Loc.T("Lic_EmptyKey")
        Dim reply = Await Task.Run(Function() AskServer(trimmed))
        ' Unlike at startup, an unreachable server refuses activation and leaves the record and
        ' the state unchanged.
        If reply Is Nothing Then Return Loc.T("Lic_Unreachable")
        If Not reply.Valid Then
            Log("License: the server refused the key - " & reply.Message)
            ' Shows the server's own message when it sent one, otherwise a generic localized
            ' refusal.
            Return If(String.IsNullOrEmpty(reply.Message), Loc.T("Lic_Refused"), reply.Message)
        End If
        ' The key is stored only after the server accepted it. FirstStartUtc in the record is left
        ' as it was.
        _record.Key = trimmed
        SaveRecord()
        _state = LicenseState.Licensed
        _unverified = False
        Log("License: key activated.")
        Return Nothing
    End Function

    ''' <summary>The queued log lines; the queue is emptied.</summary>
    Public Function DrainDiagnostics() As List(Of String)
        ' Copying and clearing happen under one lock, so a line logged at the same time ends up in
        ' either this batch or the next one, never in both and never dropped.
        SyncLock _diagnostics
            Dim lines As New List(Of String)(_diagnostics)
            _diagnostics.Clear()
            Return lines
        End SyncLock
    End Function

    ''' <summary>The last n queued log lines; the queue is kept.</summary>
    Public Function PeekDiagnostics(n As Integer) As String()
        SyncLock _diagnostics
            ' Skips all but the last n lines. With 5 queued lines and n = 2, three are skipped and
            ' two are returned. An n of zero or less returns an empty array, and an n above the
            ' count returns every line.
            Return _diagnostics.Skip(Math.Max(0, _diagnostics.Count - n)).ToArray()
        End SyncLock
    End Function

    Private Sub Log(line As String)
        SyncLock _diagnostics
            _diagnostics.Add(line)
        End SyncLock
    End Sub

    ''' <summary>POSTs the key and the machine name; Nothing when the server cannot be reached.</summary>
    Private Function AskServer(key As String) As ServerReply
        ' When the environment variable is non-empty, it overrides the built-in address; it is
        ' read again on each call.
        Dim baseUrl As String = Environment.GetEnvironmentVariable(ServerVariable)
        If String.IsNullOrEmpty(baseUrl) Then baseUrl = ServerBaseUrl
        Dim serializer As New JavaScriptSerializer()
        Try
            NetCheck.EnableTls12()
            Dim request = CType(WebRequest.Create(baseUrl.TrimEnd("/"c) & "/activate"), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.UserAgent = "PridaTor"
            ' Ten seconds, given in milliseconds.
            request.Timeout = 10000
            ' The JSON body is one object with two string fields, key and machine.
            Dim body As Byte() = Encoding.UTF8.GetBytes(serializer.Serialize(
                New Dictionary(Of String, String) From {{"key", key}, {"machine", Environment.MachineName}}))
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
            Using response = request.GetResponse()
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Dim reply = serializer.Deserialize(Of Dictionary(Of String, Object))(reader.ReadToEnd())
                    Dim message As Object = Nothing
                    reply.TryGetValue("message", message)
                    ' Valid is True only when the reply has a valid field holding the Boolean
                    ' true. A missing field, the string "true" or any other value counts as a
                    ' refusal. A missing message turns into an empty string through
                    ' Convert.ToString.
                    Return New ServerReply With {.Valid = reply.ContainsKey("valid") AndAlso True.Equals(reply("valid")),
                                                 .Message = Convert.ToString(message)}
                End Using
            End Using
        Catch ex As Exception
            ' Any failure ends up here, including an HTTP error status thrown by GetResponse or an
            ' unparseable reply. StartupGateAsync and ActivateAsync treat all of them as an
            ' unreachable server.
            Log("License: the licence server could not be reached - " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function LoadRecord() As LicenseRecord
        Try
            If File.Exists(FilePath) Then
                Using stream As FileStream = File.OpenRead(FilePath)
                    ' TryCast turns a result of another type into Nothing. An XML error throws and
                    ' is swallowed below, so a damaged file also starts a new trial.
                    Dim loaded = TryCast(New XmlSerializer(GetType(LicenseRecord)).Deserialize(stream), LicenseRecord)
                    If loaded IsNot Nothing Then Return loaded
                End Using
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Private Sub SaveRecord()
        Try
            Directory.CreateDirectory(AppSettings.FolderPath)
            ' File.Create truncates an existing file. Write failures are ignored, so the in-memory
            ' record then applies to this run only.
            Using stream As FileStream = File.Create(FilePath)
                Call New XmlSerializer(GetType(LicenseRecord)).Serialize(stream, _record)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The parsed answer of the server. AskServer returns Nothing instead of an instance when it
    ''' got no answer.
    ''' </summary>
    Private NotInheritable Class ServerReply
        Public Property Valid As Boolean
        Public Property Message As String
    End Class
End Module

''' <summary>The contents of license.xml.</summary>
<XmlRoot("EAPointerLimiterLicense")>
Public Class LicenseRecord
    ''' <summary>
    ''' Set once, when no readable licence file exists. The trial days are counted from this time.
    ''' </summary>
    Public Property FirstStartUtc As Date
    ''' <summary>
    ''' Empty or Nothing means no key, and StartupGateAsync then skips the server check.
    ''' </summary>
    Public Property Key As String
End Class
