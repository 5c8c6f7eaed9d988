''' <summary>
''' A borderless, always-on-top window whose region is a circular hole around the
''' pointer. Inside the hole it paints a magnification of the captured screen under
''' the cursor.
''' </summary>
Friend NotInheritable Class MagnifyWindow
    Inherits Form

    '' The captured screen image (device pixels).
    Private _shot As Bitmap
    Private _screen As Rectangle
    Private _centre As Point          ' hole centre, window-local
    Private _screenCentre As Point    ' same point, screen space
    Private _regionKey As String      ' last applied region geometry key

    Public Property Diameter As Integer = 260
    Public Property Zoom As Double = 2.0
    Public Property OutlineColor As Color = Color.Black
    Public Property OutlineWidth As Single = 3

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            '' WS_EX_TRANSPARENT | WS_EX_NOACTIVATE | WS_EX_TOOLWINDOW -- never
            '' takes activation, focus or mouse.
            cp.ExStyle = cp.ExStyle Or &H20 Or &H8000000 Or &H80
            Return cp
        End Get
    End Property

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        DoubleBuffered = True
        BackColor = Color.Black
        Text = "SpotlightOverlay"
    End Sub

    '' Installs the freshly captured screen image (geometry untouched).
    Public Sub SetShot(shot As Bitmap, screenBounds As Rectangle)
        ' Disposes the previous image unless the same object is passed again. The window owns the
        ' image from here on and disposes it in Dispose.
        If _shot IsNot Nothing AndAlso Not Object.ReferenceEquals(_shot, shot) Then _shot.Dispose()
        _shot = shot
        _screen = screenBounds
    End Sub

    '' Moves the window to target and centres the hole on the screen point.
    Public Sub Place(screenCentre As Point, target As Rectangle)
        If target.Width <= 0 OrElse target.Height <= 0 Then
            If Visible Then Hide()
            Return
        End If

        _screenCentre = screenCentre
        ' Window-local centre for the region and hole. _screenCentre is kept for sampling the
        ' image.
        _centre = New Point(screenCentre.X - target.X, screenCentre.Y - target.Y)
        SetBounds(target.X, target.Y, target.Width, target.Height)
        ApplyRegion(target.Size)
        If Not Visible Then Show()
        '' Repaint the new position immediately
        Invalidate()
        Update()
    End Sub

    Private Sub ApplyRegion(size As Size)
        ' Covers size, centre and Diameter, so the region is rebuilt only when one of them
        ' changes.
        Dim key As String = size.Width & "x" & size.Height & "@" & _centre.X & "," & _centre.Y & ":" &
                            Diameter
        If key = _regionKey Then Return

        _regionKey = key
        Dim half As Integer = Diameter \ 2
        Using gp As New Drawing2D.GraphicsPath()
            gp.AddEllipse(_centre.X - half, _centre.Y - half, Diameter, Diameter)
            Region = New Region(gp)
        End Using
    End Sub

    '' The background is not painted; OnPaint covers the hole.
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim half As Integer = Diameter \ 2
        ' Same geometry as ApplyRegion, so the zoomed image fills the visible region.
        Dim hole As New Rectangle(_centre.X - half, _centre.Y - half, Diameter, Diameter)

        '' Zoomed content, sampled around the cursor and scaled to fill the hole.
        If _shot IsNot Nothing Then
            ' Zoom below 1.05 is raised to 1.05, so the sampled square is always smaller than the
            ' hole. For example, Diameter 260 at zoom 2 samples 130 px.
            Dim z As Double = Math.Max(1.05, Zoom)
            Dim srcSide As Single = CSng(Diameter / z)
            ' Sample square centred on the pointer in image coordinates, whose origin is _screen's
            ' top-left. For example, pointer X 1000 with _screen.X 0 gives srcLeft 935.
            Dim srcLeft As Single = _screenCentre.X - _screen.X - srcSide / 2.0F
            Dim srcTop As Single = _screenCentre.Y - _screen.Y - srcSide / 2.0F
            g.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            Try
                g.DrawImage(_shot, hole, srcLeft, srcTop, srcSide, srcSide, GraphicsUnit.Pixel)
            Catch
                ' tolerate a transient GDI+ hiccup
            End Try
        End If

        '' The outline is drawn just inside the hole edge
        If OutlineWidth > 0.0F Then
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using p As New Pen(OutlineColor, OutlineWidth)
                ' Rounded up so the pen stays inside the region edge. For example, width 3 gives a
                ' pad of 2.
                Dim pad As Integer = CInt(Math.Ceiling(OutlineWidth / 2.0F))
                g.DrawEllipse(p, hole.X + pad, hole.Y + pad,
                              hole.Width - pad * 2, hole.Height - pad * 2)
            End Using
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _shot IsNot Nothing Then
            _shot.Dispose()
            _shot = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
