Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The Win32 entry points of user32, gdi32, kernel32 and hid.dll that the core calls. Names and
''' parameter forms follow the Windows headers; string functions are the Unicode (W) forms.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' Access rights, share modes and the creation disposition for CreateFile, with the values from
    ''' the Windows headers.
    ''' </summary>
    Public Const GENERIC_READ As UInteger = &H80000000UI
    Public Const GENERIC_WRITE As UInteger = &H40000000UI
    Public Const FILE_SHARE_READ As UInteger = &H1UI
    Public Const FILE_SHARE_WRITE As UInteger = &H2UI
    Public Const OPEN_EXISTING As UInteger = 3UI
    ''' <summary>
    ''' The value CreateFile returns on failure, instead of a zero handle.
    ''' </summary>
    Public Shared ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    ''' <summary>A WH_MOUSE_LL hook procedure; lParam points to an MSLLHOOKSTRUCT.</summary>
    Public Delegate Function LowLevelMouseProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Prevents instances; the class holds only shared declarations.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "user32"
    ''' <summary>
    ''' size is the byte size of one RAWINPUTDEVICE. Because of SetLastError, the reason for a False
    ''' result can be read through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function RegisterRawInputDevices(<[In]> devices As RAWINPUTDEVICE(), count As UInteger, size As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' The array is marshalled in and back out, so the caller sees the bytes Windows wrote. With
    ''' Nothing for data, size receives the buffer size that is needed.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function GetRawInputData(hRawInput As IntPtr, command As UInteger, <[In], Out> data As Byte(), ByRef size As UInteger, headerSize As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' With deviceList set to IntPtr.Zero, count receives the number of devices. The list itself
    ''' goes into unmanaged memory that the caller allocates.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function GetRawInputDeviceList(deviceList As IntPtr, ByRef count As UInteger, size As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' StringBuilder form for commands that return text, such as the device name.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetRawInputDeviceInfoW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetRawInputDeviceInfo(hDevice As IntPtr, command As UInteger, data As StringBuilder, ByRef size As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' The same entry point with a raw buffer, for commands whose result is a structure.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetRawInputDeviceInfoW", SetLastError:=True)>
    Public Shared Function GetRawInputDeviceInfoPtr(hDevice As IntPtr, command As UInteger, data As IntPtr, ByRef size As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Each DC obtained here must be returned through ReleaseDC with the same window handle.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function GetDC(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The structures are passed by reference because the Windows function takes pointers to them.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function UpdateLayeredWindow(hWnd As IntPtr, hdcDst As IntPtr, ByRef pptDst As NativePoint, ByRef psize As NativeSize,
                                               hdcSrc As IntPtr, ByRef pptSrc As NativePoint, crKey As UInteger,
                                               ByRef pblend As BLENDFUNCTION, dwFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' The structure is passed ByRef, and its size field has to be set before the call.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="EnumDisplayDevicesW", CharSet:=CharSet.Unicode)>
    Public Shared Function EnumDisplayDevices(device As String, devNum As UInteger, ByRef displayDevice As DISPLAY_DEVICE, flags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' A zero timerFunc makes Windows post WM_TIMER to hWnd, which MessageOnlyWindow passes on as
    ''' TimerTick.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function SetTimer(hWnd As IntPtr, idEvent As IntPtr, elapse As UInteger, timerFunc As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function KillTimer(hWnd As IntPtr, idEvent As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The delegate is marshalled to a function pointer. The managed delegate has to stay
    ''' referenced for as long as the hook is installed, as InputBlocker does with its field.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowsHookExW", SetLastError:=True)>
    Public Shared Function SetWindowsHookEx(idHook As Integer, proc As LowLevelMouseProc, hMod As IntPtr, threadId As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Passes the event to the next hook. Its result is what a hook procedure returns when it does
    ''' not swallow the message.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' A Nothing window name matches a window of the class whatever its title is.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindowW", CharSet:=CharSet.Unicode)>
    Public Shared Function FindWindow(className As String, windowName As String) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' processId receives the owning process, and the return value is the thread id.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef processId As UInteger) As UInteger
    End Function
#End Region

#Region "gdi32"
    ''' <summary>
    ''' A memory DC, to be freed with DeleteDC.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Public Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' bits receives a pointer to the pixel memory of the new bitmap, and that memory is freed
    ''' together with the bitmap by DeleteObject.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Public Shared Function CreateDIBSection(hdc As IntPtr, ByRef bmi As BITMAPINFOHEADER, usage As UInteger, ByRef bits As IntPtr,
                                            hSection As IntPtr, offset As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' Returns the object that was selected into the DC before.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Public Shared Function SelectObject(hdc As IntPtr, obj As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function DeleteDC(hdc As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function DeleteObject(obj As IntPtr) As Boolean
    End Function
#End Region

#Region "kernel32"
    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CreateFile(fileName As String, access As UInteger, share As UInteger, security As IntPtr,
                                      creation As UInteger, flags As UInteger, template As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' written receives the number of bytes actually written.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function WriteFile(hFile As IntPtr, buffer As Byte(), count As UInteger, ByRef written As UInteger, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Nothing gives the handle of the executable module, which InputBlocker passes to
    ''' SetWindowsHookEx.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetModuleHandleW", CharSet:=CharSet.Unicode)>
    Public Shared Function GetModuleHandle(moduleName As String) As IntPtr
    End Function
#End Region

#Region "hid.dll"
    ''' <summary>
    ''' The preparsed data obtained here is released with HidD_FreePreparsedData.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetPreparsedData(hDevice As IntPtr, ByRef preparsed As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll")>
    Public Shared Function HidD_FreePreparsedData(preparsed As IntPtr) As Boolean
    End Function

    ''' <summary>Fills a HIDP_CAPS (64 bytes); returns HIDP_STATUS_SUCCESS (&amp;H110000) on success.</summary>
    <DllImport("hid.dll")>
    Public Shared Function HidP_GetCaps(preparsed As IntPtr, <Out> caps As Byte()) As Integer
    End Function

    ''' <summary>
    ''' The first byte of the buffer is the report ID, and length is the size of the whole buffer.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_SetOutputReport(hDevice As IntPtr, report As Byte(), length As UInteger) As Boolean
    End Function
#End Region

End Class
