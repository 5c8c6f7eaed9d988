Imports System.Runtime.InteropServices
Imports System.Text

Imports SpotlightHook

''' <summary>A small HID++ client that sends messages to a receiver and its device through the vendor
''' collections of usage page 0xFF00 (usage 1 for short, usage 2 for long reports).</summary>
Public NotInheritable Class HidPlusPlus
    Implements IDisposable

    Public Const DEVICE_RECEIVER As Byte = 255
    Public Const DEVICE_SPOTLIGHT As Byte = 1

    ' Our software ID, sent in the low nibble of the function byte.
    Public Const SOFTWARE_ID As Byte = &HD

    Dim _hShort As IntPtr = IntPtr.Zero
    Dim _hLong As IntPtr = IntPtr.Zero
    Dim _shortLen As Integer
    Dim _longLen As Integer
    Dim _shortPath As String
    Dim _longPath As String

    Public Event Diagnostic(message As String)

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _hShort <> IntPtr.Zero OrElse _hLong <> IntPtr.Zero
        End Get
    End Property

    ''' <summary>Opens the first short (usage 1) and the first long (usage 2) vendor collection of usage page 0xFF00
    ''' among the given collections.</summary>
    Public Function Open(collections As IEnumerable(Of DeviceCollection)) As Boolean
        Close()
        ' Count the short and long vendor collections; the first of each is taken over.
        Dim shortCount As Integer = 0, longCount As Integer = 0
        For Each dc As DeviceCollection In collections
            If dc.UsagePage = &HFF00US Then
                If dc.Usage = 1 Then
                    shortCount += 1
                    If _shortPath Is Nothing Then _shortPath = dc.Name
                ElseIf dc.Usage = 2 Then
                    longCount += 1
                    If _longPath Is Nothing Then _longPath = dc.Name
                End If
            End If
        Next
        For Each dc As DeviceCollection In collections
            If dc.UsagePage = &HFF00US Then RaiseEvent Diagnostic("HID++ collection usage " & dc.Usage.ToString() & ": " & dc.Name)
        Next
        If shortCount > 1 OrElse longCount > 1 Then _
            RaiseEvent Diagnostic("HID++: " & shortCount.ToString() & " short and " & longCount.ToString() & " long vendor collections - MORE THAN ONE RECEIVER. Only the first is taken over; any further presenter stays undiverted.")

        If _shortPath Is Nothing AndAlso _longPath Is Nothing Then
            RaiseEvent Diagnostic("HID++: vendor collection 0xFF00 not found.") : Return False
        End If

        _hShort = OpenPath(_shortPath, _shortLen)
        _hLong = OpenPath(_longPath, _longLen)
        RaiseEvent Diagnostic("HID++: short collection " & If(_hShort <> IntPtr.Zero, "open", "NOT open") & " (output " & _shortLen.ToString() & " B), long " & If(_hLong <> IntPtr.Zero, "open", "NOT open") & " (output " & _longLen.ToString() & " B)")
        Return IsOpen
    End Function

    Private Function OpenPath(path As String, ByRef outLen As Integer) As IntPtr
        outLen = 0
        If String.IsNullOrEmpty(path) Then Return IntPtr.Zero
        Dim h = NativeMethods.CreateFile(path, NativeMethods.GENERIC_READ Or NativeMethods.GENERIC_WRITE, NativeMethods.FILE_SHARE_READ Or NativeMethods.FILE_SHARE_WRITE, IntPtr.Zero, NativeMethods.OPEN_EXISTING, 0, IntPtr.Zero)
        If h = NativeMethods.INVALID_HANDLE_VALUE Then
            h = NativeMethods.CreateFile(path, NativeMethods.GENERIC_WRITE, NativeMethods.FILE_SHARE_READ Or NativeMethods.FILE_SHARE_WRITE, IntPtr.Zero, NativeMethods.OPEN_EXISTING, 0, IntPtr.Zero)
        End If
        If h = NativeMethods.INVALID_HANDLE_VALUE Then
            RaiseEvent Diagnostic("HID++: CreateFile failed (code " & Marshal.GetLastWin32Error() & ") for " & path) : Return IntPtr.Zero
        End If
        outLen = GetOutputReportLength(h)
        Return h
    End Function

    ' OutputReportLength from the collection's HID capabilities; 0 if it cannot be read.
    Private Function GetOutputReportLength(h As IntPtr) As Integer
        Dim pre As IntPtr = IntPtr.Zero
        Try
            If Not NativeMethods.HidD_GetPreparsedData(h, pre) Then Return 0
            Dim caps(63) As Byte
            If NativeMethods.HidP_GetCaps(pre, caps) <> &H110000 Then Return 0
            Return BitConverter.ToUInt16(caps, 6)
        Catch
            Return 0
        Finally
            If pre <> IntPtr.Zero Then NativeMethods.HidD_FreePreparsedData(pre)
        End Try
    End Function

    ''' <summary>Sends a HID++ short message (message[0]=0x10) or long message (=0x11) through the matching
    ''' collection, or through the other one if the matching one is not open.</summary>
    Public Function Send(message As Byte(), Optional quiet As Boolean = False) As Boolean
        If message Is Nothing OrElse message.Length = 0 Then Return False
        Dim useLong As Boolean = (message(0) = &H11)
        Dim h As IntPtr = If(useLong, _hLong, _hShort)
        Dim outLen As Integer = If(useLong, _longLen, _shortLen)
        If h = IntPtr.Zero Then
            h = If(useLong, _hShort, _hLong)
            outLen = If(useLong, _shortLen, _longLen)
        End If
        If h = IntPtr.Zero Then Return False

        ' The report has the collection's output length, zero-padded; if unknown, the message's own length.
        If outLen <= 0 Then outLen = message.Length
        Dim report(outLen - 1) As Byte
        Array.Copy(message, report, Math.Min(message.Length, outLen))

        ' Prefer WriteFile; keep HidD_SetOutputReport as a fallback
        ' in case the receiver only accepts SetOutputReport.
        Dim written As UInteger = 0
        Dim ok = NativeMethods.WriteFile(h, report, CUInt(outLen), written, IntPtr.Zero)
        If Not ok Then ok = NativeMethods.HidD_SetOutputReport(h, report, CUInt(outLen))

        ' Report unless asked to be quiet; a failure is always reported.
        If Not quiet OrElse Not ok Then
            RaiseEvent Diagnostic("HID++ >> " & ToHex(report) & If(ok, "", "   WRITE FAILED code " & Marshal.GetLastWin32Error()))
        End If
        Return ok
    End Function


    ' --- Message Helpers --------------------------------------------------------------------

    ''' <summary>Sends the receiver its initialization sequence: one 0x81 message followed by three 0x80 messages.</summary>
    Public Sub InitReceiver()
        Send(New Byte() {&H10, DEVICE_RECEIVER, &H81, 0, 0, 0, 0})
        Send(New Byte() {&H10, DEVICE_RECEIVER, &H80, 0, 0, 1, 0})
        Send(New Byte() {&H10, DEVICE_RECEIVER, &H80, 2, 2, 0, 0})
        Send(New Byte() {&H10, DEVICE_RECEIVER, &H80, 0, 0, 9, 0})
    End Sub

    ' Asks the root feature (index 0, function 1) of the device; used as a keep-alive ping.
    Public Sub Ping(Optional quiet As Boolean = False)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, &H0, CByte(&H10 Or SOFTWARE_ID), 0, 0, &H5D}, quiet)
    End Sub

    ''' <summary>Asks the root feature (index 0, function 0) for the index of a feature code.</summary>
    Public Sub GetFeatureIndex(featureCode As UShort, Optional quiet As Boolean = False)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, 0,
            SOFTWARE_ID, CByte(featureCode >> 8 And &HFF), CByte(featureCode And &HFF), 0}, quiet)
    End Sub

    ''' <summary>Asks the feature-set feature (function 1) for the feature at the given index.</summary>
    Public Sub GetFeatureAt(featureSetIndex As Byte, index As Byte)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, featureSetIndex,
            CByte(&H10 Or SOFTWARE_ID), index, 0, 0})
    End Sub

    ''' <summary>Asks the feature-set feature (function 0) for the number of features.</summary>
    Public Sub GetFeatureCount(featureSetIndex As Byte)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, featureSetIndex,
            SOFTWARE_ID, 0, 0, 0})
    End Sub

    ''' <summary>Asks the given feature (function 0) for the number of controls.</summary>
    Public Sub GetControlCount(featureIndex As Byte)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, featureIndex,
            SOFTWARE_ID, 0, 0, 0})
    End Sub

    ''' <summary>Asks the given feature (function 1) for the control at the given index.</summary>
    Public Sub GetControlInfo(featureIndex As Byte, index As Byte)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, featureIndex,
            CByte(&H10 Or SOFTWARE_ID), index, 0, 0})
    End Sub

    ''' <summary>Sets the reporting flags of a control (function 3 of the given feature), e.g. to divert a button
    ''' to software.</summary>
    Public Sub DivertControl(featureIndex As Byte, controlId As UShort, flags As Byte, Optional quiet As Boolean = False)
        Dim m(19) As Byte
        m(0) = &H11 : m(1) = DEVICE_SPOTLIGHT : m(2) = featureIndex
        m(3) = CByte(&H30 Or SOFTWARE_ID) : m(4) = CByte(controlId >> 8 And &HFF) : m(5) = CByte(controlId And &HFF) : m(6) = flags
        Send(m, quiet)
    End Sub

    ''' <summary>Vibrates the device through the given feature (function 1); the length is capped at 10.</summary>
    Public Sub Vibrate(featureIndex As Byte, length As Byte, intensity As Byte)
        Dim clamped As Byte = If(length > 10, CByte(10), length)
        Send(New Byte() {&H10, DEVICE_SPOTLIGHT, featureIndex,
            CByte(&H10 Or SOFTWARE_ID), clamped, 232, intensity})
    End Sub

    ''' <summary>ASCII hex (space-separated bytes) as a diagnostic string.</summary>
    Public Shared Function ToHex(data As Byte()) As String
        If data Is Nothing Then Return String.Empty
        Dim sb As New StringBuilder(data.Length * 3)
        For Each b As Byte In data
            sb.Append(b.ToString("X2")).Append(" "c)
        Next
        Return sb.ToString().TrimEnd()
    End Function

    Public Sub Close()
        If _hShort <> IntPtr.Zero Then NativeMethods.CloseHandle(_hShort) : _hShort = IntPtr.Zero
        If _hLong <> IntPtr.Zero Then NativeMethods.CloseHandle(_hLong) : _hLong = IntPtr.Zero
        _shortPath = Nothing : _longPath = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

End Class
