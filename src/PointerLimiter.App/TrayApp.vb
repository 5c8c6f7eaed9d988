' Runs the tray-resident side of the app as an ApplicationContext that owns the settings, the
' spotlight controller and three vibration triggers: a named pipe, an OSC listener and an HTTP
' listener. Work from background listener threads reaches the UI thread through a hidden Control's
' BeginInvoke, and every vibration request is handled by DispatchVibrate. The active display is
' picked in this order: the foreground client program's screen, then the screen of the only
' connected client, then the saved selection, then the default display. Three WinForms timers
' drive a 30-second watchdog, a one-shot update check and the moving-circle demo, and ExitApp
' tears all of this down in a fixed order.
Imports Microsoft.Win32

''' <summary>The application's Tray logic: setup, menu, preferences, overlay preview.</summary>
Friend NotInheritable Class TrayApp
    Inherits ApplicationContext

    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' Its HoldChanged event drives the demo stop and drift saving, and it asks ResolveBounds for
    ''' the area on each use.
    ''' </summary>
    Private ReadOnly _controller As New SpotlightController()
    Private ReadOnly _pipe As New PipeServer()
    Private ReadOnly _osc As New OscServer()
    ''' <summary>
    ''' Guards StartOsc so the OSC handlers are attached only once, even though ApplySettings calls
    ''' StartOsc again after every settings change.
    ''' </summary>
    Private _oscHooked As Boolean
    ''' <summary>
    ''' The port the OSC server is really listening on, or 0 when it is stopped or failed to start,
    ''' so the next StartOsc retries.
    ''' </summary>
    Private _oscPortInUse As Integer
    Private ReadOnly _http As New HttpTrigger()
    Private _httpHooked As Boolean
    ''' <summary>
    ''' Same meaning as the OSC port field: 0 means not listening, so StartHttp will try again.
    ''' </summary>
    Private _httpPortInUse As Integer
    ''' <summary>
    ''' A hidden control whose window handle lets background threads post work to the UI thread with
    ''' BeginInvoke.
    ''' </summary>
    Private ReadOnly _invoker As New Control()
    ''' <summary>
    ''' Captured in the constructor, which runs on the UI thread; Log compares against it once the
    ''' invoker is disposed.
    ''' </summary>
    Private ReadOnly _uiThread As Threading.Thread = Threading.Thread.CurrentThread
    Private ReadOnly _icon As New NotifyIcon()
    Private ReadOnly _menu As New ContextMenuStrip()
    Private ReadOnly _watchdog As New System.Windows.Forms.Timer()
    Private ReadOnly _demo As New System.Windows.Forms.Timer()
    Private ReadOnly _updateCheck As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Phase of the demo circle in radians; each tick adds 0.09.
    ''' </summary>
    Private _demoAngle As Double
    Private _demoBounds As Rectangle
    Private _log As LogWindow
    ''' <summary>
    ''' Starts at MinValue so the first detection always passes the five-minute throttle in
    ''' CheckLogitechSoftware.
    ''' </summary>
    Private _lastLogitechWarning As Date = Date.MinValue
    ''' <summary>
    ''' Set by ArmDriftCalibration and cleared on the next release, when the measured drift is
    ''' copied into the settings.
    ''' </summary>
    Private _driftArmed As Boolean

    Public Sub New()
        ' Settings are loaded first because the menu, the tooltip and every Start method below
        ' read them.
        _settings = AppSettings.Load()

        ' Reading Handle forces the invoker's window to be created now, on the UI thread; without
        ' it IsHandleCreated stays false and background messages and log lines would be dropped.
        Dim h = _invoker.Handle
        BuildTrayIcon()
        Log("PridaTor started.")
        DrainLicenseLog()
        Log("License: " & LicenseManager.State.ToString() & If(LicenseManager.State = LicenseState.Trial,
                                                               ", trial days left " & LicenseManager.TrialDaysLeft.ToString(), ""))
        ' This runs before StartController on purpose: if the user agrees to close the conflicting
        ' software, KillLogitechSoftware sees no BoundsProvider yet and leaves opening the device
        ' to StartController.
        CheckLogitechSoftware(True)
        StartController()
        StartPipe()
        StartOsc()
        StartHttp()

        ' Re-check the Logitech software every 30 seconds.
        _watchdog.Interval = 30 * 1000
        ' Each tick repeats the conflict check, which throttles itself to one prompt per five
        ' minutes, and forwards queued license messages to the log.
        AddHandler _watchdog.Tick, Sub()
                                       CheckLogitechSoftware(True)
                                       DrainLicenseLog()
                                   End Sub
        _watchdog.Start()

        ' Monitor configuration changes - reload the display list.
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged

        ' Highlight demo: a moving circle.
        _demo.Interval = 15
        ' At 15 ms per tick with 0.09 rad per step, the horizontal sweep takes about 70 ticks,
        ' roughly one second per loop.
        AddHandler _demo.Tick, AddressOf OnDemoTick

        ' Check for updates shortly after launch.
        _updateCheck.Interval = 8000
        ' The timer stops itself first, so the check runs only once per launch.
        AddHandler _updateCheck.Tick, Sub()
                                          _updateCheck.Stop()
                                          UpdateManager.CheckInBackground()
                                      End Sub
        _updateCheck.Start()

        UpdateTooltip()
    End Sub

    ' ----------------------------------------------------------- tray icon

    Private Sub BuildTrayIcon()
        _icon.Icon = TrayIcons.Build(True)
        _icon.Visible = True
        _icon.ContextMenuStrip = _menu
        ' The menu is rebuilt each time it opens so that the checkmarks, the client list and the
        ' update entry match the current state.
        AddHandler _menu.Opening, AddressOf OnMenuOpening
        AddHandler _icon.DoubleClick, Sub() ShowPreferences()
        FillMenu()
    End Sub

    Private Sub OnMenuOpening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        FillMenu()
        ' Cancels the opening only when the rebuilt menu has no items.
        If e IsNot Nothing Then e.Cancel = (_menu.Items.Count = 0)
    End Sub

    Private Sub FillMenu()
        ' Items are cleared and created again, and the old items go away along with their
        ' handlers.
        _menu.Items.Clear()

        Dim header As New ToolStripMenuItem("PridaTor") With {.Enabled = False}
        _menu.Items.Add(header)
        _menu.Items.Add(New ToolStripSeparator())

        ' --- Display submenu ---
        Dim displayMenu As New ToolStripMenuItem(Loc.T("Menu_Display"))
        Dim currentName = ActiveDisplayName()
        For Each d In DisplayCatalog.GetDisplays()
            Dim item As New ToolStripMenuItem(d.MenuText)
            ' The checkmark follows ActiveDisplayName, so a foreground client's screen can be
            ' checked rather than the one the user saved.
            item.Checked = String.Equals(d.DeviceName, currentName, StringComparison.OrdinalIgnoreCase)
            item.Tag = d.DeviceName
            AddHandler item.Click, AddressOf OnDisplayChosen
            displayMenu.DropDownItems.Add(item)
        Next

        ' Clients: which program sits on which screen.
        Dim clients = _pipe.GetClients()
        If clients.Count > 0 Then
            displayMenu.DropDownItems.Add(New ToolStripSeparator())
            For Each c In clients
                Dim dName = c.EffectiveDisplayName
                Dim di = DisplayCatalog.Find(dName)
                ' Falls back to the raw device name when the catalog no longer knows that display.
                Dim where = If(di Is Nothing, dName, di.ShortName)
                ' Client rows are disabled labels that only show which program is on which screen.
                displayMenu.DropDownItems.Add(New ToolStripMenuItem(Loc.T("Menu_ClientFmt", c.AppName, where)) With {.Enabled = False})
            Next
        End If
        _menu.Items.Add(displayMenu)

        ' --- Preferences / language ---
        Dim prefsItem As New ToolStripMenuItem(Loc.T("Menu_Preferences"))
        AddHandler prefsItem.Click, Sub() ShowPreferences()
        _menu.Items.Add(prefsItem)
        Dim logItem As New ToolStripMenuItem(Loc.T("Menu_Log"))
        AddHandler logItem.Click, Sub() ShowLog()
        _menu.Items.Add(logItem)
        ' The checkmark mirrors whether the demo timer is running.
        Dim demoItem As New ToolStripMenuItem(Loc.T("Menu_Demo")) With {.Checked = _demo.Enabled}
        AddHandler demoItem.Click, Sub() ToggleDemo()
        _menu.Items.Add(demoItem)
        _menu.Items.Add(BuildLanguageMenu())
        _menu.Items.Add(New ToolStripSeparator())

        ' --- Start with Windows ---
        Dim startupItem As New ToolStripMenuItem(Loc.T("Menu_RunAtStartup")) With {
            .Checked = AutoStart.IsEnabled()
        }
        AddHandler startupItem.Click, Sub()
                                          ' Toggles by reading the current state, so the menu
                                          ' stays correct even if the setting was changed outside
                                          ' the app.
                                          AutoStart.SetEnabled(Not AutoStart.IsEnabled())
                                          Log("Start with Windows: " & If(AutoStart.IsEnabled(), "on", "off"))
                                      End Sub
        _menu.Items.Add(startupItem)

        ' --- License ---
        _menu.Items.Add(New ToolStripSeparator())
        Dim licenseItem As New ToolStripMenuItem(Loc.T("Menu_License"))
        AddHandler licenseItem.Click, Sub() ShowLicense()
        _menu.Items.Add(licenseItem)

        ' --- Updates: an install entry when an update is available, otherwise a check entry. ---
        If UpdateManager.UpdateAvailable Then
            ' Shown in bold so that an available update stands out from the check entry it
            ' replaces.
            Dim updItem As New ToolStripMenuItem(Loc.T("Menu_UpdateAvailableFmt", UpdateManager.LatestVersion.ToString())) With {
                .Font = New Drawing.Font(_menu.Font, Drawing.FontStyle.Bold)
            }
            AddHandler updItem.Click, Sub() InstallUpdate()
            _menu.Items.Add(updItem)
        Else
            Dim checkItem As New ToolStripMenuItem(Loc.T("Menu_CheckUpdates"))
            AddHandler checkItem.Click, Sub() CheckUpdates()
            _menu.Items.Add(checkItem)
        End If

        _menu.Items.Add(New ToolStripSeparator())
        Dim exitItem As New ToolStripMenuItem(Loc.T("Menu_Exit"))
        AddHandler exitItem.Click, Sub() ExitApp()
        _menu.Items.Add(exitItem)
    End Sub

    ' --------------------------------------------------- highlight demo

    ''' <summary>Switches the highlight demo (a moving circle) on and off.</summary>
    Friend Sub ToggleDemo()
        ' When the demo is running, this stops it and returns right away; only the off state falls
        ' through to the start logic.
        If _demo.Enabled Then StopDemo() : Log("Highlight demo stopped.") : Return

        Dim d = DisplayCatalog.Find(ActiveDisplayName())
        ' With no display found, the demo would have no bounds to move within, so it is refused.
        If d Is Nothing Then Log("Cannot start the demo - no display to draw on.") : Return

        _demoBounds = d.Bounds
        _demoAngle = 0
        ' Settings are applied before the overlay is shown so the demo uses the current highlight
        ' style.
        ApplySettings()
        Try
            _controller.Overlay.ShowOn(_demoBounds, DemoPoint())
            _demo.Start()
            Log(String.Format(
                "Highlight demo started on {0} ({1}). Stop it with the same menu item or by pressing the presenter button.",
                d.ShortName, d.DeviceName))
        Catch ex As Exception
            ' If showing the overlay fails, the timer is stopped so no tick moves an overlay that
            ' never appeared.
            StopDemo()
            Log("Failed to start the demo: " & ex.Message)
        End Try
    End Sub

    Private Sub StopDemo()
        ' Returns early when the timer is already stopped, which makes the call safe from
        ' ToggleDemo, OnHoldChanged and ExitApp alike.
        If Not _demo.Enabled Then Return
        _demo.Stop()
        Try
            ' Hiding errors are swallowed so shutdown and hold handling keep going.
            _controller.Overlay.HideOverlay()
        Catch
        End Try
    End Sub

    Private Sub OnDemoTick(sender As Object, e As EventArgs)
        _demoAngle += 0.09
        Try
            ' A failed move is ignored and the next tick tries again.
            _controller.Overlay.MoveTo(DemoPoint())
        Catch
        End Try
    End Sub

    ''' <summary>The position for the current moving phase of the demo.</summary>
    Private Function DemoPoint() As Point
        ' Traces a Lissajous-like path over 34% of the screen size; for 1920x1080 at 0,0 the
        ' centre is 960,540 and the radii are 652.8 and 367.2, so angle 0 gives the point
        ' 1613,540.
        Dim radiusX As Double = _demoBounds.Width * 0.34
        Dim radiusY As Double = _demoBounds.Height * 0.34
        Dim cx As Double = _demoBounds.X + _demoBounds.Width / 2.0
        Dim cy As Double = _demoBounds.Y + _demoBounds.Height / 2.0
        Dim x As Integer = CInt(cx + radiusX * Math.Cos(_demoAngle))
        ' Running the vertical axis 1.7 times faster than the horizontal stops the path from
        ' closing into a plain ellipse.
        Dim y As Integer = CInt(cy + radiusY * Math.Sin(_demoAngle * 1.7))
        Return New Point(x, y)
    End Function

    Private Sub OnDisplaySettingsChanged(sender As Object, e As EventArgs)
        ' Monitors have been attached/detached, resolution changed etc.
        DisplayCatalog.Invalidate()
        UpdateTooltip()
        Log("Display settings changed - the display list will be reloaded.")
    End Sub

    Private Function BuildLanguageMenu() As ToolStripMenuItem
        Dim root As New ToolStripMenuItem(Loc.T("Menu_Language"))
        ' Loc.Languages and Loc.LanguageNames are read in parallel by index, so entry i of one
        ' must match entry i of the other.
        For i = 0 To Loc.Languages.Length - 1
            Dim code = Loc.Languages(i)
            Dim item As New ToolStripMenuItem(Loc.LanguageNames(i)) With {
                .Checked = String.Equals(code, Loc.Language, StringComparison.OrdinalIgnoreCase),
                .Tag = code
            }
            AddHandler item.Click, AddressOf OnLanguageChosen
            root.DropDownItems.Add(item)
        Next
        Return root
    End Function

    Private Sub OnLanguageChosen(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Return
        Dim code = TryCast(item.Tag, String)
        ' An empty tag, or the language already in use, changes nothing.
        If String.IsNullOrEmpty(code) OrElse String.Equals(code, Loc.Language, StringComparison.OrdinalIgnoreCase) Then Return

        _settings.Language = code
        _settings.Save()
        Loc.Initialize(code) ' renews the language for all forms (newly opened)
        ' The menu, the tooltip and an open log window are refreshed in place; other forms pick up
        ' the language when they are next opened.
        FillMenu()
        UpdateTooltip()
        If _log IsNot Nothing AndAlso Not _log.IsDisposed Then _log.ApplyTexts()
        Log("UI language: " & code)
    End Sub

    Private Sub OnDisplayChosen(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Return
        ' The saved choice is used only when neither the foreground client nor a sole client names
        ' a display; see ActiveDisplayName.
        _settings.DisplayDeviceName = TryCast(item.Tag, String)
        _settings.Save()
        Log("Manually selected display: " & _settings.DisplayDeviceName)
        UpdateTooltip()
    End Sub

    Private Sub UpdateTooltip()
        Try
            Dim d = DisplayCatalog.Find(ActiveDisplayName())
            Dim name = If(d Is Nothing, "?", d.ShortName)
            Dim tip = Loc.T("Tip_Format", _settings.Style, name)
            ' NotifyIcon.Text is maximum 63 characters.
            If tip.Length > 63 Then tip = tip.Substring(0, 60) & "…"
            ' Errors are swallowed so that a failed display lookup never interrupts the caller,
            ' which is often an event handler.
            _icon.Text = tip
        Catch
        End Try
    End Sub

    ''' <summary>The name of the currently active screen (DeviceName). Uses the screen of the
    ''' program in the foreground, otherwise the selection, otherwise the main screen.</summary>
    Private Function ActiveDisplayName() As String
        Try
            ' A process id of 0 means there is no foreground process, so the client lookup is
            ' skipped.
            Dim fgPid = MonitorHelper.GetForegroundProcessId()
            If fgPid <> 0 Then
                Dim c = _pipe.FindClient(fgPid)
                If c IsNot Nothing Then
                    Dim dev = c.EffectiveDisplayName
                    If Not String.IsNullOrEmpty(dev) Then Return dev
                End If
            End If
            ' If only one program is connected, we take its name.
            Dim clients = _pipe.GetClients()
            ' With two or more clients and none of them in the foreground, none is preferred and
            ' the lookup falls through to the saved selection.
            If clients.Count = 1 Then
                Dim dev As String = clients(0).EffectiveDisplayName
                If Not String.IsNullOrEmpty(dev) Then Return dev
            End If
        Catch
        End Try
        ' Errors in the client lookup also land here, so a broken pipe state still yields the
        ' saved display or the main one.
        If Not String.IsNullOrEmpty(_settings.DisplayDeviceName) Then Return _settings.DisplayDeviceName
        Dim main = DisplayCatalog.DefaultDisplay()
        ' Returns Nothing only when the catalog has no default display; callers then treat the
        ' display as unknown.
        Return If(main Is Nothing, Nothing, main.DeviceName)
    End Function

    ''' <summary>Which area should the Spotlight occupy - always the active screen.</summary>
    Private Function ResolveBounds() As Rectangle?
        Dim d = DisplayCatalog.Find(ActiveDisplayName())
        ' Returns Nothing when no display is found; the cast keeps both branches of If typed as a
        ' nullable Rectangle.
        Return If(d Is Nothing, Nothing, CType(d.Bounds, Rectangle?))
    End Function

    ' ---------------------------------------------------------- controller

    Private Sub StartController()
        AddHandler _controller.Diagnostic, AddressOf OnDiagnostic
        AddHandler _controller.HoldChanged, AddressOf OnHoldChanged
        ' The controller calls back here, so each use follows whichever screen ActiveDisplayName
        ' picks at that moment.
        _controller.BoundsProvider = AddressOf ResolveBounds
        ' Settings are applied before Start so the controller begins with the saved sensitivity,
        ' click filter and drift.
        ApplySettings()
        Try
            _controller.Start()
        Catch ex As Exception
            Log("Start failed: " & ex.Message)
            ' A start failure is reported but not rethrown, so the tray icon stays usable, for
            ' example for closing conflicting software.
            MessageBox.Show(Loc.T("Msg_StartFailedFmt", vbCrLf, ex.Message),
                            "PridaTor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Friend Sub ApplySettings()
        _controller.Sensitivity = _settings.Sensitivity
        _controller.ClickFilter = _settings.IgnoreSpotlightClick
        _controller.SetDrift(_settings.DriftX, _settings.DriftY)
        ' Calibration then happens only after an explicit ArmDriftCalibration, never on every
        ' hold.
        _controller.AutoCalibrateEachHold = False
        _controller.Overlay.Apply(_settings)
        ' The OSC and HTTP listeners are started, restarted or stopped here, so port or enable
        ' changes take effect as soon as settings are saved.
        StartOsc()
        StartHttp()
        UpdateTooltip()
    End Sub

    ' --------------------------------------------------- 5-button pointer

    Private Sub StartPipe()
        AddHandler _pipe.Diagnostic, Sub(t) Log(t)
        AddHandler _pipe.ClientsChanged, Sub() Log("Clients: " & DescribeClients())
        AddHandler _pipe.MessageReceived, AddressOf OnPipeMessage
        _pipe.Start()
        Log("Pipe \\.\pipe\PridaTor is listening.")
    End Sub

    ' The pipe reader is on a background thread - hand over the message to the UI thread.
    Private Sub OnPipeMessage(msg As PipeMessage)
        Try
            If msg Is Nothing Then Return
            If Not _invoker.IsHandleCreated Then Return
            ' BeginInvoke queues the work without blocking the pipe reader thread;
            ' HandlePipeMessage runs later on the UI thread.
            _invoker.BeginInvoke(New Action(Sub() HandlePipeMessage(msg)))
        Catch
        End Try
    End Sub

    Private Sub HandlePipeMessage(msg As PipeMessage)
        ' Only the Vibrate verb is acted upon; any other verb is ignored.
        Select Case msg.Verb
            Case PipeProtocol.Vibrate
                DispatchVibrate(msg)
        End Select
    End Sub

    ' ---------------------------------------------------- vibration output

    ''' <summary>Vibrates the spotlight device(s): the pipe, OSC and HTTP triggers all end up here.</summary>
    ''' <remarks>Only the presenter is a target, the revolver isn't.</remarks>
    Private Sub DispatchVibrate(msg As PipeMessage)
        ' Values are clamped to 0..10 for length and 0..255 for power, which also keeps the later
        ' CByte conversions in range; for example length 14 becomes 10 and power -3 becomes 0, and
        ' a missing key gives 5 and 255.
        Dim length As Integer = Math.Max(0, Math.Min(10, msg.GetInt(PipeProtocol.KeyLength, 5)))
        Dim power As Integer = Math.Max(0, Math.Min(255, msg.GetInt(PipeProtocol.KeyPower, 255)))
        Dim deviceName As String = msg(PipeProtocol.KeyDevice).Trim()
        Dim sourceTag As String = msg(PipeProtocol.KeySource)
        ' Messages without a source tag are logged as coming from the pipe.
        If sourceTag.Length = 0 Then sourceTag = "pipe"

        Dim targets = VibrationTargets(deviceName)
        If targets.Count = 0 Then
            ' An empty target list has two causes, and this tells them apart: HID++ is off, so a
            ' reconnect is tried for the next request, or the device has no haptics.
            If Not _controller.HidPlusPlusActive Then
                Log("Vibrate from " & sourceTag & ": HID++ is not on - the presenter was probably " &
                    "asleep at startup. Trying to switch it on now; send it again in a moment.")
                _controller.RetryHidPlusPlus()
            Else
                Log("Vibrate from " & sourceTag & ": this presenter has no haptics.")
            End If
            Return
        End If

        Dim sent = 0
        For Each c In targets
            ' Counts only the devices whose Vibrate call reports success, so the log shows
            ' delivered versus attempted.
            If c.Vibrate(CByte(length), CByte(power)) Then sent += 1
        Next
        Log("Vibrate from " & sourceTag & ": length=" & length.ToString() & " power=" & power.ToString() &
            " -> " & sent.ToString() & "/" & targets.Count.ToString() & " device(s).")
    End Sub

    Private Function VibrationTargets(deviceName As String) As List(Of SpotlightController)
        Dim targets As New List(Of SpotlightController)()
        If _controller Is Nothing OrElse Not _controller.CanVibrate Then Return targets
        ' An empty device name or "presenter", in any case, selects the presenter; any other name
        ' selects nothing.
        If deviceName.Length > 0 AndAlso Not String.Equals(deviceName, "presenter", StringComparison.OrdinalIgnoreCase) Then
            Return targets
        End If
        targets.Add(_controller)
        Return targets
    End Function

    ' ----------------------------------------------------------------- OSC

    ''' <summary>Starts/updates the OSC listener per settings (disabled / on change the port).</summary>
    Private Sub StartOsc()
        If Not _oscHooked Then
            AddHandler _osc.Diagnostic, Sub(t) Log(t)
            AddHandler _osc.Message, AddressOf OnOscMessage
            _oscHooked = True
        End If
        If Not _settings.OscEnabled Then
            ' Disabling stops a running listener and resets the port field, so turning it back on
            ' restarts it.
            If _osc.IsListening Then _osc.Stop()
            _oscPortInUse = 0
            Log("OSC: disabled in preferences.")
            Return
        End If
        ' Starts only when not listening or when the configured port differs, so repeated
        ' ApplySettings calls with unchanged settings leave a working listener alone.
        If (Not _osc.IsListening) OrElse _oscPortInUse <> _settings.OscPort Then
            _osc.Start(_settings.OscPort)
            _oscPortInUse = If(_osc.IsListening, _settings.OscPort, 0)
        End If
    End Sub

    ' The OscServer calls Message in background listener thread.
    Private Sub OnOscMessage(msg As OscMessage)
        Try
            If Not _invoker.IsHandleCreated Then Return
            ' Hands the message over to the UI thread, where the settings and the pipe are used by
            ' HandleOsc.
            _invoker.BeginInvoke(New Action(Sub() HandleOsc(msg)))
        Catch
        End Try
    End Sub

    ''' <summary>OSC protocol: only the configured vibration address triggers anything -
    ''' arguments length, power (defaults if missing 5 / 255).</summary>
    Private Sub HandleOsc(msg As OscMessage)
        Dim addr As String = If(_settings.OscVibrateAddress, String.Empty).Trim()
        ' An empty address turns the OSC trigger off even while the listener runs.
        If addr.Length = 0 Then Return

        If Not String.Equals(msg.Address, addr, StringComparison.OrdinalIgnoreCase) Then
            Log("OSC from " & msg.From & ": " & msg.ToString() & " (ignored)")
            Return
        End If

        ' Argument 0 is length and argument 1 is power, clamped the same way DispatchVibrate
        ' clamps them.
        Dim length As Integer = Math.Max(0, Math.Min(10, msg.IntAt(0, 5)))
        Dim power As Integer = Math.Max(0, Math.Min(255, msg.IntAt(1, 255)))
        Log("OSC from " & msg.From & ": " & msg.ToString())

        Dim pm As New PipeMessage(PipeProtocol.Vibrate)
        pm(PipeProtocol.KeyLength) = length.ToString(Globalization.CultureInfo.InvariantCulture)
        pm(PipeProtocol.KeyPower) = power.ToString(Globalization.CultureInfo.InvariantCulture)
        pm(PipeProtocol.KeySource) = "OSC " & msg.From
        ' The OSC request becomes a pipe Vibrate message, so it follows the same path as a pipe
        ' client's request.
        _pipe.Inject(pm)
    End Sub

    ' ----------------------------------------------------------------- HTTP

    ''' <summary>Starts/updates the HTTP trigger per settings.</summary>
    Private Sub StartHttp()
        If Not _httpHooked Then
            AddHandler _http.Diagnostic, Sub(t) Log(t)
            AddHandler _http.Request, AddressOf OnHttpRequest
            _httpHooked = True
        End If
        If Not _settings.HttpEnabled Then
            ' Mirrors StartOsc: stop if running and reset the port so a later enable starts
            ' afresh.
            If _http.IsListening Then _http.Stop()
            _httpPortInUse = 0
            Return
        End If
        If (Not _http.IsListening) OrElse _httpPortInUse <> _settings.HttpPort Then
            _http.Start(_settings.HttpPort)
            _httpPortInUse = If(_http.IsListening, _settings.HttpPort, 0)
        End If
    End Sub

    ' HttpTrigger.Request is running in background listener thread - we inject it into the pipe (thread-safe) and
    ' mark the accepted request as Handled.
    Private Sub OnHttpRequest(req As HttpTriggerRequest)
        Dim path As String = If(_settings.HttpVibratePath, String.Empty).Trim()
        ' An empty path disables the trigger; nonmatching requests return with Handled left false.
        If path.Length = 0 Then Return
        If Not String.Equals(req.Path, path, StringComparison.OrdinalIgnoreCase) Then Return

        ' Query values "length" and "power" default to 5 and 255 and are clamped before injection.
        Dim length As Integer = Math.Max(0, Math.Min(10, req.IntOf("length", 5)))
        Dim power As Integer = Math.Max(0, Math.Min(255, req.IntOf("power", 255)))
        Dim pm As New PipeMessage(PipeProtocol.Vibrate)
        pm(PipeProtocol.KeyLength) = length.ToString(Globalization.CultureInfo.InvariantCulture)
        pm(PipeProtocol.KeyPower) = power.ToString(Globalization.CultureInfo.InvariantCulture)
        pm(PipeProtocol.KeySource) = "HTTP " & req.From
        _pipe.Inject(pm)
        ' Set only after the message is injected, marking this request as accepted.
        req.Handled = True
    End Sub

    Private Function DescribeClients() As String
        Dim clients = _pipe.GetClients()
        ' Gives "none" instead of an empty string so the ClientsChanged log line stays readable.
        If clients.Count = 0 Then Return "none"
        Dim parts As New List(Of String)
        For Each c In clients
            parts.Add(c.ToString())
        Next
        Return String.Join("; ", parts.ToArray())
    End Function

    ' ----------------------------------------------- Logitech conflict

    ''' <summary>If Logitech presentation software is running, the tray app asks
    ''' the user for permission to close it.</summary>
    Private Sub CheckLogitechSoftware(interactive As Boolean)
        Dim found As String = SpotlightController.LogitechPresentationProcesses()
        ' An empty result means no conflicting process was found, and nothing is logged.
        If found = "" Then Return

        ' Do not ask every 30 seconds - once every 5 minutes at most.
        If (Date.UtcNow - _lastLogitechWarning).TotalMinutes < 5 Then Return
        ' The timestamp is set before asking, so a declined prompt also waits five minutes before
        ' appearing again.
        _lastLogitechWarning = Date.UtcNow
        Log("Logitech software running: " & found)

        If Not interactive Then Return
        If MessageBox.Show(Loc.T("Msg_LogiRunningFmt", vbCrLf, found),
                           "PridaTor", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
            Log("User left the Logitech software running.")
            Return
        End If
        KillLogitechSoftware()
    End Sub

    ''' <summary>Kills the Logitech presentation software and takes over the device again.</summary>
    Private Sub KillLogitechSoftware()
        ' Each listed process name is terminated in turn; a name with no running process is simply
        ' skipped.
        Dim names As String() = {"LogiPresentation", "LogiPresentationMgr", "LogiOptionsMgr", "LogiOptions"}
        For Each n In names
            Try
                For Each p In Process.GetProcessesByName(n)
                    Using p
                        Try
                            p.Kill()
                            ' Waits up to three seconds per process so that the device is released
                            ' before the controller reopens it.
                            p.WaitForExit(3000)
                            Log("Killed process " & n & ".exe")
                        Catch ex As Exception
                            Log("Failed to kill process " & n & ".exe: " & ex.Message)
                        End Try
                    End Using
                Next
            Catch
            End Try
        Next
        ' Reconnect the device from the tray app. At launch StartController has not run yet and
        ' opens the device itself.
        If _controller.BoundsProvider Is Nothing Then Return
        Try
            ' Stop then Start reopens the device now that the other software no longer holds it.
            _controller.Stop()
            _controller.Start()
            Log("Spotlight device taken over again.")
        Catch ex As Exception
            Log("Failed to take over the device: " & ex.Message)
        End Try
    End Sub

    ' ---------------------------------------- Preferences, license, log

    Private Sub ShowPreferences()
        Using form As New PreferencesForm(_settings)
            ' The form can start drift calibration directly through this callback, without being
            ' closed first.
            form.MeasureDriftRequested = AddressOf ArmDriftCalibration
            If form.ShowDialog() = DialogResult.OK Then
                ' Settings are saved and applied only on OK; a cancel leaves the in-memory
                ' settings for the form to manage.
                _settings.Save()
                ApplySettings()
                Log("Settings saved.")
            End If
        End Using
    End Sub

    ' ------------------------------------------------------------- updates

    ''' <summary>Menu click: checks now and shows the error or the up-to-date message;
    ''' if an update is available, the installation starts right there.</summary>
    Private Async Sub CheckUpdates()
        ' Await resumes on the UI thread, so the message boxes and InstallUpdate below run there.
        Dim fail = Await UpdateManager.CheckNowAsync()
        If fail IsNot Nothing Then
            MessageBox.Show(fail, Loc.T("Upd_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf UpdateManager.UpdateAvailable Then
            ' A found update goes straight into the install prompt rather than a separate message.
            InstallUpdate()
        Else
            MessageBox.Show(Loc.T("Upd_UpToDateFmt", UpdateManager.CurrentVersion.ToString()),
                            Loc.T("Upd_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>The icon menu's entry: we ask, then we download and run the installer,
    ''' then we close the app.</summary>
    Private Async Sub InstallUpdate()
        If MessageBox.Show(Loc.T("Upd_AvailableFmt", vbCrLf, UpdateManager.LatestVersion.ToString()),
                           Loc.T("Upd_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Log("Downloading update " & UpdateManager.LatestVersion.ToString())
        Dim fail = Await UpdateManager.DownloadAndRunInstallerAsync(
            Sub(percent) _icon.Text = Loc.T("Upd_Downloading") & " " & percent.ToString() & " %")
        UpdateTooltip()
        If fail IsNot Nothing Then
            Log("Update failed: " & fail)
            MessageBox.Show(fail, Loc.T("Upd_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' After a failed download the download page is opened so the user can install by hand.
            UpdateManager.OpenDownloadPage()
        Else
            ' On success the app exits once the installer has been started.
            ExitApp()
        End If
    End Sub

    Private Sub ShowLicense()
        Using dlg As New LicenseDialog(False)
            dlg.ShowDialog()
        End Using
        ' The license dialog may have changed state, so the tooltip is refreshed.
        UpdateTooltip()
    End Sub

    Private Sub DrainLicenseLog()
        ' Moves queued license messages into the log window.
        For Each line In LicenseManager.DrainDiagnostics()
            Log(line)
        Next
    End Sub

    Private Sub ShowLog()
        ' A closed log window is disposed, so a new one is created when needed.
        If _log Is Nothing OrElse _log.IsDisposed Then _log = New LogWindow()
        _log.Show()
        _log.BringToFront()
    End Sub

    Private Sub Log(text As String)
        ' Without the invoker's handle (after ExitApp) InvokeRequired is false, so the thread is
        ' compared too.
        If _invoker.InvokeRequired OrElse Threading.Thread.CurrentThread IsNot _uiThread Then
            Try
                ' The call posts itself back to the UI thread; once the invoker's handle is gone
                ' the line is dropped.
                If _invoker.IsHandleCreated Then _invoker.BeginInvoke(New Action(Of String)(AddressOf Log), New Object() {text})
            Catch
            End Try
            Return
        End If
        ' The log window is created on first use even when hidden, so entries are kept before the
        ' user opens it.
        If _log Is Nothing OrElse _log.IsDisposed Then _log = New LogWindow()
        _log.Append(text)
    End Sub

    Private Sub OnDiagnostic(ByVal message As String)
        Log(message)
    End Sub

    Private Sub OnHoldChanged(ByVal isHolding As Boolean, ByVal bounds As Rectangle)
        ' A real press stops the demo, which is how the presenter button ends it.
        If isHolding AndAlso _demo.Enabled Then StopDemo()
        If isHolding Then
            Log("Pointer: " & bounds.ToString())
        ElseIf _driftArmed Then
            _driftArmed = False
            _settings.DriftX = _controller.DriftEstimateX
            _settings.DriftY = _controller.DriftEstimateY
            _settings.Save()
            Log(String.Format("Drift saved: {0}/{1} px/s", _settings.DriftX.ToString("0.0"), _settings.DriftY.ToString("0.0")))
        End If
    End Sub

    ''' <summary>Starts a drift calibration: the next press measures with a still hand.</summary>
    Friend Sub ArmDriftCalibration()
        _driftArmed = True
        ' Clearing the old drift first keeps the previous correction out of the new measurement.
        _controller.ResetDrift()
        _controller.ArmCalibration()
        Log("Drift will be measured on the next button press - leave the presenter still.")
    End Sub

    Private Sub ExitApp()
        Try
            ' Timers are stopped first so that no tick runs while the objects it uses are being
            ' disposed.
            _watchdog.Stop()
            _updateCheck.Stop()
            _osc.Dispose()
            _http.Dispose()
            ' Disposing the invoker early makes later background Log calls drop their text instead
            ' of posting to a dead window.
            _invoker.Dispose()
            StopDemo()
            _pipe.Dispose()
            _controller.Dispose()
            ' Settings are saved last, after all components have stopped.
            _settings.Save()
        Catch
        End Try
        ' Runs outside the Try so the static system event handler is removed, and the icon hidden,
        ' even if disposal failed above.
        RemoveHandler SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged
        _icon.Visible = False
        _icon.Dispose()
        TrayIcons.Release()
        ' Ends the message loop that this ApplicationContext is running, which ends the
        ' application.
        ExitThread()
    End Sub

End Class
