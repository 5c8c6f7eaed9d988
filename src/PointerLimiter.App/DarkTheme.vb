Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>
''' Dark ("Fluent-ish") theme switch for WinForms windows.
''' Purely cosmetic — it only restyles WinForms controls and asks DWM for a dark title bar.
''' </summary>
Friend NotInheritable Class DarkTheme
    Private Sub New()
    End Sub

    ' ---- Palette (Fluent / VS2022 dark-ish) ----
    Public Shared ReadOnly FormBack As Color = Color.FromArgb(30, 33, 38)
    Public Shared ReadOnly GroupBack As Color = Color.FromArgb(36, 39, 45)
    Public Shared ReadOnly InputBack As Color = Color.FromArgb(44, 48, 56)
    Public Shared ReadOnly BorderCol As Color = Color.FromArgb(62, 68, 78)
    Public Shared ReadOnly TextCol As Color = Color.FromArgb(228, 231, 236)
    Public Shared ReadOnly CaptionCol As Color = Color.FromArgb(170, 176, 188)
    Public Shared ReadOnly AccentCol As Color = Color.FromArgb(255, 205, 0) ' yellowish

    ''' <summary>
    ''' Controls listed in keepColor keep their own colours, and their children are not
    ''' restyled. The default opacity of 0.96 makes every themed window slightly see-through.
    ''' </summary>
    Public Shared Sub Apply(form As Form, Optional opacity As Double = 0.96,
                            Optional keepColor As ICollection(Of Control) = Nothing)
        form.BackColor = FormBack
        form.ForeColor = TextCol
        form.Opacity = opacity

        ' WinForms raises HandleCreated again whenever it recreates the handle, which resets
        ' the title bar, so the dark title bar is requested again each time. Each call to
        ' Apply adds one more handler.
        AddHandler form.HandleCreated, Sub(s, e) ApplyDarkTitleBar(form)
        ' The handler only covers future handles, so a form that is already shown gets its
        ' title bar here.
        If form.IsHandleCreated Then ApplyDarkTitleBar(form)

        ApplyTo(form, keepColor)
    End Sub

    Private Shared Sub ApplyTo(parent As Control, keepColor As ICollection(Of Control))
        For Each c As Control In parent.Controls
            ' Only buttons in keepColor are touched, and only to flatten them and match the
            ' border colour.
            If keepColor IsNot Nothing AndAlso keepColor.Contains(c) Then
                ' e.g. an accent button keeps its accent fill.
                Dim b = TryCast(c, Button)
                If b IsNot Nothing Then
                    b.FlatStyle = FlatStyle.Flat
                    b.FlatAppearance.BorderColor = BorderCol
                End If
            Else
                StyleOne(c)
                ' This runs after the control is styled, so a group box's children are themed
                ' too.
                ApplyTo(c, keepColor)
            End If
        Next
    End Sub

    Private Shared Sub StyleOne(c As Control)
        Dim gb = TryCast(c, GroupBox)
        If gb IsNot Nothing Then
            gb.BackColor = GroupBack
            gb.ForeColor = CaptionCol
            AddHandler gb.Paint, AddressOf PaintGroupBox
            Return
        End If

        Dim btn = TryCast(c, Button)
        If btn IsNot Nothing Then
            btn.FlatStyle = FlatStyle.Flat
            btn.UseVisualStyleBackColor = False
            btn.BackColor = InputBack
            btn.ForeColor = TextCol
            btn.FlatAppearance.BorderColor = BorderCol
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(56, 61, 71)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(66, 72, 84)
            Return
        End If

        Dim num = TryCast(c, NumericUpDown)
        If num IsNot Nothing Then
            ' Set the edit colours explicitly so it stays readable.
            num.BackColor = InputBack
            num.ForeColor = TextCol
            num.BorderStyle = BorderStyle.FixedSingle
            Return
        End If

        Dim combo = TryCast(c, ComboBox)
        If combo IsNot Nothing Then
            combo.FlatStyle = FlatStyle.Flat
            combo.BackColor = InputBack
            combo.ForeColor = TextCol
            Return
        End If

        Dim chk = TryCast(c, CheckBox)
        If chk IsNot Nothing Then
            chk.FlatStyle = FlatStyle.Flat
            chk.BackColor = Color.Transparent
            chk.ForeColor = TextCol
            ' Draw a custom dark box and check mark. The default FlatStyle.Flat
            ' look is a light-grey box whose checkmark is rendered black, which
            ' ignores ForeColor and looks broken against the dark background.
            AddHandler chk.Paint, AddressOf PaintCheckBox
            ' Painting reads Checked, so a state change must trigger a repaint or the old mark
            ' stays.
            AddHandler chk.CheckedChanged, Sub(s2, e2) chk.Invalidate()
            Return
        End If

        Dim lbl = TryCast(c, Label)
        If lbl IsNot Nothing Then
            lbl.BackColor = Color.Transparent ' let the group background show through
            lbl.ForeColor = TextCol
            Return
        End If

        ' TextBoxBase covers both TextBox and RichTextBox.
        Dim txt = TryCast(c, TextBoxBase)
        If txt IsNot Nothing Then
            txt.BackColor = InputBack
            txt.ForeColor = TextCol
            txt.BorderStyle = BorderStyle.FixedSingle
            Return
        End If

        ' Any other container, such as a Panel, gets the form background even when it sits
        ' inside a group box.
        c.BackColor = FormBack
        c.ForeColor = TextCol
    End Sub

    Private Shared Sub PaintGroupBox(sender As Object, e As PaintEventArgs)
        Dim gb = TryCast(sender, GroupBox)
        If gb Is Nothing Then Return
        Dim g = e.Graphics
        g.Clear(gb.BackColor)
        Dim sz As SizeF
        Using pen As New Pen(BorderCol)
            ' The frame starts at y=7, so the caption drawn at y=0 straddles the top line.
            ' With Height-8, the bottom edge lands at Height-1, inside the control.
            g.DrawRectangle(pen, 0, 7, gb.Width - 1, gb.Height - 8)
        End Using
        If Not String.IsNullOrEmpty(gb.Text) Then
            sz = g.MeasureString(gb.Text, gb.Font)
            Using br As New SolidBrush(gb.BackColor)
                ' This fill erases the frame line behind the caption. It starts at x=10 and
                ' the text at x=13, which gives about 3 px of padding on each side.
                g.FillRectangle(br, 10, 0, sz.Width + 6, sz.Height)
            End Using
            Using br As New SolidBrush(CaptionCol)
                g.DrawString(gb.Text, gb.Font, br, 13, 0)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Custom dark-box check mark. WinForms FlatStyle.Flat otherwise draws a
    ''' light box with a black check. We paint the box and (when checked) a
    ''' yellowish check over it.
    ''' </summary>
    Private Shared Sub PaintCheckBox(sender As Object, e As PaintEventArgs)
        Dim chk = TryCast(sender, CheckBox)
        If chk Is Nothing Then Return
        Dim g = e.Graphics
        ' Clear the box area with the parent's background so only the
        ' custom box and checkmark are visible there.
        Dim parentBack As Color = If(chk.Parent Is Nothing, FormBack, chk.Parent.BackColor)
        Using br As New SolidBrush(parentBack)
            ' The 16 px strip covers the default box (x 1 to 14) and leaves the text drawn by
            ' WinForms alone.
            g.FillRectangle(br, 0, 0, 16, chk.Height)
        End Using
        Dim sz As Integer = 13
        ' This centres the box vertically. For a control 17 px high, the box spans y 2 to 15.
        Dim box As New Rectangle(1, (chk.Height - sz) \ 2, sz, sz)
        ' Border and check use the yellowish accent when checked, for visibility
        ' against the dark canvas.
        Using br As New SolidBrush(InputBack)
            g.FillRectangle(br, box)
        End Using
        Using pen As New Pen(If(chk.Checked, AccentCol, Color.FromArgb(126, 134, 148)))
            g.DrawRectangle(pen, box)
        End Using
        If chk.Checked Then
            Dim sm = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using pen As New Pen(AccentCol, 2.0F)
                ' These points are offsets inside the 13 px box and trace a tick from
                ' left-middle, down, then up to the top right.
                g.DrawLines(pen, {
                            New Point(box.Left + 3, box.Top + 6),
                            New Point(box.Left + 5, box.Top + 9),
                            New Point(box.Left + 10, box.Top + 3)})
            End Using
            ' The Graphics object is shared with the rest of the paint pass, so the caller's
            ' smoothing mode is restored.
            g.SmoothingMode = sm
        End If
    End Sub

    ''' <summary>Ask DWM to draw the native title bar in dark mode.</summary>
    Private Shared Sub ApplyDarkTitleBar(form As Form)
        ' Failures such as a missing dwmapi.dll are swallowed, because the dark title bar is
        ' cosmetic.
        Try
            Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20
            Const DWMWA_USE_IMMERSIVE_DARK_MODE_LEGACY As Integer = 19
            Dim value As Integer = 1
            ' Attribute 20 is tried first, and a non-zero HRESULT falls back to 19. The result
            ' of the fallback is ignored, so the title bar simply stays light if both fail.
            If DwmSetWindowAttribute(form.Handle, DWMWA_USE_IMMERSIVE_DARK_MODE, value, System.Runtime.InteropServices.Marshal.SizeOf(GetType(Integer))) <> 0 Then
                DwmSetWindowAttribute(form.Handle, DWMWA_USE_IMMERSIVE_DARK_MODE_LEGACY, value, System.Runtime.InteropServices.Marshal.SizeOf(GetType(Integer)))
            End If
        Catch
        End Try
    End Sub

    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function
End Class
