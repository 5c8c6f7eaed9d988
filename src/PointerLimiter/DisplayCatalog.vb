' Builds the list of attached monitors by pairing each device name and its bounds from
' MonitorHelper with a readable name. Readable names come from a WMI query of monitor IDs. Each
' display is matched by normalizing both the WMI instance name and the device ID from
' EnumDisplayDevices to one key, and the device description is used when there is no match. The
' list is cached briefly and the name table until Invalidate, both guarded by one lock.
Imports System.Management

''' <summary>
''' Which monitors exist, what they are called and where they are.
''' </summary>
Public NotInheritable Class DisplayCatalog

    ' The monitor list is cached for a few seconds.
    Private Const DisplayCacheMs As Integer = 3000
    ''' <summary>
    ''' Built once and reused across rebuilds of the list; only Invalidate clears it, so a newly
    ''' attached monitor keeps its fallback name until then.
    ''' </summary>
    Private Shared _friendlyCache As Dictionary(Of String, String)
    Private Shared _displayCache As List(Of DisplayInfo)
    Private Shared _displayCacheAt As Date = Date.MinValue
    Private Shared ReadOnly _gate As New Object()

    Private Sub New()
    End Sub

    ''' <summary>Drops the cached monitor list and names so new monitors appear.</summary>
    Public Shared Sub Invalidate()
        SyncLock _gate
            _friendlyCache = Nothing
            _displayCache = Nothing
            _displayCacheAt = Date.MinValue
        End SyncLock
    End Sub

    ''' <summary>Current monitor list with friendly names resolved.</summary>
    Public Shared Function GetDisplays() As List(Of DisplayInfo)
        SyncLock _gate
            ' A cached list younger than 3000 ms is reused, and a copy is returned so callers
            ' cannot alter the cache itself.
            If _displayCache IsNot Nothing AndAlso
                    (Date.UtcNow - _displayCacheAt).TotalMilliseconds < DisplayCacheMs Then
                Return New List(Of DisplayInfo)(_displayCache)
            End If

            If _friendlyCache Is Nothing Then
                _friendlyCache = GetFriendlyNamesByMonitorId()
            End If

            Dim result As New List(Of DisplayInfo)()
            For Each entry As MonitorEntry In MonitorHelper.GetMonitors()
                result.Add(New DisplayInfo With {
                    .DeviceName = entry.DeviceName,
                    .Bounds = entry.Bounds,
                    .IsPrimary = entry.IsPrimary,
                    .FriendlyName = ResolveFriendlyName(entry.DeviceName, _friendlyCache)
                })
            Next
            _displayCache = result
            _displayCacheAt = Date.UtcNow
            Return New List(Of DisplayInfo)(result)
        End SyncLock
    End Function

    ''' <summary>Look up a monitor by its \\.\DISPLAYn name (settings).</summary>
    Public Shared Function Find(deviceName As String) As DisplayInfo
        ' Null or empty names match nothing. The comparison ignores case, so a saved \\.\display2
        ' still finds \\.\DISPLAY2.
        If String.IsNullOrEmpty(deviceName) Then Return Nothing
        For Each display In GetDisplays()
            If String.Equals(display.DeviceName, deviceName, StringComparison.OrdinalIgnoreCase) Then Return display
        Next
        Return Nothing
    End Function

    ''' <summary>First non-primary monitor, else the first one.</summary>
    Public Shared Function DefaultDisplay() As DisplayInfo
        Dim displays As List(Of DisplayInfo) = GetDisplays()
        For Each display In displays
            If Not display.IsPrimary Then Return display
        Next
        ' With only a primary monitor this returns it; with no monitors it returns Nothing.
        If displays.Count > 0 Then Return displays(0)
        Return Nothing
    End Function

    ' ---- Friendly names: from WMI, else the device description ----

    Private Shared Function GetFriendlyNamesByMonitorId() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using searcher As New ManagementObjectSearcher("root\wmi", "SELECT * FROM WmiMonitorID")
                For Each monitor As ManagementObject In searcher.Get()
                    ' The inner Try skips a monitor whose properties cannot be read while Finally
                    ' still disposes it. A failed query yields an empty table, and a repeated key
                    ' keeps the last name.
                    Try
                        Try
                            Dim instanceName As String = TryCast(monitor("InstanceName"), String)
                            Dim friendly As String = DecodeWmiString(TryCast(monitor("UserFriendlyName"), UShort()))
                            If Not String.IsNullOrEmpty(instanceName) AndAlso Not String.IsNullOrEmpty(friendly) Then
                                result(NormalizeMonitorId(instanceName)) = friendly
                            End If
                        Catch
                        End Try
                    Finally
                        monitor.Dispose()
                    End Try
                Next
            End Using
        Catch
        End Try
        Return result
    End Function

    Private Shared Function DecodeWmiString(codes As UShort()) As String
        If codes Is Nothing Then Return Nothing
        Dim chars As New List(Of Char)()
        For Each code As UShort In codes
            ' Codes after the first zero are ignored, and surrounding spaces are trimmed.
            If code = 0 Then Exit For
            chars.Add(ChrW(code))
        Next
        Return New String(chars.ToArray()).Trim()
    End Function

    ''' <summary>Reduces a device-interface path or a WMI InstanceName to a
    ''' common key so both line up.</summary>
    Private Shared Function NormalizeMonitorId(raw As String) As String
        If String.IsNullOrEmpty(raw) Then Return String.Empty
        ' For example, \\?\DISPLAY#MON1234#5&abc&0&UID1#{...} becomes
        ' DISPLAY\MON1234\5&abc&0&UID1\{...}, and dropping the empty, DISPLAY and braced segments
        ' leaves MON1234\5&abc&0&UID1.
        Dim segments As String() = raw.Replace("\\?\", "").Replace("#"c, "\"c).Split("\"c)
        Dim kept As New List(Of String)()
        For Each seg As String In segments
            If seg.Length = 0 OrElse String.Equals(seg, "DISPLAY", StringComparison.OrdinalIgnoreCase) OrElse seg.StartsWith("{") Then Continue For
            kept.Add(seg)
        Next
        Dim normalized As String = String.Join("\", kept.ToArray())
        ' Strip a short trailing instance suffix ("_0" / "_1").
        Dim idx As Integer = normalized.LastIndexOf("_"c)
        ' A WMI name such as DISPLAY\MON1234\5&abc&0&UID1_0 first reduces to ...UID1_0. Its
        ' underscore sits two characters from the end, so the suffix is cut and both forms give
        ' the same key; longer tails after an underscore are kept.
        If idx > 0 AndAlso normalized.Length - idx <= 3 Then normalized = normalized.Substring(0, idx)
        Return normalized
    End Function

    Private Shared Function ResolveFriendlyName(deviceName As String, friendly As Dictionary(Of String, String)) As String
        Try
            Dim device As New DISPLAY_DEVICE()
            ' cb must hold the structure size before the call, as EnumDisplayDevices requires.
            device.cb = Runtime.InteropServices.Marshal.SizeOf(GetType(DISPLAY_DEVICE))
            ' The returned DeviceID is normalized and looked up in the WMI table, with the device
            ' description as the fallback. If the call returns False or throws, the result is
            ' Nothing, and ShortName then shows the device name.
            If NativeMethods.EnumDisplayDevices(deviceName, 0UI, device, 1UI) Then
                Dim normalized As String = NormalizeMonitorId(device.DeviceID)
                Dim resolved As String = Nothing
                If friendly.TryGetValue(normalized, resolved) Then Return resolved
                If Not String.IsNullOrEmpty(device.DeviceString) Then Return device.DeviceString
            End If
        Catch
        End Try
        Return Nothing
    End Function
End Class
