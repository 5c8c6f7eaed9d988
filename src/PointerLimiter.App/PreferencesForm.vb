' Builds and runs a modal preferences dialog that edits an AppSettings instance in place. The
' constructor first builds every control, then LoadValues copies the settings into them, clamped
' to each control's range, and SyncStyleGroups shows the group for the chosen style. Nothing is
' written back until OnOk runs; Cancel leaves the settings untouched. Every numeric, colour and
' style change invalidates the preview panel, whose Paint handler redraws a sample slide with the
' chosen pointer style from the current control values.
Imports System.Drawing.Drawing2D

Partial Friend NotInheritable Class PreferencesForm

    ' ===== Look (Style + Circle + Highlight) =====

    Private ReadOnly _settings As AppSettings

    Public Property MeasureDriftRequested As Action

    ''' <summary>
    ''' The dialog keeps a reference to the caller's settings object and edits it in place, so the
    ''' caller sees the changes after OK without copying anything back.
    ''' </summary>
    Public Sub New(settings As AppSettings)
        _settings = settings
        Text = Loc.T("Prefs_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Font = New Drawing.Font("Segoe UI", 9.0F)
        ClientSize = New Size(648, 726)

        ' The Build calls must come before LoadValues, because SetupNumeric sets the Minimum and
        ' Maximum that Clamp reads, and it wires the preview refresh handlers.
        BuildStyleRow()
        BuildCircleGroup()
        BuildHighlightGroup()
        BuildMagnifyGroup()
        BuildBehaviourGroup()
        BuildVibrateGroup()
        BuildPreview()
        BuildButtons()

        LoadValues()
        ' LoadValues already triggers SyncStyleGroups through the combo's SelectedIndexChanged
        ' event, but only when the index actually changes; this explicit call covers a stored
        ' style equal to the current index.
        SyncStyleGroups()

        ' The colour swatch buttons are passed to the theme call in their own list, apart from the
        ' form itself.
        DarkTheme.Apply(Me, 0.96, {_circleFill, _circleOutline, _highlightColor,
                        _magnifyOutline})
        ' Set after the theme is applied so the hint keeps the caption colour instead of the
        ' general text colour.
        _clickHint.ForeColor = DarkTheme.CaptionCol
    End Sub

    Private Sub BuildStyleRow()
        Dim l As New Label() With {.Text = Loc.T("Prefs_Style"), .Left = 14,
                                   .Top = 20, .Width = 110, .AutoSize = False}
        Controls.Add(l)
        _style.Left = 128 : _style.Top = 16 : _style.Width = 220
        _style.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are added in the same order as the PointerStyle values, because SelectedIndex is
        ' cast straight to and from PointerStyle everywhere else in the form.
        _style.Items.Add(Loc.T("Style_Circle"))
        _style.Items.Add(Loc.T("Style_Highlight"))
        _style.Items.Add(Loc.T("Style_Magnify"))
        AddHandler _style.SelectedIndexChanged,
            Sub(s, e)
                SyncStyleGroups()
                _preview.Invalidate()
            End Sub
        Controls.Add(_style)
    End Sub

    Private Sub BuildCircleGroup()
        _grpCircle.Text = Loc.T("Grp_Circle")
        ' All three style groups share these bounds and stack on top of each other;
        ' SyncStyleGroups makes one visible at a time.
        _grpCircle.SetBounds(12, 48, 388, 192)
        Controls.Add(_grpCircle)
        ' Rows inside a style group sit 32 pixels apart (26, 58, 90, 122, 154).
        AddNumeric(_grpCircle, Loc.T("Lbl_Diameter"), _circleDiameter,
                    New Decimal(8), New Decimal(400), 0, 26)
        AddColorRow(_grpCircle, Loc.T("Lbl_FillColor"), _circleFill, 58)
        AddNumeric(_grpCircle, Loc.T("Lbl_FillOpacity"), _circleFillOpacity,
                    Decimal.Zero, New Decimal(100), 0, 90)
        AddColorRow(_grpCircle, Loc.T("Lbl_OutlineColor"), _circleOutline, 122)
        AddNumeric(_grpCircle, Loc.T("Lbl_OutlineWidth"), _circleOutlineWidth,
                    Decimal.Zero, New Decimal(40), 1, 154)
    End Sub

    Private Sub BuildHighlightGroup()
        _grpHighlight.Text = Loc.T("Grp_Highlight")
        _grpHighlight.SetBounds(12, 48, 388, 192)
        Controls.Add(_grpHighlight)
        AddNumeric(_grpHighlight, Loc.T("Lbl_WindowDiameter"), _highlightDiameter,
                    New Decimal(40), New Decimal(2000), 0, 26)
        AddColorRow(_grpHighlight, Loc.T("Lbl_DimColor"), _highlightColor, 58)
        AddNumeric(_grpHighlight, Loc.T("Lbl_DimStrength"), _highlightOpacity,
                    Decimal.Zero, New Decimal(100), 0, 90)
        AddNumeric(_grpHighlight, Loc.T("Lbl_EdgeSoftness"), _highlightSoftness,
                    Decimal.Zero, New Decimal(200), 0, 122)
    End Sub

    Private Sub BuildMagnifyGroup()
        _grpMagnify.Text = Loc.T("Grp_Magnify")
        _grpMagnify.SetBounds(12, 48, 388, 192)
        Controls.Add(_grpMagnify)
        AddNumeric(_grpMagnify, Loc.T("Lbl_Diameter"), _magnifyDiameter,
                    New Decimal(60), New Decimal(2000), 0, 26)
        ' Zoom ranges from 1.1 to 6.0 with one decimal, so the spinner steps by 0.5.
        AddNumeric(_grpMagnify, Loc.T("Lbl_Zoom"), _magnifyZoom,
                    1.1D, 6.0D, 1, 58)
        AddColorRow(_grpMagnify, Loc.T("Lbl_OutlineColor"), _magnifyOutline, 90)
        AddNumeric(_grpMagnify, Loc.T("Lbl_OutlineWidth"), _magnifyOutlineWidth,
                    Decimal.Zero, New Decimal(40), 1, 122)
    End Sub

    Private Sub BuildBehaviourGroup()
        Dim grp As New GroupBox() With {.Text = Loc.T("Grp_Behaviour")}
        grp.SetBounds(12, 252, 388, 194)
        Controls.Add(grp)

        ' With two decimals, SetupNumeric gives sensitivity a step of 0.05 across 0.1 to 5.0.
        AddNumeric(grp, Loc.T("Lbl_Sensitivity"), _sensitivity,
                    0.1D, 5.0D, 2, 26)

        _ignoreClick.Text = Loc.T("Chk_IgnoreClick")
        _ignoreClick.SetBounds(16, 58, 340, 22)
        grp.Controls.Add(_ignoreClick)
        _clickHint.Text = Loc.T("Hint_IgnoreClick")
        _clickHint.SetBounds(34, 80, 350, 32)
        _clickHint.Font = New Drawing.Font(Font.FontFamily, 7.8F)
        grp.Controls.Add(_clickHint)

        Dim lblDrift As New Label() With {.Text = Loc.T("Lbl_Drift"),
                                          .Left = 16, .Top = 122, .Width = 160}
        grp.Controls.Add(lblDrift)
        ' The drift offsets allow negative values, from -300 to 300 with one decimal.
        SetupNumeric(_driftX, New Decimal(-300), New Decimal(300), 1)
        _driftX.SetBounds(182, 118, 80, 24)
        grp.Controls.Add(_driftX)
        SetupNumeric(_driftY, New Decimal(-300), New Decimal(300), 1)
        _driftY.SetBounds(268, 118, 80, 24)
        grp.Controls.Add(_driftY)
        _btnMeasure.Text = Loc.T("Btn_Measure")
        _btnMeasure.SetBounds(16, 152, 332, 28)
        AddHandler _btnMeasure.Click, AddressOf OnMeasureDrift
        grp.Controls.Add(_btnMeasure)
    End Sub

    Private Sub BuildVibrateGroup()
        Dim grp As New GroupBox() With {.Text = Loc.T("Grp_Vibrate")}
        grp.SetBounds(12, 452, 388, 232)
        Controls.Add(grp)

        _oscEnabled.Text = Loc.T("Chk_Osc")
        _oscEnabled.SetBounds(16, 20, 340, 22)
        grp.Controls.Add(_oscEnabled)
        _oscHint.Text = Loc.T("Hint_Osc")
        _oscHint.AutoSize = False
        _oscHint.SetBounds(34, 42, 342, 44)
        _oscHint.Font = New Drawing.Font(Font.FontFamily, 7.8F)
        grp.Controls.Add(_oscHint)
        ' The port and address row sits under the OSC hint, and the HTTP row under the HTTP hint
        ' uses the same layout.
        AddRow(grp, 92, Loc.T("Lbl_Port"), _oscPort, Loc.T("Lbl_OscAddress"), _oscAddress)

        _httpEnabled.Text = Loc.T("Chk_Http")
        _httpEnabled.SetBounds(16, 122, 340, 22)
        grp.Controls.Add(_httpEnabled)
        _httpHint.Text = Loc.T("Hint_Http")
        _httpHint.AutoSize = False
        _httpHint.SetBounds(34, 144, 342, 44)
        _httpHint.Font = New Drawing.Font(Font.FontFamily, 7.8F)
        grp.Controls.Add(_httpHint)
        AddRow(grp, 194, Loc.T("Lbl_Port"), _httpPort, Loc.T("Lbl_HttpPath"), _httpPath)
    End Sub

    ' A caption + port number, then a caption + wider text box, on one row.
    Private Sub AddRow(grp As GroupBox, top As Integer,
                       portText As String, port As NumericUpDown,
                       secondText As String, second As TextBox)
        ' Caption tops are offset by 4 pixels so their text lines up with the 24-pixel-high port
        ' spinner beside them.
        grp.Controls.Add(New Label() With {.Text = portText, .Left = 16,
            .Top = top + 4, .Width = 50, .AutoSize = False})
        ' Restricts the port to the valid TCP/UDP range 1 to 65535 with no decimals.
        SetupNumeric(port, Decimal.One, New Decimal(65535), 0)
        port.SetBounds(70, top, 62, 24)
        grp.Controls.Add(port)
        grp.Controls.Add(New Label() With {.Text = secondText, .Left = 140,
            .Top = top + 4, .Width = 66, .AutoSize = False})
        second.SetBounds(210, top, 162, 24)
        grp.Controls.Add(second)
    End Sub

    Private Sub BuildPreview()
        Dim l As New Label() With {.Text = Loc.T("Lbl_Preview"), .Left = 412,
                                   .Top = 20, .Width = 100}
        Controls.Add(l)
        ' The preview panel spans the full height of the form to the right of the groups; every
        ' drawing routine takes its size from the panel's ClientRectangle.
        _preview.SetBounds(408, 48, 228, 636)
        _preview.BorderStyle = BorderStyle.FixedSingle
        AddHandler _preview.Paint, AddressOf OnPreviewPaint
        Controls.Add(_preview)
    End Sub

    Private Sub BuildButtons()
        Dim ok As New Button() With {.Text = Loc.T("Btn_Ok"),
                                     .DialogResult = DialogResult.OK}
        ok.SetBounds(452, 688, 88, 28)
        AddHandler ok.Click, AddressOf OnOk
        Controls.Add(ok)

        Dim cancel As New Button() With {.Text = Loc.T("Btn_Cancel"),
                                         .DialogResult = DialogResult.Cancel}
        cancel.SetBounds(548, 688, 88, 28)
        Controls.Add(cancel)

        ' Enter then runs OnOk and closes the dialog, and Escape closes it without saving.
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    ' ===== Layout helpers =====

    Private Sub SetupNumeric(n As NumericUpDown, min As Decimal,
                             max As Decimal, decimals As Integer)
        n.Minimum = min
        n.Maximum = max
        n.DecimalPlaces = decimals
        ' The step depends on precision: 0 decimals steps by 1, 1 decimal by 0.5, and any other
        ' count (here 2) by 0.05.
        n.Increment = If(decimals = 1, 0.5D,
                        If(decimals = 0, Decimal.One, 0.05D))
        ' Every numeric field refreshes the preview, so edits show at once.
        AddHandler n.ValueChanged, Sub(s, e) _preview.Invalidate()
    End Sub

    Private Sub AddNumeric(host As Control, caption As String,
                           n As NumericUpDown, min As Decimal,
                           max As Decimal, decimals As Integer, top As Integer)
        Dim l As New Label() With {.Text = caption, .Left = 16, .Top = top + 4,
                                   .Width = 160}
        host.Controls.Add(l)
        SetupNumeric(n, min, max, decimals)
        n.SetBounds(182, top, 90, 24)
        host.Controls.Add(n)
    End Sub

    Private Sub AddColorRow(host As Control, caption As String,
                            btn As Button, top As Integer)
        Dim l As New Label() With {.Text = caption, .Left = 16, .Top = top + 6,
                                   .Width = 160}
        host.Controls.Add(l)
        ' The swatch button has no text; its BackColor is the chosen colour, and flat style lets
        ' that colour fill the button.
        btn.SetBounds(182, top, 90, 26)
        btn.FlatStyle = FlatStyle.Flat
        btn.Text = String.Empty
        AddHandler btn.Click, AddressOf OnPickColor
        host.Controls.Add(btn)
    End Sub

    ' ===== Handlers =====

    Private Sub OnPickColor(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing Then Return
        Using dlg As New ColorDialog()
            dlg.FullOpen = True
            dlg.AnyColor = True
            dlg.Color = btn.BackColor
            ' If the dialog is cancelled, the button and preview stay unchanged.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                btn.BackColor = dlg.Color
                _preview.Invalidate()
            End If
        End Using
    End Sub

    ' Zeros the drift fields, then asks for a new measurement.
    Private Sub OnMeasureDrift(sender As Object, e As EventArgs)
        ' The zeroed values reach the settings only if the user later presses OK.
        _driftX.Value = Decimal.Zero
        _driftY.Value = Decimal.Zero
        If MeasureDriftRequested IsNot Nothing Then
            MeasureDriftRequested.Invoke()
        End If
        ' A line break is passed as an argument to the localised message text.
        MessageBox.Show(Loc.T("Msg_MeasureDrift", vbCrLf), "Pointer Limiter",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Because the three groups overlap, at most one is visible; if no item is selected (index -1),
    ''' all three stay hidden.
    ''' </summary>
    Private Sub SyncStyleGroups()
        _grpCircle.Visible = (_style.SelectedIndex = CInt(PointerStyle.Circle))
        _grpHighlight.Visible = (_style.SelectedIndex = CInt(PointerStyle.Highlight))
        _grpMagnify.Visible = (_style.SelectedIndex = CInt(PointerStyle.Magnify))
    End Sub

    Private Sub LoadValues()
        ' Setting the index raises SelectedIndexChanged, which syncs the groups and repaints the
        ' preview.
        _style.SelectedIndex = CInt(_settings.Style)

        ' Each stored number is clamped before assignment because NumericUpDown.Value throws when
        ' given a value outside Minimum..Maximum; for example, a stored circle diameter of 500
        ' loads as 400.
        _circleDiameter.Value = Clamp(_circleDiameter, CDec(_settings.CircleDiameter))
        ' Colours are loaded without alpha; transparency lives only in the separate opacity
        ' percentage fields.
        _circleFill.BackColor = Opaque(_settings.CircleFill)
        _circleFillOpacity.Value = Clamp(_circleFillOpacity, CDec(_settings.CircleFillOpacity))
        _circleOutline.BackColor = Opaque(_settings.CircleOutline)
        _circleOutlineWidth.Value = Clamp(_circleOutlineWidth, CDec(_settings.CircleOutlineWidth))

        _highlightDiameter.Value = Clamp(_highlightDiameter, CDec(_settings.HighlightDiameter))
        _highlightColor.BackColor = Opaque(_settings.HighlightDim)
        _highlightOpacity.Value = Clamp(_highlightOpacity, CDec(_settings.HighlightDimOpacity))
        _highlightSoftness.Value = Clamp(_highlightSoftness, CDec(_settings.HighlightEdgeSoftness))

        _magnifyDiameter.Value = Clamp(_magnifyDiameter, CDec(_settings.MagnifyDiameter))
        _magnifyZoom.Value = Clamp(_magnifyZoom, CDec(_settings.MagnifyZoom))
        _magnifyOutline.BackColor = Opaque(_settings.MagnifyOutline)
        _magnifyOutlineWidth.Value = Clamp(_magnifyOutlineWidth, CDec(_settings.MagnifyOutlineWidth))

        _sensitivity.Value = Clamp(_sensitivity, CDec(_settings.Sensitivity))
        _ignoreClick.Checked = _settings.IgnoreSpotlightClick
        _driftX.Value = Clamp(_driftX, CDec(_settings.DriftX))
        _driftY.Value = Clamp(_driftY, CDec(_settings.DriftY))

        _oscEnabled.Checked = _settings.OscEnabled
        _oscPort.Value = Clamp(_oscPort, CDec(_settings.OscPort))
        _oscAddress.Text = _settings.OscVibrateAddress
        _httpEnabled.Checked = _settings.HttpEnabled
        _httpPort.Value = Clamp(_httpPort, CDec(_settings.HttpPort))
        _httpPath.Text = _settings.HttpVibratePath
    End Sub

    ''' <summary>
    ''' Runs before the OK button's DialogResult closes the form, so the settings are complete once
    ''' ShowDialog returns.
    ''' </summary>
    Private Sub OnOk(sender As Object, e As EventArgs)
        _settings.Style = CType(_style.SelectedIndex, PointerStyle)

        ' CInt rounds rather than truncates, although the zero-decimal controls already hold whole
        ' numbers.
        _settings.CircleDiameter = CInt(_circleDiameter.Value)
        _settings.CircleFill = Opaque(_circleFill.BackColor)
        _settings.CircleFillOpacity = CInt(_circleFillOpacity.Value)
        _settings.CircleOutline = Opaque(_circleOutline.BackColor)
        _settings.CircleOutlineWidth = CSng(_circleOutlineWidth.Value)

        _settings.HighlightDiameter = CInt(_highlightDiameter.Value)
        _settings.HighlightDim = Opaque(_highlightColor.BackColor)
        _settings.HighlightDimOpacity = CInt(_highlightOpacity.Value)
        _settings.HighlightEdgeSoftness = CInt(_highlightSoftness.Value)

        _settings.MagnifyDiameter = CInt(_magnifyDiameter.Value)
        _settings.MagnifyZoom = CDbl(_magnifyZoom.Value)
        _settings.MagnifyOutline = Opaque(_magnifyOutline.BackColor)
        _settings.MagnifyOutlineWidth = CSng(_magnifyOutlineWidth.Value)

        _settings.Sensitivity = CDbl(_sensitivity.Value)
        _settings.IgnoreSpotlightClick = _ignoreClick.Checked
        _settings.DriftX = CDbl(_driftX.Value)
        _settings.DriftY = CDbl(_driftY.Value)

        _settings.OscEnabled = _oscEnabled.Checked
        _settings.OscPort = CInt(_oscPort.Value)
        Dim address = _oscAddress.Text.Trim()
        ' A blank or whitespace-only OSC address falls back to "/pointer/vibrate".
        _settings.OscVibrateAddress = If(address.Length = 0, "/pointer/vibrate", address)
        _settings.HttpEnabled = _httpEnabled.Checked
        _settings.HttpPort = CInt(_httpPort.Value)
        ' The HTTP path is trimmed, defaults to "/vibrate" when empty, and gets a leading slash if
        ' missing, so "buzz" is stored as "/buzz".
        Dim path = _httpPath.Text.Trim()
        If path.Length = 0 Then path = "/vibrate"
        If Not path.StartsWith("/") Then path = "/" & path
        _settings.HttpVibratePath = path
    End Sub

    ''' <summary>
    ''' Returns the value limited to the control's own range, so each limit is defined in one place,
    ''' where the control is set up.
    ''' </summary>
    Private Shared Function Clamp(n As NumericUpDown, value As Decimal) As Decimal
        If value < n.Minimum Then Return n.Minimum
        If value > n.Maximum Then Return n.Maximum
        Return value
    End Function

    Private Shared Function Opaque(c As Color) As Color
        ' Keeps only the RGB channels at full opacity; for example, a colour with alpha 0 comes
        ' back fully opaque.
        Return Color.FromArgb(255, c.R, c.G, c.B)
    End Function

    ' ===== Preview rendering =====

    Private Sub OnPreviewPaint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        Dim area = _preview.ClientRectangle
        g.SmoothingMode = SmoothingMode.AntiAlias

        DrawSampleSlide(g, area)

        ' Each style is drawn centred in the panel; integer division gives the pixel centre.
        Dim centre = New Point(area.Width \ 2, area.Height \ 2)
        ' Any index other than Highlight or Magnify, including -1, draws the circle style.
        Select Case CType(_style.SelectedIndex, PointerStyle)
            Case PointerStyle.Highlight
                DrawHighlightPreview(g, area, centre)
            Case PointerStyle.Magnify
                DrawMagnifyPreview(g, area, centre)
            Case Else
                DrawCirclePreview(g, centre)
        End Select
    End Sub

    ' A tiny slide so each style can actually be seen in action.
    Private Shared Sub DrawSampleSlide(g As Graphics, area As Rectangle)
        ' The background fades from light at the top to dark at the bottom so the pointer can be
        ' judged against both light and dark content.
        Using back As New LinearGradientBrush(area, Color.FromArgb(245, 245, 245),
                                              Color.FromArgb(40, 44, 52),
                                              LinearGradientMode.Vertical)
            g.FillRectangle(back, area)
        End Using
        ' The rule lines are semi-transparent grey, 24 pixels apart, so they show on both ends of
        ' the gradient and make magnification visible.
        Using rule As New Pen(Color.FromArgb(90, 128, 128, 128))
            Dim y As Integer = 24
            While y < area.Height
                g.DrawLine(rule, 0, y, area.Width, y)
                y += 24
            End While
        End Using
    End Sub

    Private Sub DrawCirclePreview(g As Graphics, centre As Point)
        ' Unlike the other two styles, the circle is drawn at its real pixel diameter rather than
        ' scaled through ScaleToPreview.
        Dim diameter = CInt(_circleDiameter.Value)
        Dim outlineW = CSng(_circleOutlineWidth.Value)
        ' Opacity percent maps to alpha as 255*p/100 rounded, so 40% gives alpha 102 on top of the
        ' opaque swatch colour.
        Dim fill = Color.FromArgb(
            CInt(255 * CDbl(_circleFillOpacity.Value) / 100), _circleFill.BackColor)
        Dim rect = New Rectangle(centre.X - diameter \ 2, centre.Y - diameter \ 2,
                                 diameter, diameter)
        ' The fill is shrunk by the rounded-up outline width so it does not sit under the stroke;
        ' with diameter 40 and width 2.5 it loses 3 pixels per side, giving 34 by 34.
        Dim inner = Rectangle.Inflate(rect, -CInt(Math.Ceiling(outlineW)),
                                      -CInt(Math.Ceiling(outlineW)))
        Using brush As New SolidBrush(fill)
            g.FillEllipse(brush, inner)
        End Using
        If outlineW > 0F Then
            Using pen As New Pen(_circleOutline.BackColor, outlineW)
                ' A pen is centred on the path, so the ellipse is inset by half the width to keep
                ' the whole stroke inside the diameter; width 2.5 insets it by 1.25.
                g.DrawEllipse(pen, RectangleF.Inflate(
                    New RectangleF(rect.X, rect.Y, rect.Width, rect.Height),
                    -outlineW / 2.0F, -outlineW / 2.0F))
            End Using
        End If
    End Sub

    Private Sub DrawHighlightPreview(g As Graphics, area As Rectangle, centre As Point)
        ' The window diameter is squashed into the panel, so softness is scaled by the same ratio
        ' r/diameter; for example, diameter 600, softness 60 and r 158 give CInt(15.8) = 16 rings.
        ' The divisor is at least 1, and at least one ring is always drawn.
        Dim r = ScaleToPreview(CInt(_highlightDiameter.Value), area)
        Dim softness = Math.Max(1, CInt(_highlightSoftness.Value * r /
                                        Math.Max(Decimal.One, _highlightDiameter.Value)))
        Dim dimA = CInt(255 * CDbl(_highlightOpacity.Value) / 100)
        Dim dimColor = Color.FromArgb(dimA, _highlightColor.BackColor)
        Dim rect = New Rectangle(centre.X - r \ 2, centre.Y - r \ 2, r, r)
        ' Dim everything but the window.
        Using dimRegion As New Region(area)
            Using hole As New GraphicsPath()
                hole.AddEllipse(rect)
                dimRegion.Exclude(hole)
            End Using
            Using brush As New SolidBrush(dimColor)
                g.FillRegion(brush, dimRegion)
            End Using
        End Using
        ' Feathered rim.
        If softness > 0 Then
            For i = 1 To softness
                ' Each ring steps inward one pixel, and its alpha falls linearly from the dim
                ' alpha toward zero; for example, dim alpha 153 and softness 4 give 122 at i=1 and
                ' 31 at i=4, blending the hard edge into the clear window.
                Dim ringAlpha = CInt(dimA * (softness - i + 1) / (softness + 1))
                Using pen As New Pen(Color.FromArgb(Math.Max(0, ringAlpha),
                                                    _highlightColor.BackColor), 2F)
                    Dim ir = Rectangle.Inflate(rect, -i, -i)
                    ' Rings are skipped once the inset ellipse becomes 2 pixels or smaller.
                    If ir.Width > 2 AndAlso ir.Height > 2 Then g.DrawEllipse(pen, ir)
                End Using
            Next
        End If
    End Sub

    Private Sub DrawMagnifyPreview(g As Graphics, area As Rectangle, centre As Point)
        Dim r = ScaleToPreview(CInt(_magnifyDiameter.Value), area)
        Dim rect = New Rectangle(centre.X - r \ 2, centre.Y - r \ 2, r, r)
        Using clip As New GraphicsPath()
            clip.AddEllipse(rect)
            ' The clip is set before Save, so Restore keeps it; ResetClip below is what removes it
            ' before the outline is drawn.
            g.SetClip(clip)
            Dim zoom = CSng(_magnifyZoom.Value)
            Dim saved = g.Save()
            ' Translate, scale, translate back: this scales about the lens centre, so the point
            ' under the centre stays fixed and its surroundings are enlarged by the zoom factor.
            g.TranslateTransform(centre.X, centre.Y)
            g.ScaleTransform(zoom, zoom)
            g.TranslateTransform(-centre.X, -centre.Y)
            ' The slide is redrawn under the transform and clipped to the lens, producing the
            ' magnified view inside the circle.
            DrawSampleSlide(g, area)
            g.Restore(saved)
            g.ResetClip()
        End Using
        Dim outlineW = CSng(_magnifyOutlineWidth.Value)
        ' A zero width skips the outline; otherwise it is inset by half its width, as in the
        ' circle preview, and drawn unclipped.
        If outlineW > 0F Then
            Using pen As New Pen(_magnifyOutline.BackColor, outlineW)
                g.DrawEllipse(pen, RectangleF.Inflate(
                    New RectangleF(rect.X, rect.Y, rect.Width, rect.Height),
                    -outlineW / 2.0F, -outlineW / 2.0F))
            End Using
        End If
    End Sub

    ' Real diameters can be huge; squash into the preview for legibility.
    Private Shared Function ScaleToPreview(diameter As Integer, area As Rectangle) As Integer
        ' The upper limit is 70% of the panel's shorter side and the lower limit 12 pixels; if
        ' that side is 226, the cap is CInt(158.2) = 158, so a diameter of 2000 draws at 158 and a
        ' diameter of 8 at 12.
        Dim maxSize = CInt(Math.Min(area.Width, area.Height) * 0.7)
        Return Math.Max(12, Math.Min(maxSize, diameter))
    End Function

End Class
