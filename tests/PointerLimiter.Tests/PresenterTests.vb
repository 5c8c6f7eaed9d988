''' <summary>
''' The presenter jobs through SpotlightController, joined as TrayApp joins it, on the simulated
''' presenter of stubs/win32; the test thread pumps the messages.
''' </summary>
Public Class PresenterTests
    Implements IDisposable

    Private ReadOnly _controller As New SpotlightController()
    Private ReadOnly _diagnostics As New List(Of String)()
    Private ReadOnly _holds As New List(Of Tuple(Of Boolean, Rectangle))()
    Private ReadOnly _bounds As Rectangle = DisplayCatalog.DefaultDisplay().Bounds
    Private ReadOnly _mark As Long = StubLogLength()

    Public Sub New()
        ' As TrayApp.StartController and ApplySettings do.
        AddHandler _controller.Diagnostic, Sub(m) _diagnostics.Add(m)
        AddHandler _controller.HoldChanged, Sub(holding, bounds) _holds.Add(Tuple.Create(holding, bounds))
        _controller.BoundsProvider = Function() CType(DisplayCatalog.DefaultDisplay().Bounds, Rectangle?)
        _controller.Sensitivity = 2.0
        _controller.ClickFilter = True
        _controller.SetDrift(0, 0)
        _controller.AutoCalibrateEachHold = False
    End Sub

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
        Dim centre = New Point(_bounds.Left + _bounds.Width \ 2, _bounds.Top + _bounds.Height \ 2)

        For i = 1 To 3
            Spotlight("move 10 0")
        Next
        Assert.True(Pump(Function() _controller.PointerPosition = New Point(centre.X + 60, centre.Y)), _controller.PointerPosition.ToString())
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
        Assert.Contains("dropped=2, passed=2", _controller.DescribeState())
    End Sub

    <Fact>
    Public Sub LapsedDiversion_IsReasserted()
        StartAndWaitForHaptics()
        Dim before = StubLogLength()
        Spotlight("lapse")
        Spotlight("move 4 4")
        WaitForStub(before, "control 216 diverted")
        Assert.Contains("HID++ diversion lapsed (1) - re-asserting.", _diagnostics)
    End Sub

    <Fact>
    Public Sub ArmedCalibration_TakesStillDrift_DiscardsAMovingOne()
        StartAndWaitForHaptics()
        _controller.CalibrationSeconds = 0.5
        Hold(1)
        Assert.InRange(_controller.DriftEstimateX, 1.0, 20.0)
        Assert.Equal(0.0, _controller.DriftEstimateY)

        Dim still = _controller.DriftEstimateX
        Hold(8)
        Assert.Equal(still, _controller.DriftEstimateX)
        Assert.Contains(_diagnostics, Function(m) m.StartsWith("Sensor drift measured") AndAlso m.EndsWith("X discarded, the presenter was moving"))
    End Sub

    ''' <summary>An armed hold with a report of dx every 100 ms for a second.</summary>
    Private Sub Hold(dx As Integer)
        _controller.ArmCalibration()
        Spotlight("press")
        For i = 1 To 10
            Spotlight("move " & dx & " 0")
            Pump(Function() False, 100)
        Next
        Spotlight("release")
        Assert.True(Pump(Function() _holds.Count > 0 AndAlso Not _holds.Last().Item1))
        _holds.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _controller.Dispose()
    End Sub
End Class
