''' <summary>
''' A borderless, always-on-top window whose region is a circular hole around the
''' pointer. Inside the hole it paints the captured screen image and a filled,
''' outlined dot.
''' </summary>
Friend NotInheritable Class SolidDotWindow
    Inherits Form

    '' Extra margin on each side of the hole while a captured image is shown.
    Private Const EdgeMargin As Integer = 6

    '' The captured screen image (device pixels), painted across the window.
    Private _shot As Bitmap
    Private _screen As Rectangle
    ''' <summary>
    ''' Starts far off-window so the first "old hole" invalidation in Place repaints nothing.
    ''' </summary>
    Private _centre As Point = New Point(-30000, -30000)
    Private _regionKey As String      ' last applied region geometry key

    '' Drawn state
    Public Property Diameter As Integer = 34
    Public Property FillColor As Color = Color.FromArgb(255, 255, 214, 0)
    Public Property FillOpacity As Integer = 100    ' 0..100 
    Public Property OutlineColor As Color = Color.Black
    Public Property OutlineWidth As Single = 3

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

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            '' WS_EX_TRANSPARENT | WS_EX_NOACTIVATE | WS_EX_TOOLWINDOW -- so it never
            '' takes activation, focus or mouse input.
            cp.ExStyle = cp.ExStyle Or &H20 Or &H8000000 Or &H80
            Return cp
        End Get
    End Property

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    '' The punched hole diameter.
    Private ReadOnly Property HoleSize As Integer
        Get
            ' The hole is at least 4 px. With a captured image it grows by 12, so Diameter 34
            ' gives 46, leaving a ring of captured image around the dot.
            If _shot Is Nothing Then Return Math.Max(4, Diameter)
            Return Math.Max(4, Diameter) + EdgeMargin * 2
        End Get
    End Property

    '' Installs the freshly captured screen image (geometry untouched).
    Public Sub SetShot(shot As Bitmap, screenBounds As Rectangle)
        If _shot IsNot Nothing AndAlso Not Object.ReferenceEquals(_shot, shot) Then _shot.Dispose()
        _shot = shot
        _screen = screenBounds
        ' Clearing the key makes the next Place reapply the region and repaint even when the
        ' centre is unchanged.
        _regionKey = Nothing
    End Sub

    '' Moves the window/hole to the screen-space centre.
    Public Sub Place(screenCentre As Point, screenBounds As Rectangle)
        If screenBounds.Width <= 0 OrElse screenBounds.Height <= 0 Then
            If Visible Then Hide()
            Return
        End If
        _screen = screenBounds

        If Bounds <> screenBounds Then
            SetBounds(screenBounds.X, screenBounds.Y, screenBounds.Width, screenBounds.Height)
            ' Region coordinates are window-local, so a move or resize forces a new region.
            _regionKey = Nothing
        End If

        ' Window-local centre. For example, pointer (1930,500) on bounds starting at X 1920 gives
        ' (10,500).
        Dim c As New Point(screenCentre.X - screenBounds.X, screenCentre.Y - screenBounds.Y)
        '' Nothing to do when the hole has not changed
        If Visible AndAlso RegionKey(c) = _regionKey Then Return
        Dim oldRect As Rectangle = HoleRect(_centre)
        _centre = c
        ApplyRegion()
        If Not Visible Then Show()
        ' Both the old and new hole areas are repainted, inflated 2 px for the antialiased edge.
        ' Update paints them now rather than waiting for the message loop.
        Invalidate(Rectangle.Inflate(oldRect, 2, 2))
        Invalidate(Rectangle.Inflate(HoleRect(_centre), 2, 2))
        Update()
    End Sub

    '' Window-local circle rectangle centred on the given centre.
    Private Function HoleRect(centre As Point) As Rectangle
        Dim half As Integer = HoleSize \ 2
        Return New Rectangle(centre.X - half, centre.Y - half, HoleSize, HoleSize)
    End Function

    '' Cache key for the hole geometry
    Private Function RegionKey(centre As Point) As String
        ' Includes HoleSize, so a Diameter change or installing the first image changes the key.
        Return centre.X & "," & centre.Y & ":" & HoleSize
    End Function

    Private Sub ApplyRegion()
        Dim key As String = RegionKey(_centre)
        If key = _regionKey Then Return

        _regionKey = key
        Using gp As New Drawing2D.GraphicsPath()
            gp.AddEllipse(HoleRect(_centre))
            Region = New Region(gp)
        End Using
    End Sub

    '' The background is not painted; OnPaint covers the hole.
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics

        If _shot IsNot Nothing Then
            ' The image is drawn 1:1 from the window origin, clipped to its own size.
            Dim clip As Rectangle = Rectangle.Intersect(
                e.ClipRectangle, New Rectangle(0, 0, _shot.Width, _shot.Height))
            If clip.Width > 0 AndAlso clip.Height > 0 Then
                Try
                    g.DrawImage(_shot, clip, clip, GraphicsUnit.Pixel)
                Catch
                    ' tolerate a transient GDI+ hiccup rather than crash the form
                End Try
            End If
        End If

        '' The dot over the captured image.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Uses the same 4 px minimum as HoleSize, so with no image the dot fills the region
        ' exactly.
        Dim size As Integer = Math.Max(4, Diameter)
        Dim wpx As Single = OutlineWidth
        '' the dot is centred on _centre, directly under the cursor
        Dim circle As New RectangleF(_centre.X - size / 2.0F, _centre.Y - size / 2.0F, size, size)
        ' The fill is shrunk by the full outline width, and the stroke covers the band between it
        ' and the circle edge.
        Dim inner As RectangleF = RectangleF.Inflate(circle, -wpx, -wpx)
        If inner.Width > 0 AndAlso inner.Height > 0 Then
            Dim fillAlpha As Integer =
                CInt(255 * Math.Max(0, Math.Min(100, FillOpacity)) / 100.0)
            Using b As New SolidBrush(Color.FromArgb(fillAlpha, FillColor))
                g.FillEllipse(b, inner)
            End Using
        End If
        If wpx > 0 Then
            Using p As New Pen(OutlineColor, wpx)
                ' Inset by half the pen width so the stroke's outer edge lies on the circle.
                g.DrawEllipse(p, RectangleF.Inflate(circle, -wpx / 2.0F, -wpx / 2.0F))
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
