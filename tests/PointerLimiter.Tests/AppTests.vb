Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Public Class LocTests

    <Fact>
    Public Sub T_FormatsArgs_UnknownKeysAndLanguagesFallBack()
        Dim changes = 0
        ' Both Initialize calls must raise LanguageChanged, including the second, whose language
        ' falls back.
        Dim counter As Loc.LanguageChangedEventHandler = Sub() changes += 1
        AddHandler Loc.LanguageChanged, counter
        Try
            Loc.Initialize("cs")
            Assert.Equal("Předvolby", Loc.T("Prefs_Title"))
            ' The enum argument appears by its name in the formatted text.
            Assert.Equal("PridaTor – Circle na Display 1", Loc.T("Tip_Format", PointerStyle.Circle, "Display 1"))
            ' Asked for without arguments, a format text keeps its placeholder as it is.
            Assert.Contains("{0}", Loc.T("Upd_DownloadFailedFmt"))
            ' An unknown key comes back as the key itself.
            Assert.Equal("No_Such_Key", Loc.T("No_Such_Key"))

            Loc.Initialize("de")
            ' "de" is not among the languages, so English is used and Language reports it.
            Assert.Equal("en", Loc.Language)
            Assert.Equal("Preferences", Loc.T("Prefs_Title"))
            Assert.Equal(2, changes)
        Finally
            RemoveHandler Loc.LanguageChanged, counter
            ' Loc is shared state, so English is restored and the handler removed even when an
            ' assertion fails.
            Loc.Initialize("en")
        End Try
    End Sub

    <Fact>
    Public Sub EveryKeyUsedInTheSources_IsInEachLanguage()
        Dim used As New HashSet(Of String)()
        For Each source In Directory.GetFiles(RepositoryRoot(), "*.vb", SearchOption.AllDirectories)
            ' Test sources are left out, so keys they use on purpose, such as No_Such_Key, are not
            ' required.
            If source.Contains(Path.DirectorySeparatorChar & "tests" & Path.DirectorySeparatorChar) Then Continue For
            ' Only calls whose first argument is a literal made of word characters are found; keys
            ' built at run time are not checked here.
            For Each m As Match In Regex.Matches(File.ReadAllText(source), "Loc\.T\(""(\w+)""")
                used.Add(m.Groups(1).Value)
            Next
        Next
        ' The lower bound makes the test fail if the scan finds next to nothing, which would
        ' otherwise let the checks below pass with nothing to check.
        Assert.True(used.Count >= 72)
        ' Each language code needs a display name at the same position.
        Assert.Equal(Loc.Languages.Length, Loc.LanguageNames.Length)

        For Each code In Loc.Languages
            Using stream = GetType(LicenseRecord).Assembly.GetManifestResourceStream("Texts." & code & ".txt"),
                  reader As New StreamReader(stream)
                ' Each line is key=value, and the key is the text before the first "="; splitting
                ' on LF alone leaves any CR in the value part, not in the key.
                Dim keys = reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
                           Select(Function(line) line.Split("="c)(0)).ToList()
                ' Except leaves the keys used in the sources but missing from this language; there
                ' must be none.
                Assert.Empty(used.Except(keys))
            End Using
        Next
    End Sub
End Class

Public Class LicenseTests

    Private ReadOnly _file As String = Path.Combine(AppSettings.FolderPath, "license.xml")

    Public Sub New()
        ' xUnit builds a new instance for every test, so each one starts with no licence record,
        ' which counts as a first start.
        If File.Exists(_file) Then File.Delete(_file)
        Loc.Initialize("en")
    End Sub

    <Fact>
    Public Async Function FirstStart_IsTrialWith30Days() As Task
        Assert.True(Await LicenseManager.StartupGateAsync())
        Assert.Equal(LicenseState.Trial, LicenseManager.State)
        Assert.Equal(30, LicenseManager.TrialDaysLeft)
    End Function

    <Fact>
    Public Async Function FirstStart31DaysAgo_IsLocked() As Task
        ' First start 31 days ago and no key: one day past the 30-day trial, so the gate refuses.
        WriteRecord(Date.UtcNow.AddDays(-31), Nothing)
        Assert.False(Await LicenseManager.StartupGateAsync())
        Assert.Equal(LicenseState.Locked, LicenseManager.State)
        Assert.False(LicenseManager.IsAllowed)
    End Function

    <Fact>
    Public Async Function Activate_EmptyKey_IsRefusedWithoutAsking() As Task
        Await LicenseManager.StartupGateAsync()
        ' A blank key is refused before any contact, shown by getting Lic_EmptyKey rather than
        ' Lic_Unreachable while the server is unreachable.
        Assert.Equal(Loc.T("Lic_EmptyKey"), Await Unreachable(Function() LicenseManager.ActivateAsync("  ")))
    End Function

    <Fact>
    Public Async Function Activate_KeyRefusedByTheStandIn_ChangesNothing() As Task
        Await LicenseManager.StartupGateAsync()
        ' The server's refusal text is passed on as it is, and the trial state and missing key
        ' stay unchanged.
        Assert.Equal("The licence server stand-in accepts no key.", Await LicenseManager.ActivateAsync("ABCD-1234"))
        Assert.Equal(LicenseState.Trial, LicenseManager.State)
        Assert.Null(LicenseManager.CurrentKey)
    End Function

    <Fact>
    Public Async Function Activate_UnreachableServer_SaysSo() As Task
        Await LicenseManager.StartupGateAsync()
        Assert.Equal(Loc.T("Lic_Unreachable"), Await Unreachable(Function() LicenseManager.ActivateAsync("ABCD-1234")))
        Assert.Equal(LicenseState.Trial, LicenseManager.State)
    End Function

    <Fact>
    Public Async Function StoredKey_StaysUnverifiedWhenUnreachable_FallsToTheTrialWhenRefused() As Task
        ' A record 40 days old means the trial is long over, so the outcome rests on the stored
        ' key alone.
        WriteRecord(Date.UtcNow.AddDays(-40), "ABCD-1234")
        ' With no server reachable, the stored key still counts: Licensed, but marked Unverified.
        Assert.True(Await Unreachable(Function() LicenseManager.StartupGateAsync()))
        Assert.Equal(LicenseState.Licensed, LicenseManager.State)
        Assert.True(LicenseManager.Unverified)

        ' Reachable again, the server refuses the key, so the state falls back to the expired
        ' trial and the gate locks.
        Assert.False(Await LicenseManager.StartupGateAsync())
        Assert.Equal(LicenseState.Locked, LicenseManager.State)
    End Function

    Private Sub WriteRecord(firstStart As Date, key As String)
        Directory.CreateDirectory(AppSettings.FolderPath)
        Using stream = File.Create(_file)
            ' A Nothing key leaves Key unset in the written record.
            Call New XmlSerializer(GetType(LicenseRecord)).Serialize(stream, New LicenseRecord With {.FirstStartUtc = firstStart, .Key = key})
        End Using
    End Sub

    ''' <summary>Runs the call with the licence server pointed at a closed port, then back at the stand-in.</summary>
    Private Shared Async Function Unreachable(Of T)(action As Func(Of Task(Of T))) As Task(Of T)
        Dim standIn = Environment.GetEnvironmentVariable("POINTERLIMITER_LICENSE_SERVER")
        ' The port is free when FreeTcpPort picks it, so nothing listens there and every
        ' connection is refused.
        Environment.SetEnvironmentVariable("POINTERLIMITER_LICENSE_SERVER", "http://127.0.0.1:" & FreeTcpPort())
        Try
            Return Await action()
        Finally
            ' Restored in Finally so later calls go back to the configured server even if the
            ' action throws.
            Environment.SetEnvironmentVariable("POINTERLIMITER_LICENSE_SERVER", standIn)
        End Try
    End Function
End Class

''' <summary>
''' The tray program's jobs through a TrayApp built as Program.Main builds it, once the licence gate
''' has passed on a fresh trial; its menu is opened through the tray icon and clicked.
''' </summary>
Public Class TrayAppTests
    Implements IDisposable

    ''' <summary>
    ''' Free ports keep the app's OSC and HTTP listeners clear of other sockets; the constructor
    ''' saves these settings before TrayApp is built.
    ''' </summary>
    Private ReadOnly _settings As New AppSettings With {.Language = "en", .OscPort = FreeTcpPort(), .HttpEnabled = True, .HttpPort = FreeTcpPort()}
    ''' <summary>
    ''' Taken when the test object is built and passed to WaitForStub with each expected entry.
    ''' </summary>
    Private ReadOnly _mark As Long = StubLogLength()
    Private ReadOnly _app As TrayApp
    Private ReadOnly _menu As ContextMenuStrip
    Private ReadOnly _controller As SpotlightController
    Private _exited As Boolean

    Public Sub New()
        _settings.Save()
        File.Delete(Path.Combine(AppSettings.FolderPath, "license.xml"))
        Loc.Initialize(AppSettings.Load().Language)
        ' Task.Run keeps the awaited gate off this thread, so blocking on GetResult cannot
        ' deadlock on a captured synchronization context.
        Assert.True(Task.Run(Function() LicenseManager.StartupGateAsync()).GetAwaiter().GetResult())
        _app = New TrayApp()
        _menu = PrivateField(Of NotifyIcon)(_app, "_icon").ContextMenuStrip
        _controller = PrivateField(Of SpotlightController)(_app, "_controller")
        ' Every test starts only once the controller reports CanVibrate; construction fails if
        ' that never happens within Pump's wait.
        Assert.True(Pump(Function() _controller.CanVibrate))
    End Sub

    <Fact>
    Public Sub Display_ListsEveryDisplay_TheChoiceIsSavedAndChecked()
        Dim items = DisplayItems()
        ' One item per display, in DisplayCatalog order, each shown by its MenuText.
        Assert.Equal(DisplayCatalog.GetDisplays().Select(Function(d) d.MenuText), items.Select(Function(i) i.Text))
        Assert.Equal(DisplayCatalog.DefaultDisplay().DeviceName, items.Single(Function(i) i.Checked).Tag)

        ' An unchecked item is chosen so the click really changes the setting; the test needs at
        ' least two displays.
        Dim other = items.First(Function(i) Not i.Checked)
        other.PerformClick()
        Assert.Equal(other.Tag, AppSettings.Load().DisplayDeviceName)
        ' DisplayItems reopens the menu, so the check mark is rebuilt from the saved choice.
        Assert.Equal(other.Tag, DisplayItems().Single(Function(i) i.Checked).Tag)
    End Sub

    <Fact>
    Public Sub Language_RelabelsTheMenuAndIsSaved()
        OpenMenu()
        Item("Menu_Language").DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Čeština").PerformClick()
        Assert.Equal("cs", Loc.Language)
        ' The menu is rebuilt in Czech, shown by the preferences item's translated text.
        Assert.Contains(_menu.Items.OfType(Of ToolStripMenuItem)(), Function(i) i.Text = "Předvolby…")
        Assert.Equal("cs", AppSettings.Load().Language)
    End Sub

    <Fact>
    Public Sub StartWithWindows_WritesTheRunValue_ASecondClickRemovesIt()
        OpenMenu()
        Item("Menu_RunAtStartup").PerformClick()
        ' The Run value is the entry assembly's path inside quotes.
        Assert.Equal("""" & Reflection.Assembly.GetEntryAssembly().Location & """", RunValue())
        ' The menu is rebuilt on opening, so reopening shows Checked as the registry now says.
        OpenMenu()
        Assert.True(Item("Menu_RunAtStartup").Checked)

        Item("Menu_RunAtStartup").PerformClick()
        Assert.Null(RunValue())
        OpenMenu()
        Assert.False(Item("Menu_RunAtStartup").Checked)
    End Sub

    <Fact>
    Public Sub PointerDemo_MovesTheOverlay_APresenterPressStopsIt()
        OpenMenu()
        Item("Menu_Demo").PerformClick()
        Assert.True(_controller.Overlay.Visible)
        Dim start = PrivateField(Of Point)(_controller.Overlay, "_pos")
        ' The overlay's private position must change within Pump's wait for the demo to count as
        ' moving.
        Assert.True(Pump(Function() PrivateField(Of Point)(_controller.Overlay, "_pos") <> start))

        Spotlight("press")
        ' IsHolding shows the press reached the hook; after the release the demo item must be
        ' unchecked.
        Assert.True(Pump(Function() _controller.Hook.IsHolding))
        Spotlight("release")
        OpenMenu()
        Assert.False(Item("Menu_Demo").Checked)
    End Sub

    <Fact>
    Public Sub Vibration_OverHttpAndThePipe_ReachesThePresenter()
        Using web As New Net.WebClient()
            web.DownloadString("http://127.0.0.1:" & _settings.HttpPort & "/vibrate?length=3&power=200")
        End Using
        ' The HTTP query's power value appears as intensity in the logged line.
        WaitForStub(_mark, "vibrate length=3 intensity=200")

        Using client As New IO.Pipes.NamedPipeClientStream(".", PipeProtocol.PipeName, IO.Pipes.PipeDirection.InOut)
            client.Connect(5000)
            ' The connection never says HELLO, yet PipeServer passes any verb other than HELLO,
            ' DISPLAY, PING and BYE on to MessageReceived; the newline ends the frame for the
            ' server's ReadLine.
            Call New StreamWriter(client) With {.AutoFlush = True}.WriteLine("VIBRATE length=2 power=100")
            WaitForStub(_mark, "vibrate length=2 intensity=100")
        End Using
    End Sub

    <Fact>
    Public Sub Exit_ReleasesThePresenterAndSavesTheSettings()
        ' With the settings file deleted, a file found afterwards must have been written by Exit.
        File.Delete(AppSettings.FilePath)
        ExitTray()
        WaitForStub(_mark, "control 216 released")
        ' The saved file holds the port this test chose, so it is the test's settings that Exit
        ' wrote.
        Assert.Equal(_settings.HttpPort, AppSettings.Load().HttpPort)
    End Sub

    ''' <summary>Opens and closes the menu as the user does; it is rebuilt on opening.</summary>
    Private Sub OpenMenu()
        ' Showing the menu raises its opening, which rebuilds the items; Close then hides it
        ' again.
        _menu.Show(Point.Empty)
        _menu.Close()
    End Sub

    Private Function Item(key As String) As ToolStripMenuItem
        ' Items are matched by their text in the current language, so after a language switch the
        ' same keys find the new labels.
        Return _menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = Loc.T(key))
    End Function

    Private Function DisplayItems() As List(Of ToolStripMenuItem)
        OpenMenu()
        Return Item("Menu_Display").DropDownItems.OfType(Of ToolStripMenuItem)().ToList()
    End Function

    Private Shared Function RunValue() As Object
        Return Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run", "EA Pointer Limiter", Nothing)
    End Function

    Private Sub ExitTray()
        ' Dispose calls this too, so the exit test does not click Exit a second time.
        If _exited Then Return
        _exited = True
        OpenMenu()
        Item("Menu_Exit").PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ExitTray()
        ' What the end of the process does after Exit: the log file and the pipe are let go.
        PrivateField(Of LogWindow)(_app, "_log").Dispose()
        EndStaleAccept()
        ' Loc is shared, so later tests start in English.
        Loc.Initialize("en")
    End Sub
End Class

Public Class FormTests

    <Fact>
    Public Sub Preferences_OkTakesTheChosenStyle_CancelLeavesIt()
        Loc.Initialize("en")
        Dim settings As New AppSettings()
        ' Cancel leaves the default Circle even though Highlight was picked in the combo.
        Assert.Equal(DialogResult.Cancel, ChooseHighlight(settings, "Btn_Cancel"))
        Assert.Equal(PointerStyle.Circle, settings.Style)
        Assert.Equal(DialogResult.OK, ChooseHighlight(settings, "Btn_Ok"))
        Assert.Equal(PointerStyle.Highlight, settings.Style)
    End Sub

    ''' <summary>Shows the dialog as TrayApp does, chooses Highlight and presses the button.</summary>
    Private Shared Function ChooseHighlight(settings As AppSettings, buttonKey As String) As DialogResult
        Using form As New PreferencesForm(settings)
            ' Shown fires inside ShowDialog's message loop, so the click can close the modal
            ' dialog from within.
            AddHandler form.Shown, Sub()
                                       ' The style combo is the form's first ComboBox, and its
                                       ' index equals the PointerStyle value.
                                       form.Controls.OfType(Of ComboBox)().First().SelectedIndex = CInt(PointerStyle.Highlight)
                                       FindButton(form, Loc.T(buttonKey)).PerformClick()
                                   End Sub
            Return form.ShowDialog()
        End Using
    End Function

    <Fact>
    Public Sub LogWindow_WritesTheLogFile_ItsFolderButtonOpensTheFolder()
        Dim mark = StubLogLength()
        Using log As New LogWindow()
            log.Append("a line for the file")
            ' FileShare.ReadWrite is needed because the log window still has the file open for
            ' writing.
            Using reader As New StreamReader(New FileStream(Path.Combine(AppSettings.FolderPath, "EAPointerLimiter.log"),
                                                            FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Assert.Contains("a line for the file", reader.ReadToEnd())
            End Using
            log.Show()
            FindButton(log, Loc.T("Btn_OpenFolder")).PerformClick()
            WaitForStub(mark, "explorer.exe stand-in: asked to open """ & AppSettings.FolderPath & """")
        End Using
    End Sub

    <Fact>
    Public Async Function UpdateCheck_Offline_SaysSoAndOffersNoUpdate() As Task
        Assert.Equal(Loc.T("Upd_Offline"), Await UpdateManager.CheckNowAsync())
        ' An offline check must leave UpdateAvailable false.
        Assert.False(UpdateManager.UpdateAvailable)
    End Function
End Class
