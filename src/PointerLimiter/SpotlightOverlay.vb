Imports System.Threading

''' <summary>
''' Draws the pointer marker on the target screen in one of three styles:
''' Circle (a dot that follows the cursor), Highlight (the whole screen dimmed by one
''' configurable colour and opacity, with a clear, feathered hole around the cursor) and
''' Magnify (a lens showing a zoomed capture of the screen under the cursor).
'''
''' The Highlight dim is one <see cref="LayeredWindow"/> sized to the target screen: a solid
''' dim film rendered once and re-blitted only when its geometry or dim changes.
''' </summary>
Public NotInheritable Class SpotlightOverlay
    Implements IDisposable

#Region "Appearance knobs"
    Private _style As PointerStyle = PointerStyle.Circle

    Private _dotDiameter As Integer = 34
    Private _dotColor As Color = Color.FromArgb(&HFF, &HFF, &HD6, &H0)
    Private _dotOpacity As Integer = 100               ' 0..100
    Private _outlineColor As Color = Color.Black
    Private _outlineWidth As Single = 3.0F

    Private _highlightDiameter As Integer = 220
    Private _highlightSoftness As Integer = 12         ' feather width, px
    Private _highlightColor As Color = Color.Black
    Private _highlightOpacity As Integer = 55          ' dim opacity, 0..100

    Public Property Style As PointerStyle
        Get
            Return _style
        End Get
        Set(value As PointerStyle)
            _style = value
        End Set
    End Property

    Public Property DotDiameter As Integer
        Get
            Return _dotDiameter
        End Get
        Set(value As Integer)
            _dotDiameter = Math.Max(6, value)
        End Set
    End Property

    Public Property DotColor As Color
        Get
            Return _dotColor
        End Get
        Set(value As Color)
            _dotColor = value
        End Set
    End Property

    Public Property DotOpacity As Integer
        Get
            Return _dotOpacity
        End Get
        Set(value As Integer)
            _dotOpacity = Math.Max(0, Math.Min(100, value))
        End Set
    End Property

    Public Property OutlineColor As Color
        Get
            Return _outlineColor
        End Get
        Set(value As Color)
            _outlineColor = value
        End Set
    End Property

    Public Property OutlineWidth As Single
        Get
            Return _outlineWidth
        End Get
        Set(value As Single)
            _outlineWidth = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property HighlightDiameter As Integer
        Get
            Return _highlightDiameter
        End Get
        Set(value As Integer)
            _highlightDiameter = Math.Max(20, value)
            ' Each Highlight setter marks the hole tile stale, so the next PlaceHighlight rebuilds
            ' it and re-blits the dim canvas.
            _ringDirty = True
        End Set
    End Property

    Public Property HighlightSoftness As Integer
        Get
            Return _highlightSoftness
        End Get
        Set(value As Integer)
            _highlightSoftness = Math.Max(0, Math.Min(200, value))
            _ringDirty = True
        End Set
    End Property

    Public Property HighlightColor As Color
        Get
            Return _highlightColor
        End Get
        Set(value As Color)
            _highlightColor = value
            _ringDirty = True
        End Set
    End Property

    Public Property HighlightOpacity As Integer
        Get
            Return _highlightOpacity
        End Get
        Set(value As Integer)
            _highlightOpacity = Math.Max(0, Math.Min(100, value))
            _ringDirty = True
        End Set
    End Property

    ' Magnify style.
    Public Property MagnifyDiameter As Integer = 260
    Public Property MagnifyZoom As Double = 2.0
    Public Property MagnifyOutlineColor As Color = Color.Black
    Public Property MagnifyOutlineWidth As Single = 3.0F
#End Region

#Region "Live windows"
    Private _dot As SolidDotWindow
    Private _ring As LayeredWindow      ' Highlight: the uniform dim film + hole
    Private _mag As MagnifyWindow

    ' Highlight dim layer. The hole tile is rendered into _ringPixels once per
    ' dim-changing setting; the full-screen dim canvas is re-blitted only when its key changes.
    Private _ringPixels As Byte()
    Private _ringSize As Integer
    Private _ringDirty As Boolean = True
    Private _dimCanvasKey As String     ' bounds|size|colour|opacity; changes -> re-blit the dim canvas
    Private _lastHole As Rectangle = Rectangle.Empty
#End Region

#Region "State"
    Private _bounds As Rectangle
    Private _pos As Point
    Private _visible As Boolean
    ''' <summary>
    ''' -1 matches no PointerStyle, so the first draw after a show or hide always counts as a style
    ''' change.
    ''' </summary>
    Private _shownStyle As PointerStyle = CType(-1, PointerStyle) ' last style actually placed
#End Region

    ''' <summary>
    ''' Nothing is ignored. Values go through the setters, so clamping and the dirty flag apply.
    ''' Magnify values are auto-properties and are clamped here instead.
    ''' </summary>
    Public Sub Apply(s As AppSettings)
        If s Is Nothing Then Return
        Style = s.Style
        DotDiameter = s.CircleDiameter
        DotColor = s.CircleFill
        DotOpacity = s.CircleFillOpacity
        OutlineColor = s.CircleOutline
        OutlineWidth = s.CircleOutlineWidth

        HighlightDiameter = s.HighlightDiameter
        HighlightSoftness = s.HighlightEdgeSoftness
        HighlightColor = s.HighlightDim
        HighlightOpacity = s.HighlightDimOpacity

        MagnifyDiameter = Math.Max(40, s.MagnifyDiameter)
        MagnifyZoom = Math.Max(1.1, s.MagnifyZoom)
        MagnifyOutlineColor = s.MagnifyOutline
        MagnifyOutlineWidth = s.MagnifyOutlineWidth
    End Sub

#Region "Show / move / hide"
    Public ReadOnly Property Visible As Boolean
        Get
            Return _visible
        End Get
    End Property

    Public ReadOnly Property Bounds As Rectangle
        Get
            Return _bounds
        End Get
    End Property

    Public Sub ShowOn(bounds As Rectangle, screenPoint As Point)
        ' _bounds must be set before Clamp, which reads it.
        _bounds = bounds
        _pos = Clamp(screenPoint)
        _visible = True
        Draw(True)
    End Sub

    ''' <summary>Reposition every frame. The screen is re-captured only when the style
    ''' changes.</summary>
    Public Sub MoveTo(screenPoint As Point)
        If Not _visible Then Return
        ' A style change forces a restart, which re-captures the screen for Circle and Magnify.
        Dim restart = (_style <> _shownStyle)
        Dim p = Clamp(screenPoint)
        ' No redraw when the clamped point and the style are both unchanged.
        If p = _pos AndAlso Not restart Then Return
        _pos = p
        Draw(restart)
    End Sub

    Private Sub Draw(restart As Boolean)
        Select Case _style
            Case PointerStyle.Highlight
                HideDot() : HideMagnify() : PlaceHighlight()
            Case PointerStyle.Magnify
                HideDot() : HideHighlightWindows()
                If restart Then CaptureScreen()
                PlaceMagnify()
            Case Else ' Circle
                HideHighlightWindows() : HideMagnify()
                If restart Then CaptureScreen()
                PlaceDot()
        End Select
        _shownStyle = _style
    End Sub

    Public Sub HideOverlay()
        _visible = False
        ' Resetting the shown style makes the next draw a restart.
        _shownStyle = CType(-1, PointerStyle)
        HideDot() : HideHighlightWindows() : HideMagnify()
    End Sub
#End Region

#Region "Circle -- cursor marker"
    Private Sub PlaceDot()
        If _dot Is Nothing Then _dot = New SolidDotWindow()
        _dot.Diameter = Math.Max(4, _dotDiameter)
        _dot.FillColor = _dotColor
        _dot.FillOpacity = _dotOpacity
        _dot.OutlineColor = _outlineColor
        _dot.OutlineWidth = _outlineWidth
        _dot.Place(_pos, _bounds)
    End Sub

    Private Sub HideDot()
        If _dot IsNot Nothing AndAlso _dot.Visible Then _dot.Hide()
    End Sub
#End Region

#Region "Highlight -- uniform dim, clear hole"

    ''' <summary>Highlight is a spotlight with a feathered hole. A single full-screen
    ''' window carries the dim layer at one fixed opacity; the hole tile is blitted at the
    ''' pointer and the previous hole position is filled back in.</summary>
    Private Sub PlaceHighlight()
        ' The tile is built before the key is formed, because the key uses _ringSize, which
        ' BuildRing sets. BuildRing also clears the key so the canvas is redrawn.
        If _ringDirty OrElse _ringPixels Is Nothing Then BuildRing()
        If _ring Is Nothing Then _ring = New LayeredWindow()
        ' With an empty screen the window exists but nothing is drawn.
        If _bounds.Width <= 0 OrElse _bounds.Height <= 0 Then Return

        ' The dim layer paints as one solid surface at one fixed dim opacity. Moving the
        ' pointer fills the old hole and blits the ring tile at the new position.
        Dim dimKey = _bounds.Width & "x" & _bounds.Height & "|" & _ringSize & "|" _
                     & _highlightColor.ToArgb() & "|" & _highlightOpacity
        ' With the defaults on a 1920x1080 screen the key is "1920x1080|248|-16777216|55".
        If dimKey <> _dimCanvasKey Then
            ' On failure the key is not stored, so the next call tries again.
            If Not _ring.PrepareCanvas(_bounds.Width, _bounds.Height, DimPixel()) Then Return
            _dimCanvasKey = dimKey
            ' A fresh canvas is solid dim and has no old hole to fill.
            _lastHole = Rectangle.Empty
        End If

        Dim holeScreen = Centred(_ringSize)
        ' The window is placed at the screen origin, so screen coordinates become local. For
        ' example, with bounds.X 1920, pointer X 2100 and tile 248, X = 2100 - 124 - 1920 = 56.
        Dim holeLocal As New Rectangle(holeScreen.X - _bounds.X, holeScreen.Y - _bounds.Y,
                                       _ringSize, _ringSize)
        ' The old hole is filled before the new tile is blitted, so where the two overlap the new
        ' hole stays clear.
        If Not _lastHole.IsEmpty Then _ring.FillRect(_lastHole)
        _ring.BlitTile(_ringPixels, _ringSize, holeLocal.X, holeLocal.Y)
        _lastHole = holeLocal
        _ring.Present(_bounds, Point.Empty)
    End Sub

    ''' <summary>Premultiplied BGRA for the dim fill: the user's Highlight colour at the
    ''' user's Highlight opacity.</summary>
    Private Function DimPixel() As Byte()
        ' This alpha formula must stay the same as peak in BuildRing, so the tile's outer pixels
        ' match the canvas exactly. Opaque black at 55 gives a = 0.55 and an alpha byte of 140.
        Dim a = (_highlightColor.A / 255.0) * (_highlightOpacity / 100.0)
        If a < 0 Then a = 0
        If a > 1 Then a = 1
        Return New Byte() {ToByte(_highlightColor.B * a), ToByte(_highlightColor.G * a),
                           ToByte(_highlightColor.R * a), ToByte(a * 255.0)}
    End Function

    Private Sub HideHighlightWindows()
        If _ring IsNot Nothing AndAlso _ring.Visible Then _ring.Hide()
    End Sub

    ''' <summary>Render the hole tile once: clear inside the hole, ramping across the
    ''' feather up to the full dim colour and opacity outside it, premultiplied BGRA.</summary>
    Private Sub BuildRing()
        Dim diameter = Math.Max(20, _highlightDiameter)
        Dim feather = _highlightSoftness
        ' The feather sits on both sides, plus a 4-px margin: with the defaults, 220 + 24 + 4 =
        ' 248.
        Dim tile = diameter + 2 * feather + 4
        ' New bytes are zero, which is fully transparent, so the pixels skipped below stay clear.
        Dim px(tile * tile * 4 - 1) As Byte

        Dim cx = tile / 2.0, edge = diameter / 2.0
        Dim peak = (_highlightColor.A / 255.0) * (_highlightOpacity / 100.0)

        For y = 0 To tile - 1
            For x = 0 To tile - 1
                ' Sampling at pixel centres keeps the circle symmetric.
                Dim fx = (x + 0.5) - cx, fy = (y + 0.5) - cx
                Dim d = Math.Sqrt(fx * fx + fy * fy)
                Dim cov As Double
                ' With no feather the edge gets about one pixel of anti-aliasing (coverage 0.5 at
                ' the edge). Otherwise coverage ramps from 0 at the edge to 1 at edge + feather:
                ' with feather 12, d = edge + 6 gives 0.5.
                If feather <= 0 Then cov = Saturate(d - edge + 0.5) Else cov = Saturate((d - edge) / feather)
                Dim a = peak * cov
                If a <= 0 Then Continue For
                Dim o = (y * tile + x) * 4
                px(o) = ToByte(_highlightColor.B * a)
                px(o + 1) = ToByte(_highlightColor.G * a)
                px(o + 2) = ToByte(_highlightColor.R * a)
                px(o + 3) = ToByte(a * 255.0)
            Next
        Next

        _ringPixels = px
        _ringSize = tile
        _ringDirty = False
        _dimCanvasKey = Nothing   ' the cut knobs changed -> re-blit the dim canvas
    End Sub
#End Region

#Region "Magnify -- capture-and-re-render"

    ' One desktop capture of the target screen, taken when the style is (re)started;
    ' the lens-sized window displays a zoomed part of that buffer.

    Private Sub CaptureScreen()
        If _mag Is Nothing Then _mag = New MagnifyWindow()
        If _dot Is Nothing Then _dot = New SolidDotWindow()

        ' Never photograph the overlay into its own magnified image (infinite mirror).
        Dim hadWindows = _dot.Visible OrElse _mag.Visible OrElse (_ring IsNot Nothing AndAlso _ring.Visible)
        HideDot() : HideHighlightWindows() : HideMagnify()
        If hadWindows Then Thread.Sleep(40)  ' let DWM composite the frame without them

        Dim shot As Bitmap = Nothing
        Try
            ' Bitmap rejects zero sizes, so each side is at least 1.
            shot = New Bitmap(Math.Max(1, _bounds.Width), Math.Max(1, _bounds.Height),
                              Imaging.PixelFormat.Format32bppPArgb)
            Using g = Graphics.FromImage(shot)
                g.CopyFromScreen(_bounds.Location, Point.Empty, _bounds.Size, CopyPixelOperation.SourceCopy)
            End Using
        Catch
            If shot IsNot Nothing Then shot.Dispose()
            shot = Nothing
        End Try

        ' Circle also receives the capture, through the dot window.
        If _style = PointerStyle.Magnify Then _mag.SetShot(shot, _bounds) Else _dot.SetShot(shot, _bounds)
    End Sub

    ''' <summary>Size and place the lens window around the pointer.</summary>
    Private Sub PlaceMagnify()
        If _mag Is Nothing Then _mag = New MagnifyWindow()
        _mag.Diameter = Math.Max(40, MagnifyDiameter)
        _mag.Zoom = MagnifyZoom
        _mag.OutlineColor = MagnifyOutlineColor
        _mag.OutlineWidth = MagnifyOutlineWidth
        ' Clip the lens region (plus a 1-px edge margin for the outline stroke) to the screen.
        Dim captured = Rectangle.Intersect(Centred(_mag.Diameter + 2), _bounds)
        _mag.Place(_pos, captured)
    End Sub

    Private Sub HideMagnify()
        If _mag IsNot Nothing AndAlso _mag.Visible Then _mag.Hide()
    End Sub
#End Region

    Private Function Centred(size As Integer) As Rectangle
        ' With integer halving, an odd size puts the extra pixel on the right and bottom side.
        Return New Rectangle(_pos.X - size \ 2, _pos.Y - size \ 2, size, size)
    End Function

    Private Function Clamp(p As Point) As Point
        ' Without valid bounds the point passes through unchanged.
        If _bounds.Width <= 0 OrElse _bounds.Height <= 0 Then Return p
        ' Right and Bottom are exclusive, so on a screen 1920 wide starting at 0 the largest X is
        ' 1919.
        Return New Point(Math.Max(_bounds.Left, Math.Min(_bounds.Right - 1, p.X)),
                         Math.Max(_bounds.Top, Math.Min(_bounds.Bottom - 1, p.Y)))
    End Function

    Private Shared Function Saturate(v As Double) As Double
        If v < 0 Then Return 0
        If v > 1 Then Return 1
        Return v
    End Function

    Private Shared Function ToByte(v As Double) As Byte
        If v <= 0 Then Return 0
        If v >= 255 Then Return 255
        ' Math.Round rounds halves to even: 126.5 gives 126 and 127.5 gives 128.
        Return CByte(Math.Round(v))
    End Function

#Region "Dispose"
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If _dot IsNot Nothing Then _dot.Dispose()
            If _ring IsNot Nothing Then _ring.Dispose()
            If _mag IsNot Nothing Then _mag.Dispose()
        Catch
        End Try
        ' The fields are cleared even when a Dispose call throws.
        _dot = Nothing : _ring = Nothing : _mag = Nothing
    End Sub
#End Region

End Class
