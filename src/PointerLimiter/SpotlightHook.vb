Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Watches mouse and vendor-page HID input of the Spotlight device through Raw Input
''' on a message-only window and detects when the pointer hold starts and ends.
''' </summary>
Public NotInheritable Class SpotlightHook
    Implements IDisposable

    Private Const TIMER_RELEASE As Integer = 1
    Private Const TIMER_SAFETY As Integer = 2

    ''' <summary>Size of a RAWINPUTHEADER: 2×DWORD + 2×HANDLE (pointer-sized).</summary>
    Private ReadOnly _headerSize As UInteger = CUInt(8 + 2 * IntPtr.Size)

    Private ReadOnly _deviceNames As New Dictionary(Of IntPtr, String)
    Private ReadOnly _isTarget As New Dictionary(Of IntPtr, Boolean)

    Private _window As MessageOnlyWindow
    ''' <summary>The vendor-page collections that RegisterDiscoveredVendorPages registered; Stop removes them.</summary>
    Private _vendorPages As New List(Of RAWINPUTDEVICE)
    Private _running As Boolean
    Private _holding As Boolean
    Private _zeroReports As Integer
    Private _buffer As Byte()

    ' --- Events ----------------------------------------
    Public Event HoldStarted As EventHandler
    Public Event HoldEnded As EventHandler
    Public Event Moved As EventHandler(Of SpotlightMoveEventArgs)
    ''' <summary>Raised for the received Raw Input reports while <see cref="EnableDiagnostics"/> is set
    ''' (device path, report type, raw data).</summary>
    Public Event RawReport As EventHandler(Of SpotlightRawReportEventArgs)
    ''' <summary>Operational messages and errors (registration results, failed Win32 calls).</summary>
    Public Event Failure As FailureEventHandler
    ''' <summary>Mouse report with at least one button transition, from the target device or,
    ''' with <see cref="ReportAllButtons"/>, from any other mouse.</summary>
    Public Event ButtonReport As ButtonReportEventHandler
    Public Event FeatureIndexResolved As FeatureIndexResolvedEventHandler
    ''' <summary>Movement reports arrived in HID++ mode, so the diversion of the control
    ''' (<see cref="PointerControlId"/>) was probably lost.</summary>
    Public Event HidPlusPlusLapsed As HidPlusPlusLapsedEventHandler

#Region "Public API"

    Private _DeviceFilters As List(Of String) = New List(Of String)(New String() {"VID_046D&PID_C53E", "VID_046D&PID_B503", "VID_046D&PID_C548", "VID_046D&PID_B506"})
    Public Property DeviceFilters As List(Of String)
        Get
            Return _DeviceFilters
        End Get
        Set(value As List(Of String))
            ' Handles that were already checked keep their cached target flag after the filters
            ' change.
            _DeviceFilters = value
        End Set
    End Property

    ''' <summary>Grace period in ms after the last movement before a hold counts as released.</summary>
    Private _ReleaseDelayMs As Integer = 300
    Public Property ReleaseDelayMs As Integer
        Get
            Return _ReleaseDelayMs
        End Get
        Set(value As Integer)
            _ReleaseDelayMs = value
        End Set
    End Property

    ''' <summary>Safety cut-off in ms so a lost hold-end report cannot leave the hold active.</summary>
    Private _SafetyReleaseMs As Integer = 20000
    Public Property SafetyReleaseMs As Integer
        Get
            Return _SafetyReleaseMs
        End Get
        Set(value As Integer)
            _SafetyReleaseMs = value
        End Set
    End Property

    ''' <summary>How a hold is detected: by movement timeout, by HID byte patterns or by HID++ notifications.</summary>
    Private _DetectionMode As HoldDetectionMode = HoldDetectionMode.MovementTimeout
    Public Property DetectionMode As HoldDetectionMode
        Get
            Return _DetectionMode
        End Get
        Set(value As HoldDetectionMode)
            _DetectionMode = value
        End Set
    End Property

    ''' <summary>Report that starts a hold when <see cref="DetectionMode"/> = <see cref="HoldDetectionMode.HidPattern"/>.</summary>
    Private _HoldStartPattern As BytePattern
    Public Property HoldStartPattern As BytePattern
        Get
            Return _HoldStartPattern
        End Get
        Set(value As BytePattern)
            _HoldStartPattern = value
        End Set
    End Property

    ''' <summary>Report that ends a hold when <see cref="DetectionMode"/> = <see cref="HoldDetectionMode.HidPattern"/>.</summary>
    Private _HoldEndPattern As BytePattern
    Public Property HoldEndPattern As BytePattern
        Get
            Return _HoldEndPattern
        End Get
        Set(value As BytePattern)
            _HoldEndPattern = value
        End Set
    End Property

    ''' <summary>Raise <see cref="RawReport"/> for the received Raw Input reports.</summary>
    Private _EnableDiagnostics As Boolean = False
    Public Property EnableDiagnostics As Boolean
        Get
            Return _EnableDiagnostics
        End Get
        Set(value As Boolean)
            _EnableDiagnostics = value
        End Set
    End Property

    ''' <summary>With <see cref="EnableDiagnostics"/> also raise <see cref="RawReport"/> for mouse reports of other devices.</summary>
    Private _DiagnoseAllDevices As Boolean = False
    Public Property DiagnoseAllDevices As Boolean
        Get
            Return _DiagnoseAllDevices
        End Get
        Set(value As Boolean)
            _DiagnoseAllDevices = value
        End Set
    End Property

    ''' <summary>In the Raw Input registration, also listen to the vendor HID pages.</summary>
    Private _ListenToVendorPage As Boolean = True
    Public Property ListenToVendorPage As Boolean
        Get
            Return _ListenToVendorPage
        End Get
        Set(value As Boolean)
            _ListenToVendorPage = value
        End Set
    End Property

    ''' <summary>Also raise <see cref="ButtonReport"/> for reports of other mice.</summary>
    Private _ReportAllButtons As Boolean = True
    Public Property ReportAllButtons As Boolean
        Get
            Return _ReportAllButtons
        End Get
        Set(value As Boolean)
            _ReportAllButtons = value
        End Set
    End Property

    ''' <summary>HID++ feature index of the reprogrammable controls; notifications are expected on it.</summary>
    Private _ReprogIndex As Integer = 7
    Public Property ReprogIndex As Integer
        Get
            Return _ReprogIndex
        End Get
        Set(value As Integer)
            _ReprogIndex = value
        End Set
    End Property

    ''' <summary>Minimum interval between two <see cref="HidPlusPlusLapsed"/> events in ms.</summary>
    Private _LapseReportIntervalMs As Integer = 2000
    Public Property LapseReportIntervalMs As Integer
        Get
            Return _LapseReportIntervalMs
        End Get
        Set(value As Integer)
            _LapseReportIntervalMs = value
        End Set
    End Property
    Private _lastLapseReport As DateTime = DateTime.MinValue

    ''' <summary>Control ID whose diverted press starts a hold in HID++ mode.</summary>
    Private _PointerControlId As UShort = 216
    Public Property PointerControlId As UShort
        Get
            Return _PointerControlId
        End Get
        Set(value As UShort)
            _PointerControlId = value
        End Set
    End Property

    ''' <summary>Feature code of the pending root-feature request; the index of the reply
    ''' is reported through <see cref="FeatureIndexResolved"/>.</summary>
    Private _PendingFeature As UShort
    Public Property PendingFeature As UShort
        Get
            Return _PendingFeature
        End Get
        Set(value As UShort)
            _PendingFeature = value
        End Set
    End Property

    ''' <summary>Devices that already sent HID++ notifications (each one is reported once).</summary>
    Private ReadOnly _notifyingDevices As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Zero-movement reports received during the current or last hold; reset when a hold starts.
    ''' </summary>
    Public ReadOnly Property ZeroReports As Integer
        Get
            Return _zeroReports
        End Get
    End Property

    ''' <summary>True while a hold is active.</summary>
    Public ReadOnly Property IsHolding As Boolean
        Get
            Return _holding
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _running
        End Get
    End Property

    Public Sub Start()
        ' A repeated Start is ignored while running.
        If _running Then Return

        _window = New MessageOnlyWindow("SpotlightHookWindow")
        AddHandler _window.RawInput, AddressOf OnRawInput
        AddHandler _window.DeviceChanged, AddressOf OnDeviceChanged
        AddHandler _window.TimerTick, AddressOf OnTimerTick
        AddHandler _window.HandlerFailed, AddressOf OnHandlerFailed

        ' Register mice (Usage Page 0x01 / Usage 0x02). RIDEV_INPUTSINK (0x100), so input also
        ' arrives without foreground focus of our window; RIDEV_DEVNOTIFY (0x2000) for device changes.
        Dim devices(0) As RAWINPUTDEVICE
        devices(0).usUsagePage = &H1
        devices(0).usUsage = &H2
        devices(0).dwFlags = &H2100UI
        devices(0).hwndTarget = _window.Handle
        If Not NativeMethods.RegisterRawInputDevices(devices, 1, CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE)))) Then
            ' The error code is read before Cleanup, because the calls made there can overwrite
            ' it.
            Dim err = Marshal.GetLastWin32Error()
            ' Cleanup leaves _running False and drops the window, so Start can be called again.
            Cleanup()
            Throw New InvalidOperationException("RegisterRawInputDevices (mouse) failed, code " & err)
        End If

        ' Also listen to the vendor page 0xFF00, usages 0x01 and 0x02 (RIDEV_INPUTSINK).
        If Me.ListenToVendorPage Then
            Dim vendorDevices(1) As RAWINPUTDEVICE
            vendorDevices(0).usUsagePage = &HFF00
            vendorDevices(0).usUsage = &H1
            vendorDevices(0).dwFlags = &H100UI
            vendorDevices(0).hwndTarget = _window.Handle
            vendorDevices(1) = vendorDevices(0)
            vendorDevices(1).usUsage = &H2
            ' Start does not depend on this registration succeeding.
            NativeMethods.RegisterRawInputDevices(vendorDevices, 2, CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE))))
        End If

        ' Also register the vendor-page collections found on the target devices.
        If Me.ListenToVendorPage Then RegisterDiscoveredVendorPages()

        ' Set last, so a failed mouse registration leaves the hook not running.
        _running = True
    End Sub

    Public Sub [Stop]()
        If Not _running Then Return

        Try
            ' RIDEV_REMOVE (0x1)
            Dim devices(2) As RAWINPUTDEVICE
            devices(0).usUsagePage = &H1
            devices(0).usUsage = &H2
            devices(0).dwFlags = &H1UI
            ' With RIDEV_REMOVE, Win32 requires hwndTarget to be zero.
            devices(0).hwndTarget = IntPtr.Zero
            devices(1).usUsagePage = &HFF00
            devices(1).usUsage = &H1
            devices(1).dwFlags = &H1UI
            devices(1).hwndTarget = IntPtr.Zero
            devices(2) = devices(1)
            devices(2).usUsage = &H2
            NativeMethods.RegisterRawInputDevices(devices, 3, CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE))))
            For Each rid In _vendorPages
                rid.dwFlags = &H1UI
                rid.hwndTarget = IntPtr.Zero
                NativeMethods.RegisterRawInputDevices({rid}, 1, CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE))))
            Next
            _vendorPages.Clear()
        Catch
            ' Best effort — we are ending anyway
        End Try
        ' EndHold runs before Cleanup, so subscribers get HoldEnded for an active hold before the
        ' handlers are removed.
        EndHold()
        Cleanup()
    End Sub

#End Region

    Private Sub Cleanup()
        If _window IsNot Nothing Then
            RemoveHandler _window.RawInput, AddressOf OnRawInput
            RemoveHandler _window.DeviceChanged, AddressOf OnDeviceChanged
            RemoveHandler _window.TimerTick, AddressOf OnTimerTick
            RemoveHandler _window.HandlerFailed, AddressOf OnHandlerFailed
            ' Timers are stopped before the window that owns them is disposed.
            _window.StopTimer(TIMER_RELEASE)
            _window.StopTimer(TIMER_SAFETY)
            _window.Dispose()
            _window = Nothing
        End If
        _running = False
    End Sub

    ''' <summary>Raw-input handler raised a fault — report it as a Failure instead of losing messages silently.</summary>
    Private Sub OnHandlerFailed(context As String, ex As Exception)
        RaiseEvent Failure(context & ": " & ex.GetType().Name & " – " & ex.Message)
    End Sub

    ''' <summary>Device change: drop the cached device names and target flags.</summary>
    Private Sub OnDeviceChanged()
        ' Handles can be reused after a device change, so names and target flags are looked up
        ' again on the next report.
        _deviceNames.Clear()
        _isTarget.Clear()
    End Sub

    ' --- Hold detection: Timers on the window (safety + release) ---------

    Private Sub OnTimerTick(timerId As Integer)
        Select Case timerId
            Case TIMER_RELEASE
                ' The timer is stopped first, so each arming fires at most once.
                _window.StopTimer(TIMER_RELEASE)
                ' Only the movement-timeout mode releases the hold via the silence timer.
                If Me.DetectionMode <> HoldDetectionMode.MovementTimeout Then Return
                ' No movement for ReleaseDelayMs → hold is considered released.
                EndHold()
            Case TIMER_SAFETY
                ' The safety timer is armed only in pattern mode, but when it fires it ends the
                ' hold in any mode.
                _window.StopTimer(TIMER_SAFETY)
                EndHold()
        End Select
    End Sub

#Region "Raw-Input dispatch"

    Private Sub OnRawInput(lParam As IntPtr)
        Dim dwSize As UInteger = 0
        ' Size of the raw input data (RID_INPUT)
        If NativeMethods.GetRawInputData(lParam, &H10000003UI, Nothing, dwSize, _headerSize) <> 0 Then Return
        If dwSize = 0 Then Return
        If _buffer Is Nothing OrElse _buffer.Length < CInt(dwSize) Then
            ' The 64 extra bytes let slightly larger later reports reuse the same buffer instead
            ' of allocating again.
            _buffer = New Byte(CInt(dwSize) + 63) {}
        End If

        ' Read the raw input data
        Dim read = NativeMethods.GetRawInputData(lParam, &H10000003UI, _buffer, dwSize, _headerSize)
        ' UInteger.MaxValue signals an error. Fewer bytes than a header means there is no payload
        ' to read.
        If read = UInteger.MaxValue OrElse read < _headerSize Then Return

        ' Header: dwType @0, dwSize @4, hDevice @8 — these offsets are identical on x64 / x86.
        Dim dwType = BitConverter.ToInt32(_buffer, 0)
        Dim hDevice As IntPtr
        If IntPtr.Size = 8 Then
            hDevice = New IntPtr(BitConverter.ToInt64(_buffer, 8))
        Else
            hDevice = New IntPtr(BitConverter.ToInt32(_buffer, 8))
        End If
        ' Input without a device handle, such as input injected with SendInput, cannot be named or
        ' matched, so it is dropped.
        If hDevice = IntPtr.Zero Then Return

        Dim isTarget = (IsTargetDevice(hDevice)) ' True if the device matches the device filters
        ' Other devices are only processed if they have a device name.
        If Not isTarget AndAlso String.IsNullOrEmpty(GetDeviceName(hDevice)) Then Return
        ' Reports of other devices are only needed for the button report
        ' or for diagnosing all devices.
        If Not isTarget AndAlso Not Me.ReportAllButtons AndAlso Not (Me.EnableDiagnostics AndAlso Me.DiagnoseAllDevices) Then Return

        ' The payload starts right after the header: offset 16 on x86, 24 on x64.
        Dim ptr = CInt(_headerSize)
        Select Case dwType
            Case 0 ' RIM_TYPEMOUSE
                If ptr + 24 > _buffer.Length Then Return
                ' RAWMOUSE: ofs 0..1 usFlags, ofs 4..5 usButtonFlags, ofs 6..7 usButtonData,
                ' ofs 8..11 ulRawButtons, ofs 12..15 lLastX, ofs 16..19 lLastY, ofs 20..23 ulExtraInformation
                Dim dx = BitConverter.ToInt32(_buffer, ptr + 12)
                Dim dy = BitConverter.ToInt32(_buffer, ptr + 16)

                ' Button transitions (down/up flags) of this report.
                Dim transitions = CountButtonTransitions(BitConverter.ToUInt16(_buffer, ptr + 4))
                ' This fires for every device that got past the checks above, not only the target.
                ' With diagnostics for all devices it also fires when ReportAllButtons is off.
                If transitions > 0 Then RaiseEvent ButtonReport(isTarget, transitions)

                ' Diagnostics: pass the raw RAWMOUSE bytes to the UI, for other devices
                ' only if "diagnose all devices" is active.
                If EnableDiagnostics AndAlso (isTarget OrElse DiagnoseAllDevices) Then
                    ' The 24 bytes are copied so subscribers get no access to the shared read
                    ' buffer.
                    Dim bytes = New Byte(23) {} 'RAWMOUSE
                    Array.Copy(_buffer, ptr, bytes, 0, 24)
                    RaiseEvent RawReport(Me, New SpotlightRawReportEventArgs(GetDeviceName(hDevice), 0, bytes))
                End If
                If Not isTarget Then Return

                Select Case Me.DetectionMode
                    Case HoldDetectionMode.HidPlusPlus
                        ' The hold comes from the HID++ notifications; movement in mouse
                        ' reports means that the diversion of the control got lost.
                        If dx = 0 AndAlso dy = 0 Then Return
                        Dim now = DateTime.UtcNow
                        ' _lastLapseReport starts at MinValue, so the first lapse is always
                        ' reported. With 2000 ms, lapses at 0, 500 and 2100 ms raise the event at
                        ' 0 and 2100 ms.
                        If (now - _lastLapseReport).TotalMilliseconds < Me.LapseReportIntervalMs Then Return
                        _lastLapseReport = now
                        RaiseEvent HidPlusPlusLapsed()

                    Case Else
                        If dx <> 0 OrElse dy <> 0 Then
                            RaiseEvent Moved(Me, New SpotlightMoveEventArgs(dx, dy))
                            ' In pattern mode, movement is still reported but does not drive the
                            ' hold.
                            If Me.DetectionMode <> HoldDetectionMode.MovementTimeout Then Return

                            ' Movement timeout: every movement starts or extends the hold,
                            ' the release timer ends it after a pause.
                            BeginHold()
                            ' Every movement re-arms the release timer, so the hold ends
                            ' ReleaseDelayMs (default 300 ms) after the last movement or zero
                            ' report.
                            _window.StartTimer(TIMER_RELEASE, ReleaseDelayMs)
                        ElseIf _holding Then
                            ' Zero report during a hold: count it and restart the release timer.
                            _zeroReports += 1
                            If Me.DetectionMode <> HoldDetectionMode.MovementTimeout Then Return
                            _window.StartTimer(TIMER_RELEASE, ReleaseDelayMs)
                        End If
                End Select

            Case 2 ' RIM_TYPEHID
                If ptr + 8 > _buffer.Length Then Return
                ' RAWHID: ofs 0..3 dwSizeHid, ofs 4..7 dwCount, then the reports
                Dim sizeHid = BitConverter.ToInt32(_buffer, ptr)
                Dim count = BitConverter.ToInt32(_buffer, ptr + 4)
                If sizeHid <= 0 OrElse count <= 0 Then Return

                For i = 0 To count - 1
                    Dim reportOffset = ptr + 8 + i * sizeHid
                    ' A report cut off at the end of the buffer stops the loop. Reports are packed
                    ' back to back, sizeHid bytes each.
                    If reportOffset + sizeHid > _buffer.Length Then Exit For
                    ' A copy of the single report, so subscribers get no access
                    ' to our read buffer.
                    Dim report = New Byte(sizeHid - 1) {}
                    Array.Copy(_buffer, reportOffset, report, 0, sizeHid)
                    ' Unlike mouse reports, HID reports of every device are passed on here,
                    ' whatever DiagnoseAllDevices says.
                    If EnableDiagnostics Then
                        RaiseEvent RawReport(Me, New SpotlightRawReportEventArgs(GetDeviceName(hDevice), 2, report))
                    End If
                    If Not isTarget Then Continue For 'Only process HID reports of the target device!

                    ' Each HID report of the target device can be a HID++ notification.
                    HandleHidPlusPlusNotification(report, GetDeviceName(hDevice))
                    If Me.DetectionMode <> HoldDetectionMode.HidPattern Then Continue For

                    ' Pattern mode: start and end reports of the hold.
                    If Me.HoldStartPattern IsNot Nothing AndAlso Me.HoldStartPattern.Matches(report) Then
                        BeginHold()
                        ' Repeated start reports while holding re-arm the safety timer, even
                        ' though BeginHold changes nothing.
                        If Me.SafetyReleaseMs > 0 Then
                            ' If the release event gets lost, for security reasons cut off after a while.
                            _window.StartTimer(TIMER_SAFETY, Me.SafetyReleaseMs)
                        End If
                    ElseIf Me.HoldEndPattern IsNot Nothing AndAlso Me.HoldEndPattern.Matches(report) Then
                        ' Stopping the timer here keeps a stale safety tick from ending a later
                        ' hold early.
                        _window.StopTimer(TIMER_SAFETY)
                        EndHold()
                    End If
                Next
        End Select
    End Sub
#End Region

    ''' <summary>Counts the down/up flags of the five buttons in usButtonFlags.</summary>
    Private Shared Function CountButtonTransitions(buttons As UShort) As Integer
        Dim transitions = 0
        ' Bits 0 to 9 are the down/up flags of five buttons; wheel flags from bit 10 up are not
        ' counted. Each loop pass clears the lowest set bit, so 0x0003 (left down and left up)
        ' gives 2.
        Dim value As Integer = buttons And &H3FF
        While value <> 0
            value = value And (value - 1)
            transitions += 1
        End While
        Return transitions
    End Function

    Public Shared Function Int16BE(d() As Byte, offset As Integer) As Integer
        If d Is Nothing OrElse offset + 1 >= d.Length Then Return 0
        ' Signed big-endian 16 bit: bytes FF FE give 65534, which becomes -2. An offset without
        ' two bytes returns 0.
        Dim v = (CInt(d(offset)) << 8) Or CInt(d(offset + 1))
        If v > Short.MaxValue Then v -= 65536
        Return v
    End Function

    Private Function HandleHidPlusPlusNotification(d() As Byte, devicePath As String) As Boolean
        If d Is Nothing OrElse d.Length < 8 Then Return False
        If d(0) <> &H11 Then Return False ' long HID++ report
        If d(1) <> 1 Then Return False

        If Not String.IsNullOrEmpty(devicePath) AndAlso _notifyingDevices.Add(devicePath) Then
            RaiseEvent Failure("HID++ notifications arrive from: " & devicePath)
        End If

        ' A report on index 0 with byte 3 = 0x0D while PendingFeature is non-zero is taken as the
        ' reply to that request, and d(4) carries the resolved index. PendingFeature is cleared
        ' before the event, so a handler can queue the next request without losing it.
        If d(2) = 0 AndAlso d(3) = &HD AndAlso PendingFeature <> 0 Then
            Dim requested = PendingFeature
            PendingFeature = 0
            ' Take over the reported index of the reprogrammable controls (feature 0x1B04).
            If requested = &H1B04 AndAlso d(4) > 0 Then
                ReprogIndex = d(4)
            End If
            RaiseEvent FeatureIndexResolved(requested, d(4))
            Return True
        End If
        ' CByte throws an OverflowException when ReprogIndex lies outside 0 to 255, so ReprogIndex
        ' must stay in byte range while HID reports arrive.
        If d(2) <> CByte(ReprogIndex) Then Return False
        ' Only reports with a zero low nibble in byte 3 are handled here; the high nibble selects
        ' the case below.
        If (d(3) And &HF) <> 0 Then Return False
        If Me.DetectionMode <> HoldDetectionMode.HidPlusPlus Then Return False

        Select Case (d(3) >> 4) And &HF
            Case 0 ' diverted buttons
                ' Big-endian control ID: bytes 00 D8 give 216, the default PointerControlId. Only
                ' the first control in bytes 4 and 5 is looked at.
                Dim cid = CInt(d(4)) << 8 Or d(5)
                ' A control ID of 0 ends the hold. Any other control leaves the hold as it is but
                ' still counts as handled.
                If cid = 0 Then
                    EndHold()
                ElseIf cid = PointerControlId Then
                    BeginHold()
                End If
                Return True
            Case 1 ' diverted raw XY
                ' Raw XY is forwarded only during a hold; outside a hold the report is consumed
                ' silently.
                If _holding Then
                    Dim dx = Int16BE(d, 4)
                    Dim dy = Int16BE(d, 6)
                    If dx <> 0 OrElse dy <> 0 Then RaiseEvent Moved(Me, New SpotlightMoveEventArgs(dx, dy))
                End If
                Return True
        End Select
        Return False
    End Function


#Region "Hold status and events"

    Private Sub BeginHold()
        ' Events fire only on a real change, so repeated starts or ends are harmless.
        If _holding Then Return
        _holding = True
        _zeroReports = 0
        RaiseEvent HoldStarted(Me, EventArgs.Empty)
    End Sub

    Private Sub EndHold()
        If Not _holding Then Return
        _holding = False
        RaiseEvent HoldEnded(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "Device enumeration"

    ''' <summary>Enumerates the Raw Input device collections; with <paramref name="onlyMatchingFilter"/>
    ''' only those of the target devices.</summary>
    Public Function EnumerateCollections(Optional onlyMatchingFilter As Boolean = False) As List(Of DeviceCollection)
        Dim result As New List(Of DeviceCollection)
        Dim listSize As UInteger = CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICELIST)))

        Dim count As UInteger = 0
        If NativeMethods.GetRawInputDeviceList(IntPtr.Zero, count, listSize) = UInteger.MaxValue Then
            RaiseEvent Failure("GetRawInputDeviceList (count) failed, code " & Marshal.GetLastWin32Error())
            Return result
        End If
        If count = 0 Then Return result

        ' count can change between the two calls; the second call reports failure if the buffer
        ' has become too small.
        Dim buffer = Marshal.AllocHGlobal(CInt(count) * CInt(listSize))
        ' The info buffer is reused for every device of the list
        Dim info = Marshal.AllocHGlobal(64)
        Try
            Dim actual = NativeMethods.GetRawInputDeviceList(buffer, count, listSize)
            If actual = UInteger.MaxValue Then
                RaiseEvent Failure("GetRawInputDeviceList (data) failed, code " & Marshal.GetLastWin32Error())
                Return result
            End If

            For i = 0 To CInt(actual) - 1
                ' The address is computed in Long so x64 pointers are not truncated.
                Dim element = New IntPtr(buffer.ToInt64() + i * CLng(listSize))
                Dim hDevice = Marshal.ReadIntPtr(element)
                If hDevice = IntPtr.Zero Then Continue For

                Dim name = GetDeviceName(hDevice)
                ' The name is fetched before the filter check, so the name cache is also filled
                ' for non-target devices.
                If onlyMatchingFilter AndAlso Not IsTargetDevice(hDevice) Then Continue For

                Dim coll = New DeviceCollection With {
                    .Handle = hDevice,
                    .Name = name,
                    .RawType = Marshal.ReadInt32(element, IntPtr.Size),
                    .Detail = "?"}

                ' RID_DEVICE_INFO: cbSize (@0), dwType (@4), Union from @8.
                '  Mouse:    @8 dwId, @12 dwNumberOfButtons, @16 dwSampleRate, @20 fHasHorizontalWheel
                '  Keyboard: @8 dwType, @12 dwSubType, @16 dwKeyboardMode, ...
                '  HID:      @8 dwVendorId, @12 dwProductId, @16 dwVersionNumber,
                '            @20 usUsagePage (low word), usUsage (high word)
                Marshal.WriteInt32(info, 0, 32)
                Dim infoSize As UInteger = 32
                If NativeMethods.GetRawInputDeviceInfoPtr(hDevice, &H2000000BUI, info, infoSize) = UInteger.MaxValue Then
                    coll.Detail = "?  (RIDI_DEVICEINFO failed, code " & Marshal.GetLastWin32Error() & ")"
                Else
                    Dim dwType = Marshal.ReadInt32(info, 4)
                    Dim v8 = Marshal.ReadInt32(info, 8)
                    Dim v12 = Marshal.ReadInt32(info, 12)
                    Dim v16 = Marshal.ReadInt32(info, 16)
                    Dim v20 = Marshal.ReadInt32(info, 20)

                    coll.RawType = dwType
                    Select Case dwType
                        Case 0 ' RIM_TYPEMOUSE
                            coll.Detail = String.Format("MOUSE       buttons={0}, sample rate={1} Hz, horizontal wheel={2}",
                                                        v12, v16, If(v20 <> 0, "ano", "ne"))
                        Case 1 ' RIM_TYPEKEYBOARD
                            coll.Detail = "KEYBOARD"
                        Case 2 ' RIM_TYPEHID
                            coll.VendorId = v8
                            coll.ProductId = v12
                            ' v20 = 0x0001FF00 gives page 0xFF00 and usage 0x0001. The mask also
                            ' handles a negative v20 when the usage is 0x8000 or higher.
                            coll.UsagePage = v20 And &HFFFF
                            coll.Usage = (v20 >> 16) And &HFFFF
                            coll.Detail = String.Format("HID         VID={0:X4} PID={1:X4} ver={2:X4} usagePage=0x{3:X4} usage=0x{4:X4}",
                                                        v8, v12, v16, coll.UsagePage, coll.Usage)
                    End Select
                End If
                result.Add(coll)
            Next
        Finally
            Marshal.FreeHGlobal(buffer)
            Marshal.FreeHGlobal(info)
        End Try

        Return result
    End Function

    Public Function EnumerateDevices(Optional onlyMatchingFilter As Boolean = False) As List(Of String)
        Dim result As New List(Of String)
        For Each c In EnumerateCollections(onlyMatchingFilter)
            result.Add(c.ToString())
        Next
        Return result
    End Function

    ''' <summary>Registers the vendor-page HID collections of the target devices for Raw Input.</summary>
    Private Sub RegisterDiscoveredVendorPages()
        Try
            Dim registrations As New List(Of RAWINPUTDEVICE)
            Dim pagesSeen As New HashSet(Of Integer)
            For Each c In EnumerateCollections(True)
                ' 0xFF00 to 0xFFFF is the vendor-defined usage-page range.
                If c.RawType = 2 AndAlso c.UsagePage >= &HFF00 Then
                    ' Page and usage are combined into one key, so a collection shared by several
                    ' devices is registered once. The shift may turn the key negative, but the key
                    ' stays unique.
                    Dim page = (c.UsagePage << 16) Or c.Usage
                    If pagesSeen.Add(page) Then
                        Dim rid As New RAWINPUTDEVICE
                        rid.usUsagePage = CUShort(c.UsagePage)
                        rid.usUsage = CUShort(c.Usage)
                        rid.dwFlags = &H100UI ' RIDEV_INPUTSINK
                        rid.hwndTarget = _window.Handle
                        registrations.Add(rid)
                    End If
                End If
            Next
            If registrations.Count > 0 Then
                Dim ok = NativeMethods.RegisterRawInputDevices(registrations.ToArray(), CUInt(registrations.Count), CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE))))
                If ok Then _vendorPages = registrations
                ' Results are reported through Failure even on success, because that event carries
                ' operational messages too.
                RaiseEvent Failure("device vendor collections: found " & registrations.Count &
                                   ", registration " & If(ok, "OK", "FAILED code " & Marshal.GetLastWin32Error()))
            Else
                RaiseEvent Failure("device vendor collections: none found")
            End If
        Catch ex As Exception
            RaiseEvent Failure("RegisterDiscoveredVendorPages: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Identify / name device"

    ''' <summary>Returns the device path of a Raw Input device, cached per handle.</summary>
    Private Function GetDeviceName(hDevice As IntPtr) As String
        Dim name As String = Nothing
        If _deviceNames.TryGetValue(hDevice, name) Then Return name
        name = String.Empty
        Try
            Dim size As UInteger = 0
            ' The first call returns the required length (RIDI_DEVICENAME)
            NativeMethods.GetRawInputDeviceInfo(hDevice, &H20000007UI, Nothing, size)
            ' size is counted in characters. Values of 4096 or more are treated as invalid.
            If size > 0 AndAlso size < 4096 Then
                Dim sb As New StringBuilder(CInt(size) + 2)
                If NativeMethods.GetRawInputDeviceInfo(hDevice, &H20000007UI, sb, size) <> UInteger.MaxValue Then
                    name = sb.ToString()
                End If
            End If
        Catch
            ' Name remains empty
        End Try
        ' An empty name is cached too, so it is not looked up again until the next device change.
        _deviceNames(hDevice) = name
        Return name
    End Function

    ''' <summary>Checks whether the device path contains one of the device filters (cached per handle).</summary>
    Private Function IsTargetDevice(hDevice As IntPtr) As Boolean
        Dim result As Boolean
        If _isTarget.TryGetValue(hDevice, result) Then Return result

        Dim name = GetDeviceName(hDevice)
        If Me.DeviceFilters Is Nothing OrElse Me.DeviceFilters.Count = 0 Then
            ' Empty filter list = every device is a target.
            result = True
        Else
            ' The match is a case-insensitive substring match on the device path.
            Dim upper = If(name, String.Empty).ToUpperInvariant()
            result = False
            For Each filter As String In Me.DeviceFilters
                If Not String.IsNullOrEmpty(filter) AndAlso
                   upper.Contains(filter.ToUpperInvariant()) Then
                    result = True
                    Exit For
                End If
            Next
        End If
        ' Cached per handle: changing DeviceFilters affects only handles not looked up yet, until
        ' the next device change.
        _isTarget(hDevice) = result
        Return result
    End Function
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stop returns early when not running, so repeated Dispose calls are harmless.
        [Stop]()
    End Sub

    Public Class DeviceCollection

        Public Property Handle As IntPtr
        Public Property Name As String

        ''' <summary>RID_DEVICE_INFO.dwType: 0 mouse, 1 keyboard, 2 HID.</summary>
        Public Property RawType As Integer
        Public Property UsagePage As Integer
        Public Property Usage As Integer

        ''' <summary>Only set for HID devices.</summary>
        Public Property VendorId As Integer
        Public Property ProductId As Integer

        ''' <summary>Device type and data in plain text for the entries of the device list.</summary>
        Public Property Detail As String

        Public Overrides Function ToString() As String
            Return Detail & "   " & Name
        End Function

    End Class

    Public Delegate Sub ButtonReportEventHandler(ByVal fromSpotlight As Boolean, ByVal transitions As Integer)
    Public Delegate Sub FailureEventHandler(ByVal message As String)
    Public Delegate Sub FeatureIndexResolvedEventHandler(ByVal featureCode As UShort, ByVal featureIndex As Integer)
    Public Delegate Sub HidPlusPlusLapsedEventHandler()

End Class
