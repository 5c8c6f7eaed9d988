' Shows the license state, lets the user enter a key and activates it, either as a blocking gate
' at startup or as a normal dialog later. The constructor builds a fixed-size layout and then
' calls RefreshState, which reads LicenseManager to colour the status line and decide whether
' diagnostics appear. Activation runs asynchronously: inputs are disabled,
' LicenseManager.ActivateAsync is awaited, and then the message and state are refreshed.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms

Friend Class LicenseDialog

    ''' <summary>
    ''' True for the startup gate, which affects the taskbar visibility, the close button caption
    ''' and whether a successful activation closes the dialog.
    ''' </summary>
    Private ReadOnly _startupGate As Boolean

    Public Sub New(startupGate As Boolean)
        _startupGate = startupGate
        Text = Loc.T("Lic_Title") & " – PridaTor"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = startupGate
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(560, 400)
        Font = New Font("Segoe UI", 9.0F)
        Try
            ' If the icon cannot be built, the form keeps its default icon.
            Icon = CType(TrayIcons.Build(True).Clone(), Icon)
        Catch
        End Try

        _status.SetBounds(18, 16, 524, 40)
        _status.Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)

        _keyLabel.SetBounds(18, 66, 524, 18)
        _keyLabel.Text = Loc.T("Lic_KeyLabel")

        _key.SetBounds(18, 88, 380, 26)
        _key.Font = New Font("Consolas", 10.0F)
        _key.CharacterCasing = CharacterCasing.Upper
        _key.MaxLength = 40

        _activate.SetBounds(410, 87, 132, 28)
        _activate.Text = Loc.T("Lic_Activate")

        _message.SetBounds(18, 124, 524, 34)

        _howTo.SetBounds(18, 166, 524, 140)
        _howTo.Text = Loc.T("Lic_HowTo", vbCrLf)

        _detail.SetBounds(18, 310, 524, 40)
        _detail.Font = New Font("Consolas", 7.5F)

        _buy.SetBounds(18, 356, 160, 30)
        _buy.Text = Loc.T("Lic_Buy")

        _close.SetBounds(442, 356, 100, 30)
        _close.Text = If(startupGate, Loc.T("Lic_Quit"), Loc.T("Lic_Close"))
        ' Cancel only closes the dialog; the startup caller then checks LicenseManager.IsAllowed
        ' and ignores this result.
        _close.DialogResult = DialogResult.Cancel

        Controls.AddRange(New Control() {_status, _keyLabel, _key, _activate, _message, _howTo, _detail, _buy, _close})
        AcceptButton = _activate
        CancelButton = _close

        AddHandler _activate.Click, AddressOf OnActivateClick
        AddHandler _buy.Click, AddressOf OnBuyClick

        DarkTheme.Apply(Me, 0.96, Nothing)
        _howTo.ForeColor = DarkTheme.CaptionCol
        _detail.ForeColor = Color.FromArgb(126, 134, 148)
        RefreshState()
    End Sub

    ''' <summary>
    ''' Runs after construction and after each activation attempt. An empty key box is filled with
    ''' the stored key only when the state is licensed. Editing is re-enabled because SetBusy may
    ''' have disabled it.
    ''' </summary>
    Private Sub RefreshState()
        _status.Text = LicenseManager.StatusText()
        ShowDetail()
        Select Case LicenseManager.State
            Case LicenseState.Licensed
                _status.ForeColor = Color.FromArgb(120, 214, 150)
                If _key.Text.Length = 0 Then _key.Text = If(LicenseManager.CurrentKey, String.Empty)
            Case LicenseState.Trial
                _status.ForeColor = DarkTheme.AccentCol
            Case Else
                _status.ForeColor = Color.FromArgb(240, 130, 130)
        End Select
        _key.ReadOnly = False
        _activate.Enabled = True
    End Sub

    ''' <summary>
    ''' Diagnostics appear only when the state is locked or unverified, with the lines from
    ''' PeekDiagnostics(2) shown one per line.
    ''' </summary>
    Private Sub ShowDetail()
        If LicenseManager.State <> LicenseState.Locked AndAlso Not LicenseManager.Unverified Then
            _detail.Text = String.Empty
            Return
        End If
        _detail.Text = String.Join(vbCrLf, LicenseManager.PeekDiagnostics(2))
    End Sub

    Private Sub OnBuyClick(sender As Object, e As EventArgs)
        Try
            Process.Start(New ProcessStartInfo("https://vendor.example") With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Close is disabled too, so the dialog cannot be dismissed or submitted again while activation
    ''' is pending.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _activate.Enabled = Not busy
        _buy.Enabled = Not busy
        _close.Enabled = Not busy
        _key.Enabled = Not busy
        UseWaitCursor = busy
    End Sub

    ''' <summary>
    ''' After the Await, the handler resumes on the UI thread, so it can update controls directly. A
    ''' Nothing result means success; any other string is the error text to display.
    ''' </summary>
    Private Async Sub OnActivateClick(sender As Object, e As EventArgs)
        SetBusy(True)
        _message.ForeColor = DarkTheme.CaptionCol
        _message.Text = Loc.T("Lic_Working")
        Dim problem As String = Await LicenseManager.ActivateAsync(_key.Text)
        SetBusy(False)

        If problem Is Nothing Then
            _message.ForeColor = Color.FromArgb(120, 214, 150)
            _message.Text = Loc.T("Lic_ActivateOk")
            RefreshState()
            ' Only the startup gate closes itself with OK on success; otherwise the dialog stays
            ' open and shows the new state.
            If _startupGate Then
                DialogResult = DialogResult.OK
                Close()
            End If
        Else
            _message.ForeColor = Color.FromArgb(240, 130, 130)
            _message.Text = problem
            RefreshState()
        End If
    End Sub
End Class
