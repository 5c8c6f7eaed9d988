''' <summary>
''' Field order and widths follow the native Win32 structures for marshalling, so reordering or
''' resizing a field breaks interop.
''' </summary>
Friend Structure INPUT
    ''' <summary>
    ''' Only the mouse member of the native input union is declared; MOUSEINPUT is the union's
    ''' largest member, so the marshalled size still matches.
    ''' </summary>
    Public [type] As UInteger
    Public mi As MOUSEINPUT
End Structure

''' <summary>
''' Structures without a StructLayout attribute default to sequential layout, which keeps these
''' fields in declared order for the marshaller.
''' </summary>
Friend Structure MOUSEINPUT
    Public dx As Integer
    Public dy As Integer
    Public mouseData As UInteger
    Public dwFlags As UInteger
    Public time As UInteger
    ''' <summary>
    ''' As an IntPtr, this field is 4 bytes in a 32-bit process and 8 in a 64-bit one, matching the
    ''' native pointer-sized field.
    ''' </summary>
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
    ''' <summary>
    ''' With the six union fields the structure is 32 bytes, the value cbSize has to carry when it
    ''' is passed in.
    ''' </summary>
    Public cbSize As Integer
    Public dwType As Integer
    Public d0 As UInteger
    Public d1 As UInteger
    Public d2 As UInteger
    Public d3 As UInteger
    Public d4 As UInteger
    Public d5 As UInteger
End Structure

''' <summary>
''' Unicode marshalling stores each ByValTStr inline as UTF-16, so the structure is 4 + 64 + 256 + 4
''' + 256 + 256 = 840 bytes, the size cb must hold.
''' </summary>
<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
Friend Structure DISPLAY_DEVICE
    Public cb As Integer
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=32)>
    Public DeviceName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)>
    Public DeviceString As String
    Public StateFlags As Integer
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)>
    Public DeviceID As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)>
    Public DeviceKey As String
End Structure

Friend Structure BLENDFUNCTION
    Public BlendOp As Byte
    Public BlendFlags As Byte
    Public SourceConstantAlpha As Byte
    Public AlphaFormat As Byte
End Structure

''' <summary>
''' The fields total 40 bytes, the value biSize takes; a negative biHeight makes the rows run
''' top-down.
''' </summary>
Friend Structure BITMAPINFOHEADER
    Public biSize As UInteger
    Public biWidth As Integer
    Public biHeight As Integer
    Public biPlanes As UShort
    Public biBitCount As UShort
    Public biCompression As UInteger
    Public biSizeImage As UInteger
    Public biXPelsPerMeter As Integer
    Public biYPelsPerMeter As Integer
    Public biClrUsed As UInteger
    Public biClrImportant As UInteger
End Structure
