''' <summary>
''' Field order and widths follow the native Win32 structures for marshalling, so reordering or
''' resizing a field breaks interop.
''' </summary>
Friend Structure INPUT
    Public [type] As UInteger
    Public mi As MOUSEINPUT
End Structure

Friend Structure MOUSEINPUT
    Public dx As Integer
    Public dy As Integer
    Public mouseData As UInteger
    Public dwFlags As UInteger
    Public time As UInteger
    Public dwExtraInfo As IntPtr
End Structure

Friend Structure MSLLHOOKSTRUCT
    Public pt As NativePoint
    Public mouseData As UInteger
    Public flags As UInteger
    Public time As UInteger
    Public dwExtraInfo As IntPtr
End Structure

Public Structure NativePoint
    Public X As Integer
    Public Y As Integer
End Structure

Public Structure NativeSize
    Public Width As Integer
    Public Height As Integer
End Structure

Friend Structure RAWINPUTDEVICE
    Public usUsagePage As UShort
    Public usUsage As UShort
    Public dwFlags As UInteger
    Public hwndTarget As IntPtr
End Structure

Friend Structure RAWINPUTDEVICELIST
    Public hDevice As IntPtr
    Public dwType As UInteger
End Structure

''' <summary>
''' d0 to d5 cover the native device-type union as six 32-bit fields, and their meaning depends on
''' dwType.
''' </summary>
Friend Structure RID_DEVICE_INFO
    Public cbSize As Integer
    Public dwType As Integer
    Public d0 As UInteger
    Public d1 As UInteger
    Public d2 As UInteger
    Public d3 As UInteger
    Public d4 As UInteger
    Public d5 As UInteger
End Structure
