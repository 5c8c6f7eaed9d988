''' <summary>
''' The monitors and the windows whose screen the pointer follows.
''' </summary>
Public Module MonitorHelper

    ''' <summary>Every monitor, in Screen.AllScreens order.</summary>
    Public Function GetMonitors() As List(Of MonitorEntry)
        Dim result As New List(Of MonitorEntry)()
        For Each s In Screen.AllScreens
            result.Add(New MonitorEntry With {.DeviceName = s.DeviceName, .Bounds = s.Bounds, .IsPrimary = s.Primary})
        Next
        Return result
    End Function

    ''' <summary>The first monitor that is not the primary one; Nothing with a single monitor.</summary>
    Public Function GetFirstSecondaryBounds() As Rectangle?
        For Each monitor In GetMonitors()
            If Not monitor.IsPrimary Then Return monitor.Bounds
        Next
        Return Nothing
    End Function

    ''' <summary>The monitor with this \\.\DISPLAYn name, compared case-insensitively.</summary>
    Public Function GetBoundsByDeviceName(deviceName As String) As Rectangle?
        If String.IsNullOrEmpty(deviceName) Then Return Nothing
        For Each monitor In GetMonitors()
            If String.Equals(monitor.DeviceName, deviceName, StringComparison.OrdinalIgnoreCase) Then Return monitor.Bounds
        Next
        Return Nothing
    End Function

    ''' <summary>The monitor that holds the window.</summary>
    Public Function GetBoundsForWindow(hwnd As IntPtr) As Rectangle?
        If hwnd = IntPtr.Zero Then Return Nothing
        Return Screen.FromHandle(hwnd).Bounds
    End Function

    Public Function GetDeviceNameForWindow(hwnd As IntPtr) As String
        If hwnd = IntPtr.Zero Then Return Nothing
        Return Screen.FromHandle(hwnd).DeviceName
    End Function

    ''' <summary>The running slide show's window (class "screenClass"); IntPtr.Zero when none.</summary>
    Public Function FindSlideShowWindow() As IntPtr
        Return NativeMethods.FindWindow("screenClass", Nothing)
    End Function

    ''' <summary>The process that owns the foreground window; 0 when unknown.</summary>
    Public Function GetForegroundProcessId() As Integer
        Dim hwnd As IntPtr = NativeMethods.GetForegroundWindow()
        If hwnd = IntPtr.Zero Then Return 0
        Dim pid As UInteger = 0
        NativeMethods.GetWindowThreadProcessId(hwnd, pid)
        Return CInt(pid)
    End Function
End Module

Public Class MonitorEntry
    Public Property DeviceName As String           ' \\.\DISPLAYn
    Public Property Bounds As Rectangle
    Public Property IsPrimary As Boolean
End Class
