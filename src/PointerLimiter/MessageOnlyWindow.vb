''' <summary>
''' A hidden window that receives Raw Input, device-change and timer messages for SpotlightHook.
''' On Windows it is a message-only window (parent HWND_MESSAGE); elsewhere it is a window with
''' no parent that is never shown.
''' </summary>
Friend NotInheritable Class MessageOnlyWindow
    Inherits NativeWindow
    Implements IDisposable

    Private Const WM_INPUT_DEVICE_CHANGE As Integer = &HFE
    Private Const WM_INPUT As Integer = &HFF
    Private Const WM_TIMER As Integer = &H113
    Private Shared ReadOnly HWND_MESSAGE As New IntPtr(-3)

    Public Event RawInput(lParam As IntPtr)
    Public Event DeviceChanged()
    Public Event TimerTick(timerId As Integer)
    ''' <summary>A handler of the events above threw; the message loop goes on.</summary>
    Public Event HandlerFailed(context As String, ex As Exception)

    Public Sub New(name As String)
        Dim cp As New CreateParams With {.Caption = name}
        ' Mono's X11 driver throws on the HWND_MESSAGE parent.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then cp.Parent = HWND_MESSAGE
        CreateHandle(cp)
    End Sub

    ''' <summary>(Re)arms the timer; WM_TIMER then arrives every ms until StopTimer.</summary>
    Public Sub StartTimer(id As Integer, ms As Integer)
        If Handle = IntPtr.Zero Then Return
        NativeMethods.SetTimer(Handle, New IntPtr(id), CUInt(Math.Max(1, ms)), IntPtr.Zero)
    End Sub

    Public Sub StopTimer(id As Integer)
        If Handle = IntPtr.Zero Then Return
        NativeMethods.KillTimer(Handle, New IntPtr(id))
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim context As String = Nothing
        Try
            Select Case m.Msg
                Case WM_INPUT
                    context = "WM_INPUT"
                    RaiseEvent RawInput(m.LParam)
                Case WM_INPUT_DEVICE_CHANGE
                    context = "WM_INPUT_DEVICE_CHANGE"
                    RaiseEvent DeviceChanged()
                Case WM_TIMER
                    context = "WM_TIMER"
                    RaiseEvent TimerTick(m.WParam.ToInt32())
                    Return
            End Select
        Catch ex As Exception
            RaiseEvent HandlerFailed(context, ex)
        End Try
        ' WM_INPUT also goes to the default handling, which releases the input data.
        MyBase.WndProc(m)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Handle = IntPtr.Zero Then Return
        ' Mono's DestroyHandle throws for a window that belongs to no control; there the hidden
        ' window is only let go.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyHandle() Else ReleaseHandle()
    End Sub
End Class
