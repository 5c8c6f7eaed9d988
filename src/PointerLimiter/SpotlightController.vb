Imports System.Drawing

Public NotInheritable Class SpotlightController
    Implements IDisposable

#Region "Public configuration (can be changed at runtime)"

    Public Property Enabled As Boolean = True

    Public Property TargetMode As TargetScreenMode = TargetScreenMode.AutoSlideShow

    'Needed for TargetMode.SpecificDevice: the exact monitor DeviceName (\\.\DISPLAY1 ...)
    Public Property TargetDeviceName As String

    'Optional external bounds provider (e.g. a presentation window or drawing area).
    'If set, it takes precedence over TargetMode. Returns Nothing when not applicable.
    Public Property BoundsProvider As Func(Of Rectangle?)

    'Margin inward so the spotlight is not clipped by the physical screen edge.
    Public Property InsetPixels As Integer = 0

    Public Property Sensitivity As Double = 1.0

    'Drift compensation. When True, the learned constant drift rate of the
    'sensor is subtracted from every delta, so the spotlight does not wander
    'while the presenter is held still.
    Public Property DriftCompensation As Boolean = True

    'Calibrate the drift with every hold. False = only when armed
    '(see ArmCalibration), the learned drift is kept in between.
    Public Property AutoCalibrateEachHold As Boolean = True
    'How many seconds of samples the calibration at the start of a hold takes.
    Public Property CalibrationSeconds As Double = 1.5
    'Minimum number of samples for a finished calibration.
    Public Property CalibrationMinSamples As Integer = 5


    'Interval of the keepalive timer in ms that re-asserts the button diversion.
    Public Property KeepAliveIntervalMs As Integer = 3000
    'While HID++ is not on: ask the presenter again at most once every X seconds
    '(e.g. it was asleep or switched off at the start).
    Public Property RetryIntervalSeconds As Double = 10.0
    'The full line is written only for the first N lapses, afterwards at most
    'once per LapseForgetSeconds so that a lapsing device does not fill up the log.
    Public Property LapsesLoggedInFull As Integer = 3
    'After how many seconds without a lapse the lapse count starts over.
    Public Property LapseForgetSeconds As Double = 30.0
    'How often at most the presenter button count is reported.
    Public Property ClickReportIntervalSeconds As Double = 5.0

    'Upper limit for a calibrated drift rate. A calibration whose rate is above
    'this can not be real drift - the presenter was moved, so the value is discarded.
    Public Property MaxDriftPerSecond As Double = 150.0
    'Maximum sample amplitude in the calibration window. Real sensor drift
    'delivers only tiny samples; a larger sample means the presenter was moved
    'and the window is discarded.
    Public Property CalibrationMaxSample As Double = 3.0

    ' Device tilt. The presenter is usually held tilted - its sensor
    ' axes are then rotated against the screen, so a straight motion shows up
    ' as "forward plus sideways".
    '
    ' The tilt angle is estimated from the smoothed covariance of the report
    ' deltas: the major axis lies along the motion. A 2x2 eigenvalue problem
    ' gives the angle analytically. The rotation is applied to the net signal
    ' after drift compensation, so tilt and drift do not interfere.
    ' Calibration: the user moves the presenter in a short sweep once.
    Public Property TiltCorrection As TiltMode = TiltMode.Auto
    ' The estimated tilt angle. Read/write so that the
    ' value can be restored from the configuration.
    Public Property TiltAngleDegrees As Double
        Get
            ' Stored in radians; the property converts in both directions.
            Return _tiltRad * 180.0 / Math.PI
        End Get
        Set(value As Double)
            _tiltRad = value * Math.PI / 180.0
        End Set
    End Property

    'Upper limit of the estimated tilt angle (±).
    Public Property TiltMaxDegrees As Double = 35.0
    'Deltas below this amount on both axes do not update the covariance -
    'they carry no information about the direction of motion.
    Public Property TiltMinDelta As Double = 3.0
    'Aging factor of the covariance sums for TiltMode.Auto.
    Public Property TiltAdaptRate As Double = 0.995
    'Minimum anisotropy (lambda1-lambda2)/(lambda1+lambda2) before
    'a tilt is accepted. Without a clear major axis the angle is undefined.
    Public Property TiltMinAnisotropy As Double = 0.35

    ' Movement threshold: net deltas below this value are treated
    ' as sensor noise and set to zero. Value 0 = off.
    Public Property Deadband As Double = 0.0

    ' Show overlay. Off = only the pointer position is tracked,
    ' no window is shown.
    Public Property ShowOverlay As Boolean = True

    ''' <summary>
    ''' True when the spotlight highlight can run at all,
    ''' i.e. the presenter button is HID++ diverted.
    ''' </summary>
    Public ReadOnly Property HidPlusPlusActive As Boolean
        Get
            Return _hidppActive
        End Get
    End Property

    ' How long after releasing the button the next hold continues at the last position.
    Public Property ResumeWindowMs As Integer = 1500

#End Region

    Public Event HoldChanged As HoldChangedEventHandler
    Public Event Diagnostic As DiagnosticEventHandler
    Public Delegate Sub HoldChangedEventHandler(isHolding As Boolean, bounds As Rectangle)
    Public Delegate Sub DiagnosticEventHandler(message As String)

    Private ReadOnly _hook As New SpotlightHook()
    Private _overlay As SpotlightOverlay
    Private _hidpp As HidPlusPlus
    Private _bounds As Rectangle
    Private _posX As Double
    Private _posY As Double
    Private _hasResumePos As Boolean
    Private _clampReported As Boolean

    Private _lastRelease As DateTime = DateTime.MinValue
    Private _hidppActive As Boolean
    Private _lastRetry As DateTime = DateTime.MinValue
    Private _retryCount As Integer
    Private _hapticIndex As Integer
    Private _reprogFeatureIndex As Integer
    Private _lapseCount As Integer
    Private _lastLapse As DateTime = DateTime.MinValue
    Private _lastLapseReport As DateTime = DateTime.MinValue
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI message loop.
    ''' </summary>
    Private ReadOnly _keepAlive As New System.Windows.Forms.Timer()
    'The input blocker owns the click filter.
    Private ReadOnly _blocker As New InputBlocker()
    Private _clickFilter As Boolean = True
    Private _spotlightClicks As Integer
    Private _lastClickReport As DateTime = DateTime.MinValue
    Private _lastOverlayDraw As Double = Double.MinValue
    Private Const OverlayMinIntervalMs As Double = 15.0

    Private _biasX As Double
    Private _biasY As Double
    Private _calibrating As Boolean
    Private _calSamples As Integer
    Private _calSumX As Double
    Private _calSumY As Double
    Private _holdSamples As Integer
    Private _holdSumX As Double
    Private _holdSumY As Double
    Private _holdStartX As Double
    Private _holdStartY As Double
    Private _calMaxX As Double
    Private _calMaxY As Double
    Private _calTime As Double
    Private _calArmed As Boolean

    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private _lastSampleTime As Double
    Private _holdStartTime As Double

    'Tilt compensation: the covariance of the report deltas as
    'smoothed sums (see above). _tiltRad = estimated axis angle of the
    'sensor relative to the screen; each delta is rotated back by it.
    Private _sxx, _syy, _sxy As Double
    Private _tiltRad As Double
    Private _tiltCalibrating As Boolean

    Public Sub New()
        AddHandler _hook.HoldStarted, AddressOf OnHoldStarted
        AddHandler _hook.HoldEnded, AddressOf OnHoldEnded
        AddHandler _hook.Moved, AddressOf OnMoved
        AddHandler _hook.Failure, AddressOf OnHookFailure
        AddHandler _hook.FeatureIndexResolved, AddressOf OnFeatureIndexResolved
        AddHandler _hook.HidPlusPlusLapsed, AddressOf OnHidPlusPlusLapsed
        AddHandler _hook.ButtonReport, AddressOf OnButtonReport
        AddHandler _blocker.Diagnostic, AddressOf OnBlockerDiagnostic
        ' The interval is read only here; changing KeepAliveIntervalMs later does not change the
        ' timer.
        _keepAlive.Interval = KeepAliveIntervalMs
        AddHandler _keepAlive.Tick, AddressOf OnKeepAlive
    End Sub

    Public Sub Start()
        _hook.DetectionMode = HoldDetectionMode.HidPlusPlus
        _hook.Start()
        ' The keepalive starts even when this fails; its ticks drive the retries.
        TryEnableHidPlusPlus()
        _keepAlive.Start()
    End Sub

    ''' <summary>
    ''' Set by the outer shell. Setting True is ineffective as long as HID++ is
    ''' not active – blocking without detection would break the presenter.
    ''' </summary>
    Public Property ClickFilter As Boolean
        Get
            Return _clickFilter
        End Get
        Set(value As Boolean)
            _clickFilter = value
            ApplyClickFilter()
        End Set
    End Property

    ''' <summary>
    ''' True when the click filter is actually installed (HID++ is on).
    ''' </summary>
    Public ReadOnly Property ClickFilterActive As Boolean
        Get
            Return _blocker.IsClickFilterOn
        End Get
    End Property

    Private Sub ApplyClickFilter()
        If _clickFilter AndAlso _hidppActive Then
            _blocker.EnableClickFilter()
        Else
            _blocker.DisableClickFilter()
        End If
    End Sub

    ''' <summary>
    ''' Stops the keepalive, releases the button diversion, stops the hook
    ''' and the click filter and hides the highlight.
    ''' </summary>
    Public Sub [Stop]()
        ' Stopped first so that no tick re-diverts the button after it has been released.
        _keepAlive.Stop()
        RestoreControl()
        _hook.Stop()
        ' Disabled directly, whatever ClickFilter is set to; _clickFilter itself is left
        ' unchanged.
        _blocker.DisableClickFilter()
        StopHighlight()
    End Sub

    'Hand the button back to the device. Otherwise the presenter
    'button stays diverted after the app has stopped.
    Private Sub RestoreControl()
        ' An index of 0 means the diversion was never made, so there is nothing to release.
        If _hidpp IsNot Nothing AndAlso _reprogFeatureIndex > 0 Then
            Try
                _hidpp.DivertControl(CByte(_reprogFeatureIndex), _hook.PointerControlId, &H22, True)
                RaiseEvent Diagnostic("HID++ diversion released - the button works normally again.")
            Catch ex As Exception
                RaiseEvent Diagnostic("Releasing the diversion failed: " & ex.Message)
            End Try
            ' Cleared even when the release throws, so CanHighlight and CanVibrate report false
            ' afterwards.
            _hidppActive = False
        End If
    End Sub

    Private Sub EnsureOverlay()
        If _overlay Is Nothing Then
            _overlay = New SpotlightOverlay()
        End If
    End Sub

    ' The highlight only runs under HID++. Without the diversion the
    ' presenter's click would reach the running presentation.
    Private ReadOnly Property CanHighlight As Boolean
        Get
            Return _hidppActive
        End Get
    End Property

    Private Sub OnHoldStarted(sender As Object, e As EventArgs)
        Dim res As Rectangle? = ResolveBounds()
        ' Stays Rectangle.Empty when no target was resolved. That empty rectangle is what
        ' HoldChanged(True, ...) reports, and _bounds keeps its previous value.
        Dim bounds As Rectangle = Rectangle.Empty
        If res.HasValue Then
            bounds = res.Value
            If InsetPixels > 0 Then
                ' A negative inflate shrinks every side. An inset of 10 turns 1920x1080 at (0, 0)
                ' into 1900x1060 at (10, 10).
                bounds.Inflate(-InsetPixels, -InsetPixels)
            End If
            _bounds = bounds
        End If

        ' Always report "button pressed" – independent of
        ' whether the spotlight can be shown.
        RaiseEvent HoldChanged(True, bounds)

        If Not res.HasValue Then
            RaiseEvent Diagnostic("Target monitor could not be determined - no overlay.")
            Return
        End If

        ' HoldChanged has already been raised at this point, so listeners see the press even when
        ' nothing is highlighted.
        If Not Enabled OrElse Not CanHighlight Then Return

        Try
            ' Calibration is set up before the position and the timestamps. Resetting
            ' _lastSampleTime here keeps the first dt of the hold from spanning the time since the
            ' previous hold.
            BeginCalibration()
            SetStartPosition()
            _lastSampleTime = _clock.Elapsed.TotalSeconds
            _holdStartTime = _lastSampleTime
            _holdSamples = 0
            _holdSumX = 0
            _holdSumY = 0
            _holdStartX = _posX
            _holdStartY = _posY

            If ShowOverlay Then
                EnsureOverlay()
                ' Starting the throttle at show time delays the first MoveTo by at least
                ' OverlayMinIntervalMs after ShowOn.
                _lastOverlayDraw = _clock.Elapsed.TotalMilliseconds
                _overlay.ShowOn(_bounds, PointerPosition)

                ' the overlay must cover exactly the target area.
                ' Compares position and size exactly.
                If Not _overlay.Bounds.Equals(_bounds) Then
                    RaiseEvent Diagnostic(String.Format(
                        "WARNING: overlay is {0} but the target area is {1}", _overlay.Bounds, _bounds))
                End If
            End If

            ' Allows one clamp message per hold.
            _clampReported = False
            RaiseEvent Diagnostic(DescribeState())
        Catch ex As Exception
            RaiseEvent Diagnostic("Error while starting the highlight: " & ex.GetType().Name & " – " & ex.Message)
        End Try
    End Sub

    Private Sub OnHoldEnded(sender As Object, e As EventArgs)
        ' Report the release immediately, as soon as the button is released.
        RaiseEvent HoldChanged(False, _bounds)
        Try
            ' Set before StopHighlight; SetStartPosition uses it together with _lastRelease to
            ' decide whether to resume.
            _hasResumePos = True
            _lastRelease = DateTime.UtcNow
            StopHighlight()
        Catch ex As Exception
            RaiseEvent Diagnostic("Error while stopping the highlight: " & ex.GetType().Name & " – " & ex.Message)
        End Try
    End Sub

    Public Sub HideHighlight()
        StopHighlight()
    End Sub

    Private Sub ReportHoldStats()
        ' If a tilt calibration was running during the hold, finish it now -
        ' ReportHoldStats is the common sink of every exit path.
        If _tiltCalibrating Then
            _tiltCalibrating = False
            ' On failure _tiltRad stays at the 0 set by CalibrateTilt, and the mode stays Fixed.
            If UpdateTiltEstimate() Then
                RaiseEvent Diagnostic(
                    "Tilt measured: " & TiltAngleDegrees.ToString("0.0") & " deg")
            Else
                RaiseEvent Diagnostic(
                    "Tilt could not be measured - sweep further sideways.")
            End If
        End If

        ' Hold summary: actually arrived rate vs. drift estimate, tilt angle and travel.
        If _holdSamples <= 0 Then Return
        ' The divisions below floor the duration at 1 ms to avoid dividing by zero.
        Dim dur As Double = _clock.Elapsed.TotalSeconds - _holdStartTime
        RaiseEvent Diagnostic(String.Format(
            "Hold: {0} samples in {9} s ({7} of them zero), actual rate {1}/{2} px/s, " &
            "measured drift {3}/{4} px/s, tilt {8} deg, travel {5}/{6} px",
            _holdSamples,
            (_holdSumX / Math.Max(0.001, dur)).ToString("0.0"),
            (_holdSumY / Math.Max(0.001, dur)).ToString("0.0"),
            _biasX.ToString("0.0"), _biasY.ToString("0.0"),
            CInt(_posX - _holdStartX), CInt(_posY - _holdStartY),
            _hook.ZeroReports,
            TiltAngleDegrees.ToString("0.0"),
            dur.ToString("0.0")))
    End Sub

    Private Sub StopHighlight()
        ReportHoldStats()
        If _overlay IsNot Nothing Then
            _overlay.HideOverlay()
        End If
        RaiseEvent Diagnostic(DescribeState())
    End Sub

    Private Sub OnMoved(sender As Object, e As SpotlightMoveEventArgs)
        ' _bounds is empty until the first hold resolves a target. A later failed resolve leaves
        ' the previous area in place.
        If Not Enabled OrElse _bounds.Width <= 0 OrElse _bounds.Height <= 0 Then Return

        Dim now As Double = _clock.Elapsed.TotalSeconds
        Dim dt As Double = now - _lastSampleTime
        _lastSampleTime = now
        If dt < 0 Then dt = 0
        ' A gap between reports counts as at most 0.2 s of drift. With a 50 px/s bias and a 1 s
        ' gap, 10 px are subtracted instead of 50.
        If dt > 0.2 Then dt = 0.2

        Dim dx As Double = e.DeltaX
        Dim dy As Double = e.DeltaY

        ' Count every delta during the hold (zeros included).
        _holdSamples += 1
        ' These are the raw deltas before drift, deadband and tilt, so the hold summary shows the
        ' uncompensated rate.
        _holdSumX += e.DeltaX
        _holdSumY += e.DeltaY

        If DriftCompensation Then
            If _calibrating Then
                'Sum the samples and the elapsed time - the drift rate
                '  comes from actual samples + elapsed time.
                _calSumX += dx
                _calSumY += dy
                _calTime += dt
                _calMaxX = Math.Max(_calMaxX, Math.Abs(dx))
                _calMaxY = Math.Max(_calMaxY, Math.Abs(dy))
                _calSamples += 1
                ' Both limits must be met. Because dt is capped at 0.2 s, the default 1.5 s needs
                ' at least 8 reports even when reports arrive slowly.
                If _calTime >= CalibrationSeconds AndAlso _calSamples >= CalibrationMinSamples Then
                    FinishCalibration()
                End If
                ' While calibrating, the position, the tilt sums and the overlay are not updated.
                ' The spotlight stays at its start position until calibration finishes.
                Return
            End If
            'Drift compensation: subtract the learned per-second drift rate of the
            '  sensor from each delta.
            dx -= _biasX * dt
            dy -= _biasY * dt
            ' Smaller net deltas are considered sensor noise
            '  and rounded to zero.
            If Math.Abs(dx) < Deadband Then dx = 0
            If Math.Abs(dy) < Deadband Then dy = 0
        End If

        If TiltCorrection <> TiltMode.Off Then
            ' Adapt the tilt angle only on net deltas (after drift
            ' compensation).
            If TiltCorrection = TiltMode.Auto OrElse _tiltCalibrating Then
                ' Tilt sums are built from deltas after drift and deadband, so drift does not bias
                ' the angle.
                AccumulateTilt(dx, dy)
                If TiltCorrection = TiltMode.Auto Then UpdateTiltEstimate()
            End If
            If _tiltRad <> 0 Then
                ' rotate the net delta back by the estimated tilt angle.
                Dim c As Double = Math.Cos(_tiltRad)
                Dim s As Double = Math.Sin(_tiltRad)
                ' Rotates the net delta by minus the estimated tilt. With a tilt of 30 degrees, a
                ' raw delta of (10, 0) becomes about (8.66, -5).
                Dim rdx As Double = dx * c + dy * s
                Dim rdy As Double = -dx * s + dy * c
                dx = rdx
                dy = rdy
            End If
        End If

        _posX += dx * Sensitivity
        _posY += dy * Sensitivity

        Dim clamped As Boolean = False

        ' Rectangle.Right and Bottom are exclusive, so the pointer stays within Left..Right-1.
        ' Width 1920 from 0 gives 0..1919.
        If _posX < _bounds.Left Then
            _posX = _bounds.Left
            clamped = True
        End If
        If _posX > _bounds.Right - 1 Then
            _posX = _bounds.Right - 1
            clamped = True
        End If
        If _posY < _bounds.Top Then
            _posY = _bounds.Top
            clamped = True
        End If
        If _posY > _bounds.Bottom - 1 Then
            _posY = _bounds.Bottom - 1
            clamped = True
        End If

        If clamped AndAlso Not _clampReported Then
            _clampReported = True
            RaiseEvent Diagnostic(String.Format("first clamp to edge, pointer={0}, overlay={1}",
                PointerPosition,
                If(_overlay Is Nothing, "—", _overlay.Bounds.ToString())))
        End If

        If ShowOverlay AndAlso _overlay IsNot Nothing AndAlso _overlay.Visible Then
            Dim nowMs As Double = _clock.Elapsed.TotalMilliseconds
            ' Overlay moves are limited to one per 15 ms, about 66 per second. The position itself
            ' is still updated on every report.
            If nowMs - _lastOverlayDraw >= OverlayMinIntervalMs Then
                _lastOverlayDraw = nowMs
                _overlay.MoveTo(PointerPosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the smoothed covariance sums of the report deltas.
    ''' Deltas below TiltMinDelta on both axes are ignored; older
    ''' values decay by TiltAdaptRate.
    ''' </summary>
    Private Sub AccumulateTilt(ByVal dx As Double, ByVal dy As Double)
        ' A delta is skipped only when both axes are small; one large axis is enough to update the
        ' sums.
        If Math.Abs(dx) < TiltMinDelta AndAlso Math.Abs(dy) < TiltMinDelta Then Return
        ' With the default 0.995, the weight of an old delta halves after about 138 accepted
        ' deltas.
        Dim k As Double = TiltAdaptRate
        _sxx = _sxx * k + dx * dx
        _syy = _syy * k + dy * dy
        _sxy = _sxy * k + dx * dy
    End Sub

    ''' <summary>
    ''' Determines the tilt angle from the covariance and accepts it.
    ''' The angle of the major axis is normalized to ±90 deg, taken from the
    ''' nearer screen axis (±45 deg) and limited to ±TiltMaxDegrees.
    ''' Returns False if there is too little data
    ''' or the anisotropy is not clear enough - the old angle then remains.
    ''' </summary>
    Private Function UpdateTiltEstimate() As Boolean
        Dim tr As Double = _sxx + _syy
        ' Too little spread to trust an angle. Without decay, 500 is about 20 deltas of 5 px on
        ' one axis.
        If tr < 500 Then Return False
        Dim lambdaDiff As Double = Math.Sqrt((_sxx - _syy) * (_sxx - _syy) + 4.0 * _sxy * _sxy)
        ' The square root equals lambda1 - lambda2 and tr equals lambda1 + lambda2. Motion purely
        ' along x gives a ratio of 1; an even spread in all directions gives 0, and no angle is
        ' taken.
        If lambdaDiff / tr < TiltMinAnisotropy Then Return False
        ' Gives the major-axis angle of the covariance. Atan2 returns values in (-pi, pi], so half
        ' of it lies in (-pi/2, pi/2].
        Dim angle As Double = 0.5 * Math.Atan2(2.0 * _sxy, _sxx - _syy)
        If angle > Math.PI / 2.0 Then angle -= Math.PI
        If angle < -Math.PI / 2.0 Then angle += Math.PI
        ' Motion mostly up and down has its major axis near ±90 deg; its tilt is the angle from
        ' the vertical axis.
        If angle > Math.PI / 4.0 Then angle -= Math.PI / 2.0
        If angle < -Math.PI / 4.0 Then angle += Math.PI / 2.0
        Dim maxRad As Double = TiltMaxDegrees * Math.PI / 180.0
        ' Limited to plus or minus TiltMaxDegrees, 35 degrees by default.
        If angle > maxRad Then angle = maxRad
        If angle < -maxRad Then angle = -maxRad
        _tiltRad = angle
        Return True
    End Function

    ''' <summary>
    ''' Starts the device tilt calibration manually: the covariance is reset,
    ''' the next hold measures the angle, which is then kept (Fixed).
    ''' The user is asked to move the presenter in a short sweep.
    ''' </summary>
    Public Sub CalibrateTilt()
        _sxx = 0
        _syy = 0
        _sxy = 0
        _tiltRad = 0
        _tiltCalibrating = True
        ' Fixed stops adaptation in OnMoved. The sums gather only while _tiltCalibrating is set,
        ' and the angle is computed once in ReportHoldStats. Until then _tiltRad is 0, so the
        ' calibrating hold is not rotated.
        TiltCorrection = TiltMode.Fixed
    End Sub

    ''' <summary>
    ''' Drift compensation: during the first CalibrationSeconds of a
    ''' hold all delta samples are summed. The drift rate per second is the sum
    ''' divided by the elapsed time (not by a fixed number of samples, as
    ''' reports may be lost) and is subtracted from later deltas (see OnMoved).
    ''' </summary>
    Private Sub BeginCalibration()
        ' calibrate only with every hold or when armed.
        If Not AutoCalibrateEachHold AndAlso Not _calArmed Then
            ' No calibration this hold: the previously learned bias stays in use from the first
            ' report.
            _calibrating = False
            Return
        End If
        _calibrating = True
        _calSamples = 0
        _calSumX = 0
        _calSumY = 0
        _calMaxX = 0
        _calMaxY = 0
        _calTime = 0
    End Sub

    Private Sub FinishCalibration()
        _calibrating = False
        ' The arm is cleared even when the result is discarded, so a rejected calibration does not
        ' repeat on the next hold unless armed again.
        _calArmed = False
        ' With no samples or no elapsed time, both biases keep their previous values.
        If _calSamples <= 0 OrElse _calTime <= 0.0001 Then Return
        'Actual per-second rate from real samples + elapsed time.
        ' Judge per coordinate whether the calibration was clean: a rate
        ' above MaxDriftPerSecond or a sample above CalibrationMaxSample means the
        ' presenter was moved during calibration; that coordinate keeps its old bias.
        Dim vx As Double = _calSumX / _calTime
        Dim vy As Double = _calSumY / _calTime
        ' An axis is kept only if both its average rate and its largest single sample are small. A
        ' sum of 30 px in 1.5 s gives 20 px/s and is accepted; a single sample of 4 px discards
        ' that axis.
        Dim cleanX As Boolean = Math.Abs(vx) <= MaxDriftPerSecond AndAlso _calMaxX <= CalibrationMaxSample
        Dim cleanY As Boolean = Math.Abs(vy) <= MaxDriftPerSecond AndAlso _calMaxY <= CalibrationMaxSample
        If cleanX Then _biasX = vx
        If cleanY Then _biasY = vy
        RaiseEvent Diagnostic(String.Format(
            "Sensor drift measured: {0}/{1} px/s " &
            "(from {2} samples in {6} s, max {3}/{4}){5}",
            vx.ToString("0.0"), vy.ToString("0.0"), _calSamples,
            _calMaxX.ToString("0"), _calMaxY.ToString("0"),
            If(cleanX AndAlso cleanY, "",
               " - " & If(cleanX, "", "X ") & If(cleanY, "", "Y ") &
               "discarded, the presenter was moving"),
            _calTime.ToString("0.00")))
    End Sub

    Private Sub SetStartPosition()
        Dim [resume] As Boolean = False
        ' Resume window: if the presenter pressed again within
        '  ResumeWindowMs we continue where we left off.
        If _hasResumePos AndAlso ResumeWindowMs > 0 Then
            Dim since As Double = (DateTime.UtcNow - _lastRelease).TotalMilliseconds
            ' since >= 0 rejects a wall clock that moved backwards. The old position must also lie
            ' inside the current bounds; if the target area changed, the spotlight starts at the
            ' centre.
            If since >= 0 AndAlso since <= ResumeWindowMs AndAlso
               _posX >= _bounds.Left AndAlso _posX < _bounds.Right AndAlso
               _posY >= _bounds.Top AndAlso _posY < _bounds.Bottom Then
                [resume] = True
            End If
        End If
        If Not [resume] Then
            ' For example, bounds (1920, 0, 1920, 1080) give a start point of (2880, 540).
            _posX = _bounds.Left + (_bounds.Width / 2)
            _posY = _bounds.Top + (_bounds.Height / 2)
        End If
    End Sub

    Private Sub TryEnableHidPlusPlus()
        Try
            ' A Start after Stop, or a second Start, closes the device opened before.
            If _hidpp IsNot Nothing Then
                RemoveHandler _hidpp.Diagnostic, AddressOf OnHidppDiagnostic
                _hidpp.Dispose()
            End If
            _hidpp = New HidPlusPlus()
            AddHandler _hidpp.Diagnostic, AddressOf OnHidppDiagnostic
            If Not _hidpp.Open(_hook.EnumerateCollections(True)) Then
                Try
                    _hidpp.Dispose()
                Catch
                End Try
                ' Setting this to Nothing is what makes RetryHidPlusPlus run TryEnableHidPlusPlus
                ' again.
                _hidpp = Nothing
                RaiseEvent Diagnostic("HID++ unavailable - highlighting stays off.")
                Return
            End If

            ' Ask for the index of feature 0x1B04 (reprogrammable controls);
            '  the answer arrives through FeatureIndexResolved.
            _hook.PendingFeature = &H1B04
            _hidpp.InitReceiver()
            _hidpp.Ping(False)
            _hidpp.GetFeatureIndex(&H1B04, False)
        Catch ex As Exception
            RaiseEvent Diagnostic("HID++ start failed: " & ex.Message)
        End Try
    End Sub

    Private Sub OnFeatureIndexResolved(featureCode As UShort, featureIndex As Integer)
        ' Replies for 0x1A00 and 0x19B0 belong to the haptics lookup. Every other code is handled
        ' as the 0x1B04 reply.
        If featureCode = &H1A00 Then
            OnHapticIndexResolved(featureIndex)
            Return
        End If
        If featureCode = &H19B0 Then
            ' 0x19B0 is the newer haptics feature - its calls are untested
            '  on real hardware, so it is only reported, not driven.
            If featureIndex > 0 Then
                RaiseEvent Diagnostic(
                    "Haptics: this device has the newer feature 0x19B0 at index " &
                    featureIndex.ToString() & " - not driven yet (untested hardware).")
            Else
                RaiseEvent Diagnostic(
                    "Haptics: neither 0x1A00 nor 0x19B0 - this device cannot vibrate.")
            End If
            Return
        End If
        Try
            If featureIndex <= 0 OrElse _hidpp Is Nothing Then
                RaiseEvent Diagnostic(
                    "HID++: feature 0x1B04 not supported. Highlighting stays off - " &
                    "without the diversion the presenter would move the cursor and its " &
                    "click would reach the presentation.")
                Return
            End If
            ' Divert BEFORE enabling the highlight: without the diversion
            ' the mouse moves and the click goes to the presentation.
            _hidpp.DivertControl(CByte(featureIndex), _hook.PointerControlId, &H33, False)
            _reprogFeatureIndex = featureIndex
            _lapseCount = 0

            _hook.DetectionMode = HoldDetectionMode.HidPlusPlus
            _hidppActive = True
            ' From now on, drift is calibrated only after ArmCalibration; the learned bias is kept
            ' between holds.
            AutoCalibrateEachHold = False
            ' A ClickFilter = True set before HID++ came on takes effect here.
            ApplyClickFilter()
            RaiseEvent Diagnostic("HID++ on: the device reports the hold, the cursor is not moved.")

            ' afterwards ask for the feature index for vibration.
            _hook.PendingFeature = &H1A00
            _hidpp.GetFeatureIndex(&H1A00, False)
        Catch ex As Exception
            RaiseEvent Diagnostic("HID++ diversion failed: " & ex.Message)
        End Try
    End Sub

    Private Sub OnHapticIndexResolved(featureIndex As Integer)
        ' A negative index is stored as 0, which keeps CanVibrate false.
        _hapticIndex = Math.Max(0, featureIndex)
        If _hapticIndex > 0 Then
            RaiseEvent Diagnostic(
                "Haptics: feature 0x1A00 at index " & _hapticIndex.ToString() &
                " - the presenter can be vibrated.")
            Return
        End If
        RaiseEvent Diagnostic("Haptics: no 0x1A00 - asking for 0x19B0 instead.")
        Try
            _hook.PendingFeature = &H19B0
            _hidpp.GetFeatureIndex(&H19B0, False)
        Catch ex As Exception
            RaiseEvent Diagnostic("Haptics: 0x19B0 query failed: " & ex.Message)
        End Try
    End Sub

    Public Sub RetryHidPlusPlus()
        If _hidppActive Then Return
        Dim now As DateTime = DateTime.UtcNow
        ' _lastRetry starts at DateTime.MinValue, so the first call goes through immediately.
        If (now - _lastRetry).TotalSeconds < RetryIntervalSeconds Then Return
        _lastRetry = now
        _retryCount += 1
        ' the first attempt and afterwards every 20th attempt explain themselves –
        ' in between it stays silent so it does not flood the log.
        Dim verbose As Boolean = (_retryCount = 1 OrElse _retryCount Mod 20 = 0)
        If verbose Then
            RaiseEvent Diagnostic(
                "HID++ is not on (attempt " & _retryCount.ToString() &
                ") - asking the presenter again. Usually it was asleep or switched " &
                "off when the app started.")
        End If
        Try
            ' A failed Open left _hidpp as Nothing, so the whole start sequence runs again.
            If _hidpp Is Nothing Then
                TryEnableHidPlusPlus()
                Return
            End If
            _hook.PendingFeature = &H1B04
            _hidpp.Ping(Not verbose)
            _hidpp.GetFeatureIndex(&H1B04, Not verbose)
        Catch ex As Exception
            If verbose Then
                RaiseEvent Diagnostic("HID++ retry failed: " & ex.Message)
            End If
        End Try
    End Sub

    ' ---- public haptics API (fire-and-forget) ----
    Public ReadOnly Property CanVibrate As Boolean
        Get
            ' Vibration needs the haptics index, an open device and an active diversion.
            Return _hapticIndex > 0 AndAlso _hidpp IsNot Nothing AndAlso _hidppActive
        End Get
    End Property

    Public Function Vibrate(Optional length As Byte = 5,
                            Optional intensity As Byte = 255) As Boolean
        If Not CanVibrate Then
            RaiseEvent Diagnostic("Vibrate ignored: no haptics on this device (or HID++ is off).")
            Return False
        End If
        Try
            _hidpp.Vibrate(CByte(_hapticIndex), length, intensity)
            Return True
        Catch ex As Exception
            RaiseEvent Diagnostic("Vibrate failed: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub OnHidPlusPlusLapsed()
        If Not _hidppActive OrElse _reprogFeatureIndex <= 0 OrElse _hidpp Is Nothing Then Return
        Dim now As DateTime = DateTime.UtcNow
        ' Lapses more than LapseForgetSeconds apart restart the count. With the defaults, three
        ' full lines are written, then at most one line per 30 s.
        If (now - _lastLapse).TotalSeconds > LapseForgetSeconds Then
            _lapseCount = 0
            _lastLapseReport = DateTime.MinValue
        End If
        _lastLapse = now
        _lapseCount += 1
        Try
            ' The diversion is re-asserted on every lapse; only the logging is throttled.
            _hidpp.DivertControl(CByte(_reprogFeatureIndex), _hook.PointerControlId, &H33, False)
            If _lapseCount <= LapsesLoggedInFull Then
                RaiseEvent Diagnostic("HID++ diversion lapsed (" & _lapseCount & ") - re-asserting.")
                _lastLapseReport = now
            ElseIf (now - _lastLapseReport).TotalSeconds >= LapseForgetSeconds Then
                ' keeps lapsing: log at most once per LapseForgetSeconds.
                _lastLapseReport = now
                RaiseEvent Diagnostic(
                    "HID++ diversion keeps lapsing (" & _lapseCount &
                    " in a row) - re-asserting. Is the Logitech software running?")
            End If
        Catch ex As Exception
            RaiseEvent Diagnostic("HID++ re-assert failed: " & ex.Message)
        End Try
    End Sub

    Private Sub OnKeepAlive(sender As Object, e As EventArgs)
        If Not _hidppActive Then
            RetryHidPlusPlus()
            Return
        End If
        ' No re-assert is sent while the button is held.
        If _reprogFeatureIndex <= 0 OrElse _hidpp Is Nothing OrElse _hook.IsHolding Then Return
        Try
            _hidpp.DivertControl(CByte(_reprogFeatureIndex), _hook.PointerControlId, &H33, True)
        Catch
        End Try
    End Sub

    Private Sub OnButtonReport(fromSpotlight As Boolean, transitions As Integer)
        If transitions <= 0 Then Return
        ' report the source of every transition to the blocker.
        For n As Integer = 1 To transitions
            _blocker.ReportButtonSource(fromSpotlight)
        Next
        If Not fromSpotlight Then Return
        _spotlightClicks += transitions
        Dim now As DateTime = DateTime.UtcNow
        ' The first report is written at once; the count is cumulative since start.
        If (now - _lastClickReport).TotalSeconds >= ClickReportIntervalSeconds Then
            _lastClickReport = now
            RaiseEvent Diagnostic(
                "Presenter button: " & _spotlightClicks.ToString() &
                " events, the filter is dropping them. (The device sends them even " &
                "with a live diversion - that covers movement, not the button.)")
        End If
    End Sub

    Private Sub OnBlockerDiagnostic(message As String)
        RaiseEvent Diagnostic(message)
    End Sub

    Private Sub OnHidppDiagnostic(message As String)
        RaiseEvent Diagnostic(message)
    End Sub

    Private Sub OnHookFailure(message As String)
        RaiseEvent Diagnostic("Hook: " & message)
    End Sub

    ''' <summary> Target area: the external provider first, then by TargetMode
    '''           (slide show window, first secondary screen, a specific device),
    '''           otherwise the primary screen. </summary>
    Private Function ResolveBounds() As Rectangle?
        ' A provider that returns Nothing falls through to TargetMode.
        If BoundsProvider IsNot Nothing Then
            Dim fromProvider As Rectangle? = BoundsProvider.Invoke()
            If fromProvider.HasValue Then Return fromProvider
        End If

        Select Case TargetMode
            Case TargetScreenMode.AutoSlideShow
                Dim hwnd As IntPtr = MonitorHelper.FindSlideShowWindow()
                If hwnd <> IntPtr.Zero Then
                    Dim bounds As Rectangle? = MonitorHelper.GetBoundsForWindow(hwnd)
                    If bounds.HasValue Then Return bounds
                End If
                ' If there is no secondary screen this is Nothing, and OnHoldStarted then shows no
                ' overlay.
                Return MonitorHelper.GetFirstSecondaryBounds()
            Case TargetScreenMode.FirstSecondary
                Return MonitorHelper.GetFirstSecondaryBounds()
            Case TargetScreenMode.SpecificDevice
                Dim bounds As Rectangle? = MonitorHelper.GetBoundsByDeviceName(TargetDeviceName)
                If bounds.HasValue Then Return bounds
                Return MonitorHelper.GetFirstSecondaryBounds()
            ' Any other mode uses the primary screen; Nothing if none is marked primary.
            Case Else
                For Each monitor In MonitorHelper.GetMonitors()
                    If monitor.IsPrimary Then Return monitor.Bounds
                Next
                Return Nothing
        End Select
    End Function

    Public Sub CalibrateDrift(Optional durationMs As Integer = 0)
        ' Must not block the UI - only resets the drift estimate.
        ResetDrift()
    End Sub

    ''' <summary>
    ''' Calibrate again on the next hold.
    ''' </summary>
    Public Sub ArmCalibration()
        _calArmed = True
    End Sub

    Public Sub SetDrift(x As Double, y As Double)
        ' Units are px/s, the same as the calibrated bias.
        _biasX = x
        _biasY = y
    End Sub

    ''' <summary> Resets the drift estimate and the tilt estimate. </summary>
    Public Sub ResetDrift()
        ' Also clears the tilt sums and angle, but leaves TiltCorrection and a pending tilt
        ' calibration unchanged.
        _biasX = 0
        _biasY = 0
        _sxx = 0
        _syy = 0
        _sxy = 0
        _tiltRad = 0
        _calibrating = False
        _calSamples = 0
        _calSumX = 0
        _calSumY = 0
    End Sub

    Public Function DescribeState() As String
        Return "HID++=" & If(_hidppActive, "YES", "no") &
               ", presenterClicks=" & _spotlightClicks.ToString() &
               ", " & _blocker.DescribeState() &
               ", holding=" & If(_hook.IsHolding, "YES", "no") &
               ", drift=" & _biasX.ToString("0.00") & "/" & _biasY.ToString("0.00") &
               ", pointer=" & PointerPosition.X & "," & PointerPosition.Y &
               ", overlay=" & If(_overlay IsNot Nothing AndAlso _overlay.Visible, "shown", "hidden")
    End Function

    Public ReadOnly Property Hook As SpotlightHook
        Get
            Return _hook
        End Get
    End Property

    Public ReadOnly Property Overlay As SpotlightOverlay
        Get
            ' Creates the overlay even when ShowOverlay is False.
            EnsureOverlay()
            Return _overlay
        End Get
    End Property

    Public ReadOnly Property PointerPosition As Point
        Get
            ' CInt rounds halves to even: 2.5 becomes 2 and 3.5 becomes 4.
            Return New Point(CInt(_posX), CInt(_posY))
        End Get
    End Property

    Public ReadOnly Property DriftEstimateX As Double
        Get
            Return _biasX
        End Get
    End Property

    Public ReadOnly Property DriftEstimateY As Double
        Get
            Return _biasY
        End Get
    End Property

    Public Shared Function LogitechPresentationProcesses() As String
        Dim known() As String = {"LogiPresentation", "LogiPresentationMgr",
                                "LogiOptionsMgr", "LogiOptions"}
        Dim found As New List(Of String)()
        For Each n In known
            Try
                ' A lookup error for one name is ignored and the remaining names are still
                ' checked.
                If Process.GetProcessesByName(n).Length > 0 Then found.Add(n & ".exe")
            Catch
            End Try
        Next
        ' An empty result means none of the listed processes is running.
        If found.Count = 0 Then Return String.Empty
        Return String.Join(", ", found.ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            RemoveHandler _hook.HoldStarted, AddressOf OnHoldStarted
            RemoveHandler _hook.HoldEnded, AddressOf OnHoldEnded
            RemoveHandler _hook.Moved, AddressOf OnMoved
            RemoveHandler _hook.Failure, AddressOf OnHookFailure
            RemoveHandler _hook.FeatureIndexResolved, AddressOf OnFeatureIndexResolved
            RemoveHandler _hook.HidPlusPlusLapsed, AddressOf OnHidPlusPlusLapsed
            RemoveHandler _hook.ButtonReport, AddressOf OnButtonReport
            RemoveHandler _blocker.Diagnostic, AddressOf OnBlockerDiagnostic
            RemoveHandler _keepAlive.Tick, AddressOf OnKeepAlive
        Catch
        End Try
        ' Runs after the handlers are removed and before _hidpp is disposed, because the release
        ' needs the open device.
        RestoreControl()
        If _hidpp IsNot Nothing Then
            Try
                RemoveHandler _hidpp.Diagnostic, AddressOf OnHidppDiagnostic
            Catch
            End Try
            _hidpp.Dispose()
            _hidpp = Nothing
        End If
        _keepAlive.Stop()
        _keepAlive.Dispose()
        _hook.Dispose()
        _blocker.Dispose()
        If _overlay IsNot Nothing Then
            _overlay.Dispose()
            _overlay = Nothing
        End If
    End Sub

End Class
