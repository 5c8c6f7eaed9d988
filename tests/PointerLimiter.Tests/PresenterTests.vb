''' <summary>
''' The presenter jobs through SpotlightController, joined as TrayApp joins it, on the simulated
''' presenter of stubs/win32; the test thread pumps the messages.
''' </summary>
Public Class PresenterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own controller, and
    ''' Dispose releases it afterwards.
    ''' </summary>
    Private ReadOnly _controller As New SpotlightController()
    Private ReadOnly _diagnostics As New List(Of String)()
    ''' <summary>
    ''' One entry per HoldChanged event: True with the bounds on a press, False on a release. Tests
    ''' pump until the count they expect is reached.
    ''' </summary>
    Private ReadOnly _holds As New List(Of Tuple(Of Boolean, Rectangle))()
    ''' <summary>
    ''' Read from the same call that BoundsProvider makes, so a press reports exactly these bounds.
    ''' </summary>
    Private ReadOnly _bounds As Rectangle = DisplayCatalog.DefaultDisplay().Bounds
    ''' <summary>
    ''' The log length when the test starts. Waits that begin from it ignore lines that earlier
    ''' tests wrote.
    ''' </summary>
    Private ReadOnly _mark As Long = StubLogLength()

    Public Sub New()
        ' As TrayApp.StartController and ApplySettings do.
        AddHandler _controller.Diagnostic, Sub(m) _diagnostics.Add(m)
        AddHandler _controller.HoldChanged, Sub(holding, bounds) _holds.Add(Tuple.Create(holding, bounds))
        _controller.BoundsProvider = Function() CType(DisplayCatalog.DefaultDisplay().Bounds, Rectangle?)
        ' Sensitivity 2.0 doubles each report. Three reports of 10 move the pointer 60 pixels, and
        ' three of 20 move it 120.
        _controller.Sensitivity = 2.0
        _controller.ClickFilter = True
        ' With zero drift, positions follow the reports exactly, which the exact Point assertions
        ' below depend on.
        _controller.SetDrift(0, 0)
        ' Calibration then runs only on a hold armed through ArmCalibration, as the Hold helper
        ' does.
        _controller.AutoCalibrateEachHold = False
    End Sub

    ''' <summary>
    ''' Waits until the controller can vibrate, which the tests treat as the presenter having been
    ''' taken over. If the wait fails, the assertion message carries every diagnostic so far.
    ''' </summary>
    Private Sub StartAndWaitForHaptics()
        _controller.Start()
        Assert.True(Pump(Function() _controller.CanVibrate), String.Join(vbLf, _diagnostics))
    End Sub

    <Fact>
    Public Sub Start_TakesOverThePresenter()
        StartAndWaitForHaptics()
        Assert.True(_controller.HidPlusPlusActive)
        Assert.Equal(9, _controller.Hook.ReprogIndex)
        Assert.True(_controller.ClickFilterActive)
        WaitForStub(_mark, "control 216 diverted")
    End Sub

    <Fact>
    Public Sub Stop_ReleasesTheDiversion()
        StartAndWaitForHaptics()
        _controller.Stop()
        Assert.False(_controller.HidPlusPlusActive)
        WaitForStub(_mark, "control 216 released")
    End Sub

    <Fact>
    Public Sub PressMoveRelease_ShowsMovesAndHidesThePointer()
        StartAndWaitForHaptics()
        Spotlight("press")
        Assert.True(Pump(Function() _holds.Count = 1))
        Assert.Equal(Tuple.Create(True, _bounds), _holds(0))
        Assert.True(_controller.Overlay.Visible)
        ' The hold is expected to start at the middle of the bounds, using integer halves.
        Dim centre = New Point(_bounds.Left + _bounds.Width \ 2, _bounds.Top + _bounds.Height \ 2)

        For i = 1 To 3
            Spotlight("move 10 0")
        Next
        Assert.True(Pump(Function() _controller.PointerPosition = New Point(centre.X + 60, centre.Y)), _controller.PointerPosition.ToString())
        ' A move far past the edge is clamped. Rectangle.Right and Bottom are exclusive, so the
        ' last pixel inside is Right - 1, Bottom - 1.
        Spotlight("move 5000 5000")
        Assert.True(Pump(Function() _controller.PointerPosition = New Point(_bounds.Right - 1, _bounds.Bottom - 1)), _controller.PointerPosition.ToString())

        Spotlight("release")
        Assert.True(Pump(Function() _holds.Count = 2))
        Assert.False(_holds(1).Item1)
        Assert.False(_controller.Overlay.Visible)
    End Sub

    <Fact>
    Public Sub Vibrate_ReachesThePresenter()
        StartAndWaitForHaptics()
        Assert.True(_controller.Vibrate(3, 200))
        WaitForStub(_mark, "vibrate length=3 intensity=200")
    End Sub

    <Fact>
    Public Sub Vibrate_WithoutHidPlusPlus_OnlyLogs()
        ' Start was never called, so Vibrate returns False and only leaves a diagnostic.
        Assert.False(_controller.Vibrate(3, 200))
        Assert.Contains(_diagnostics, Function(m) m.StartsWith("Vibrate ignored"))
    End Sub

    <Fact>
    Public Sub ClickFilter_DropsPresenterClicks_PassesOtherMice()
        StartAndWaitForHaptics()
        Spotlight("click")
        WaitForStub(_mark, "presenter click: button up swallowed")
        Spotlight("otherclick")
        WaitForStub(_mark, "other mouse click: button up passed")
        Assert.Contains("presenter click: button down swallowed", StubLog(_mark))
        Assert.Contains("other mouse click: button down passed", StubLog(_mark))
        ' Each click logs a button down and a button up. The presenter's two are counted as
        ' dropped and the other mouse's two as passed.
        Assert.Contains("dropped=2, passed=2", _controller.DescribeState())
    End Sub

    <Fact>
    Public Sub LapsedDiversion_IsReasserted()
        StartAndWaitForHaptics()
        ' The mark is taken after start-up, so only a diversion logged after the lapse satisfies
        ' the wait below.
        Dim before = StubLogLength()
        Spotlight("lapse")
        ' The move after the lapse is what lets the controller notice the lapse and divert again.
        Spotlight("move 4 4")
        WaitForStub(before, "control 216 diverted")
        Assert.Contains("HID++ diversion lapsed (1) - re-asserting.", _diagnostics)
    End Sub

    <Fact>
    Public Sub ArmedCalibration_TakesStillDrift_DiscardsAMovingOne()
        StartAndWaitForHaptics()
        ' The measuring window is shorter than the roughly one-second hold that Hold produces.
        _controller.CalibrationSeconds = 0.5
        Hold(1)
        ' One count every 100 ms is about 10 counts per second on X, hence the wide 1 to 20 range.
        ' Y received nothing.
        Assert.InRange(_controller.DriftEstimateX, 1.0, 20.0)
        Assert.Equal(0.0, _controller.DriftEstimateY)

        Dim still = _controller.DriftEstimateX
        ' Eight counts per report means the presenter is moving. That measurement is discarded and
        ' the earlier estimate stays.
        Hold(8)
        Assert.Equal(still, _controller.DriftEstimateX)
        Assert.Contains(_diagnostics, Function(m) m.StartsWith("Sensor drift measured") AndAlso m.EndsWith("X discarded, the presenter was moving"))
    End Sub

    <Fact>
    Public Sub TargetMode_WithoutABoundsProvider_GivesThatScreen()
        StartAndWaitForHaptics()
        ' With no provider, the target mode and device name decide which screen a press reports.
        _controller.BoundsProvider = Nothing
        Dim primary = Screen.PrimaryScreen
        Assert.Equal(primary.Bounds, HoldBounds(TargetScreenMode.Primary, Nothing))
        ' This needs a non-primary screen; First throws if there is none.
        Assert.Equal(Screen.AllScreens.First(Function(s) Not s.Primary).Bounds, HoldBounds(TargetScreenMode.FirstSecondary, Nothing))
        Assert.Equal(primary.Bounds, HoldBounds(TargetScreenMode.SpecificDevice, primary.DeviceName))
    End Sub

    <Fact>
    Public Sub Tilt_AutoKeepsAnUpDownMove_CalibratedTurnsATiltedMoveOntoX()
        StartAndWaitForHaptics()
        ' Auto, the default: a move straight down is not taken as a tilt.
        Spotlight("press")
        Assert.True(Pump(Function() _holds.Count = 1))
        Dim top = _controller.PointerPosition
        For i = 1 To 3
            Spotlight("move 0 20")
        Next
        Assert.True(Pump(Function() _controller.PointerPosition = New Point(top.X, top.Y + 120)), _controller.PointerPosition.ToString())
        Spotlight("release")
        Assert.True(Pump(Function() _holds.Count = 2))
        _holds.Clear()

        ' The next hold is measured for tilt. Moves of (20, 10) give atan(10/20) = 26.6 degrees,
        ' and the mode then switches to Fixed.
        _controller.CalibrateTilt()
        Spotlight("press")
        For i = 1 To 3
            Spotlight("move 20 10")
        Next
        Spotlight("release")
        Assert.True(Pump(Function() _diagnostics.Contains("Tilt measured: 26.6 deg")), String.Join(vbLf, _diagnostics))
        Assert.Equal(TiltMode.Fixed, _controller.TiltCorrection)

        Spotlight("press")
        Assert.True(Pump(Function() _holds.Count = 3))
        Dim start = _controller.PointerPosition
        Spotlight("move 20 10")
        Assert.True(Pump(Function() _controller.PointerPosition <> start))
        ' Once the tilt is removed, the (20, 10) report lies on X: sqrt(500) ≈ 22.36, times
        ' sensitivity 2 ≈ 44.7, rounded to 45, with no change on Y.
        Assert.Equal(New Point(start.X + 45, start.Y), _controller.PointerPosition)
        Spotlight("release")
    End Sub

    <Fact>
    Public Sub LogitechPresentationProcesses_NamesARunningVendorProcess()
        ' A copy of sleep under the vendor's process name runs for 30 seconds. The expected name
        ' carries an .exe suffix.
        Dim vendor = Path.Combine(Path.GetTempPath(), "LogiOptions")
        File.Copy("/bin/sleep", vendor, True)
        Dim running = Process.Start(vendor, "30")
        Try
            Assert.True(Pump(Function() SpotlightController.LogitechPresentationProcesses() = "LogiOptions.exe"))
        Finally
            ' Finally kills and deletes the copy, so the last assertion can expect an empty
            ' string.
            running.Kill()
            running.WaitForExit()
            File.Delete(vendor)
        End Try
        Assert.Equal(String.Empty, SpotlightController.LogitechPresentationProcesses())
    End Sub

    ''' <summary>The bounds that a press reports in the target mode; the hold is released again.</summary>
    Private Function HoldBounds(mode As TargetScreenMode, device As String) As Rectangle
        ' Both settings are set on every call, so an earlier mode or device cannot leak into this
        ' one.
        _controller.TargetMode = mode
        _controller.TargetDeviceName = device
        Spotlight("press")
        Spotlight("release")
        ' Pumps until both the press and the release have been recorded. Entry 0 is the press and
        ' holds its bounds.
        Assert.True(Pump(Function() _holds.Count = 2))
        Dim bounds = _holds(0).Item2
        ' Cleared so the next call can again wait for exactly two entries.
        _holds.Clear()
        Return bounds
    End Function

    ''' <summary>An armed hold with a report of dx every 100 ms for a second.</summary>
    Private Sub Hold(dx As Integer)
        ' Arming before the press makes this hold the one that is measured.
        _controller.ArmCalibration()
        Spotlight("press")
        For i = 1 To 10
            Spotlight("move " & dx & " 0")
            ' The condition never holds, so this just pumps messages for 100 ms between reports.
            Pump(Function() False, 100)
        Next
        Spotlight("release")
        ' Waits for the release entry specifically, since the hold may produce its events late.
        Assert.True(Pump(Function() _holds.Count > 0 AndAlso Not _holds.Last().Item1))
        _holds.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _controller.Dispose()
    End Sub
End Class

''' <summary>Hold detection of a SpotlightHook on its own, without HID++ notifications.</summary>
Public Class HookTests
    Implements IDisposable

    Private ReadOnly _hook As New SpotlightHook()
    Private ReadOnly _holds As New List(Of Boolean)()
    Private ReadOnly _mark As Long = StubLogLength()

    Public Sub New()
        AddHandler _hook.HoldStarted, Sub() _holds.Add(True)
        AddHandler _hook.HoldEnded, Sub() _holds.Add(False)
    End Sub

    <Fact>
    Public Sub MovementTimeout_AMoveStartsTheHold_SilenceEndsIt()
        Dim moves As New List(Of Point)()
        AddHandler _hook.Moved, Sub(s, e) moves.Add(New Point(e.DeltaX, e.DeltaY))
        ' A single move starts the hold, and 200 ms without movement ends it. The elapsed time
        ' must therefore be at least 200 ms and within Pump's 5000 ms limit.
        _hook.ReleaseDelayMs = 200
        _hook.Start()
        Dim clock = Stopwatch.StartNew()
        Spotlight("move 5 -3")
        Assert.True(Pump(Function() _holds.Count = 2))
        Assert.InRange(clock.ElapsedMilliseconds, 200, 5000)
        Assert.Equal({True, False}, _holds)
        Assert.Equal({New Point(5, -3)}, moves)
    End Sub

    <Fact>
    Public Sub HidPattern_PressAndReleaseReportsStartAndEndTheHold()
        ' Holds are detected from report bytes instead of movement timing. The two patterns differ
        ' only in their last byte.
        _hook.DetectionMode = HoldDetectionMode.HidPattern
        _hook.HoldStartPattern = BytePattern.Parse("11 ?? 09 00 00 D8")
        _hook.HoldEndPattern = BytePattern.Parse("11 ?? 09 00 00 00")
        _hook.Start()
        Using hidpp As New HidPlusPlus()
            ' Opens HID++ on the collections the hook enumerates, so the diversion reaches the
            ' same device the hook reads.
            Assert.True(hidpp.Open(_hook.EnumerateCollections(True)))
            ' 9 is the stand-in's index of the reprogrammable controls (0x1B04).
            hidpp.DivertControl(9, _hook.PointerControlId, &H33)
            Try
                WaitForStub(_mark, "control 216 diverted")
                Spotlight("press")
                Assert.True(Pump(Function() _holds.Count = 1))
                ' A move between press and release must not add hold events, so the count stays at
                ' two.
                Spotlight("move 4 4")
                Spotlight("release")
                Assert.True(Pump(Function() _holds.Count = 2))
                Assert.Equal({True, False}, _holds)
            Finally
                ' Finally issues the counterpart call with &H22 even when an assertion above
                ' fails.
                hidpp.DivertControl(9, _hook.PointerControlId, &H22)
            End Try
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _hook.Dispose()
    End Sub
End Class
