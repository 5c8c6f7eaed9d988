' Starts the tray application as a single instance per session. It loads the language first, then
' requires the license check to pass, showing the license dialog if needed. Errors not handled
' elsewhere are reported in message boxes.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Windows.Forms

Friend Module Program
    <STAThread>
    Public Sub Main()
        ' Subscribed before Initialize so that language changes made while loading also update the
        ' core texts.
        AddHandler Loc.LanguageChanged, Sub() SyncCoreTexts()
        Try
            Loc.Initialize(AppSettings.Load().Language)
        Catch
        End Try
        SyncCoreTexts()

        Dim createdNew As Boolean = False
        ' The named mutex allows one instance per session; a second launch shows a message and
        ' exits.
        Using mutex As New Mutex(True, "Local\PridaTor.SingleInstance", createdNew)
            If Not createdNew Then
                MessageBox.Show(Loc.T("Msg_AlreadyRunning"), "PridaTor", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            AddHandler Application.ThreadException, AddressOf OnThreadException
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

            If Not PassesLicenseGate() Then Return

            Try
                Application.Run(New TrayApp())
            Finally
                ' Keeps the mutex reachable until the message loop ends, so it is not collected
                ' and released early.
                GC.KeepAlive(mutex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs the async startup check on a pool thread and blocks until it finishes; an exception
    ''' counts as failure. On failure, the gate dialog decides, and the final answer is
    ''' LicenseManager.IsAllowed.
    ''' </summary>
    Private Function PassesLicenseGate() As Boolean
        Dim ok As Boolean
        Try
            ok = Task.Run(Function() LicenseManager.StartupGateAsync()).GetAwaiter().GetResult()
        Catch
            ok = False
        End Try
        If ok Then Return True

        Try
            Using dlg As New LicenseDialog(True)
                dlg.ShowDialog()
            End Using
        Catch
            Return False
        End Try
        Return LicenseManager.IsAllowed
    End Function

    Friend Sub SyncCoreTexts()
        Try
            DisplayInfo.PrimaryLabel = Loc.T("Word_Primary")
        Catch
        End Try
    End Sub

    Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        Report(Loc.T("Msg_UnhandledTitle"), e.Exception)
    End Sub

    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Report(Loc.T("Msg_UnhandledTitle"), TryCast(e.ExceptionObject, Exception))
    End Sub

    Private Sub Report(title As String, ex As Exception)
        Dim detail As String = If(ex Is Nothing, Loc.T("Msg_UnknownError"), ex.GetType().Name & " – " & ex.Message)
        Try
            MessageBox.Show(title & vbCrLf & vbCrLf & detail, Loc.T("Msg_ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch
        End Try
    End Sub
End Module
