Imports System.Runtime.InteropServices

''' <summary>
''' The click filter: a low-level mouse hook that drops the button messages whose transition
''' Raw Input saw coming from the presenter and passes those of every other mouse.
''' </summary>
Friend NotInheritable Class InputBlocker
    Implements IDisposable

    Private Const WH_MOUSE_LL As Integer = 14

    Private ReadOnly _proc As NativeMethods.LowLevelMouseProc
    Private ReadOnly _sources As New Queue(Of Boolean)()
    Private _hook As IntPtr
    Private _dropped As Integer
    Private _passed As Integer

    Public Event Diagnostic(message As String)

    Public Sub New()
        ' Kept in a field so the collector cannot take the delegate the hook calls.
        _proc = AddressOf HookProc
    End Sub

    Public ReadOnly Property IsClickFilterOn As Boolean
        Get
            Return _hook <> IntPtr.Zero
        End Get
    End Property

    Public Sub EnableClickFilter()
        If IsClickFilterOn Then Return
        SyncLock _sources
            _sources.Clear()
        End SyncLock
        _hook = NativeMethods.SetWindowsHookEx(WH_MOUSE_LL, _proc, NativeMethods.GetModuleHandle(Nothing), 0UI)
        If _hook = IntPtr.Zero Then
            RaiseEvent Diagnostic("Click filter: SetWindowsHookEx failed, code " & Marshal.GetLastWin32Error())
        Else
            RaiseEvent Diagnostic("Click filter on: presenter clicks are dropped.")
        End If
    End Sub

    Public Sub DisableClickFilter()
        If Not IsClickFilterOn Then Return
        NativeMethods.UnhookWindowsHookEx(_hook)
        _hook = IntPtr.Zero
        RaiseEvent Diagnostic("Click filter off.")
    End Sub

    ''' <summary>Records the source of one button transition seen by Raw Input, in order.</summary>
    Public Sub ReportButtonSource(fromSpotlight As Boolean)
        ' Only recorded while the hook runs, which takes them off the queue again.
        If Not IsClickFilterOn Then Return
        SyncLock _sources
            _sources.Enqueue(fromSpotlight)
        End SyncLock
    End Sub

    Public Function DescribeState() As String
        Return "clickFilter=" & If(IsClickFilterOn, "on", "off") & ", dropped=" & _dropped & ", passed=" & _passed
    End Function

    Private Function HookProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        If nCode >= 0 AndAlso IsButtonMessage(wParam.ToInt32()) Then
            Dim fromSpotlight As Boolean = False
            SyncLock _sources
                If _sources.Count > 0 Then fromSpotlight = _sources.Dequeue()
            End SyncLock
            If fromSpotlight Then
                _dropped += 1
                Return New IntPtr(1)
            End If
            _passed += 1
        End If
        Return NativeMethods.CallNextHookEx(_hook, nCode, wParam, lParam)
    End Function

    ''' <summary>Down and up messages of the left, right, middle and X buttons.</summary>
    Private Shared Function IsButtonMessage(msg As Integer) As Boolean
        Select Case msg
            Case &H201, &H202, &H204, &H205, &H207, &H208, &H20B, &H20C
                Return True
        End Select
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DisableClickFilter()
    End Sub
End Class
