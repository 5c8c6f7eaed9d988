' Shows timestamped log lines in a read-only text box and mirrors each line to a UTF-8 file in the
' settings folder. The constructor builds the controls, sets localized captions, then opens the
' file, so the file path is the first line logged. Append may run on any thread: the text box
' update is marshaled to the UI thread once its handle exists, and the file write locks on the
' writer. A user close only hides the window.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Partial Friend NotInheritable Class LogWindow

    Private _file As StreamWriter

    Public Sub New()
        Me.Width = 900
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 9.0F)
        Me.ShowInTaskbar = False
        _text.Multiline = True
        _text.ReadOnly = True
        _text.ScrollBars = ScrollBars.Vertical
        _text.WordWrap = False
        _text.Dock = DockStyle.Fill
        _text.Font = New Font("Consolas", 9.0F)

        Dim buttons As New Panel() With {.Dock = DockStyle.Bottom, .Height = 40}
        _btnClear.Left = 10 : _btnClear.Top = 7 : _btnClear.Width = 110
        AddHandler _btnClear.Click, Sub(s, e) _text.Clear()
        _btnFolder.Left = 130 : _btnFolder.Top = 7 : _btnFolder.Width = 130
        AddHandler _btnFolder.Click, Sub(s, e) OpenFolder()
        buttons.Controls.Add(_btnClear)
        buttons.Controls.Add(_btnFolder)

        Me.Controls.Add(_text)
        Me.Controls.Add(buttons)

        ApplyTexts()
        OpenFile()
    End Sub

    Public Sub ApplyTexts()
        Me.Text = Loc.T("Log_Title")
        _btnClear.Text = Loc.T("Btn_Clear")
        _btnFolder.Text = Loc.T("Btn_OpenFolder")
    End Sub

    Public Sub Append(text As String)
        ' The result looks like "14:05:09.123  text", with two spaces between the time and the
        ' message.
        Dim line As String = DateTime.Now.ToString("HH:mm:ss.fff") & "  " & text
        ' Before the handle exists, InvokeRequired gives no reliable answer, so the line is
        ' appended directly.
        If _text.IsHandleCreated AndAlso _text.InvokeRequired Then
            _text.BeginInvoke(New System.Action(Sub() AppendCore(line)))
        Else
            AppendCore(line)
        End If
        ' The file write happens on the calling thread and is not queued, one thread at a time;
        ' write errors are ignored.
        Try
            If _file IsNot Nothing Then
                SyncLock _file
                    _file.WriteLine(line)
                End SyncLock
            End If
        Catch
        End Try
    End Sub

    Private Sub AppendCore(line As String)
        Try
            ' Past 300000 characters the box is emptied before appending, which keeps memory
            ' bounded; the file keeps the full history.
            If _text.TextLength > 300000 Then _text.Clear()
            _text.AppendText(line & Environment.NewLine)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only closes the user starts are cancelled, so other close reasons still close the form.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub OpenFile()
        Try
            Directory.CreateDirectory(AppSettings.FolderPath)
            Dim logPath As String = Path.Combine(AppSettings.FolderPath, "EAPointerLimiter.log")
            ' False overwrites the previous log on each start, and AutoFlush writes every line to
            ' disk at once.
            _file = New StreamWriter(logPath, False, New UTF8Encoding(True)) With {.AutoFlush = True}
            Append("Log file: " & logPath)
        Catch ex As Exception
            _file = Nothing
            ' With _file set to Nothing, this message appears only in the text box.
            AppendCore("Could not open the log file: " & ex.Message)
        End Try
    End Sub

    Private Sub OpenFolder()
        Try
            ' The quotes keep a folder path that contains spaces as a single argument.
            Process.Start("explorer.exe", """" & AppSettings.FolderPath & """")
        Catch
        End Try
    End Sub
End Class
