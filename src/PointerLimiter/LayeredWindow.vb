' Shows a 32-bit premultiplied BGRA bitmap in a top-most window that takes no clicks and is never
' activated, using UpdateLayeredWindow. The pixels live in a top-down DIB section selected into a
' memory DC. EnsureSurface rebuilds that surface whenever the size changes, and ReleaseSurface
' frees it. Callers either copy a whole frame with SetSurface, or build one with PrepareCanvas
' followed by FillRect and BlitTile. They then call Present, which moves the window and pushes the
' surface to the screen.
Imports System.Runtime.InteropServices

Friend NotInheritable Class LayeredWindow
    Inherits Form

    Private _hdc As IntPtr
    Private _hBitmap As IntPtr
    Private _oldBitmap As IntPtr
    Private _bits As IntPtr
    Private _w As Integer
    Private _h As Integer
    ''' <summary>
    ''' One scanline of the backdrop colour, built by PrepareCanvas. ReleaseSurface clears it, so
    ''' FillRect does nothing after a resize until PrepareCanvas runs again.
    ''' </summary>
    Private _fillRow As Byte()

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' WS_EX_LAYERED | WS_EX_TRANSPARENT | WS_EX_NOACTIVATE | WS_EX_TOOLWINDOW,
            ' so it never takes activation, focus or clicks.
            cp.ExStyle = cp.ExStyle Or &H80000 Or &H20 Or &H8000000 Or &H80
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
        Text = "SpotlightOverlay"
    End Sub

    '' Copies premultiplied BGRA pixels into the surface.
    Public Sub SetSurface(pixels As Byte(), width As Integer, height As Integer)
        If pixels Is Nothing OrElse width <= 0 OrElse height <= 0 Then Return
        EnsureSurface(width, height)
        If _bits = IntPtr.Zero Then Return
        ' The copy is capped at the smaller of the array and the surface. For a 100x50 surface, at
        ' most 20000 bytes are copied.
        Marshal.Copy(pixels, 0, _bits, Math.Min(pixels.Length, width * height * 4))
    End Sub

    Public Sub Present(target As Rectangle, source As Point)
        If target.Width <= 0 OrElse target.Height <= 0 Then
            If Visible Then Hide()
            Return
        End If
        ' Reading Handle creates the window handle if it does not exist yet. Nothing is shown
        ' until a surface has been built.
        If Handle = IntPtr.Zero OrElse _hdc = IntPtr.Zero Then Return

        SetBounds(target.X, target.Y, target.Width, target.Height)

        Dim dstPos As New NativePoint With {.X = target.X, .Y = target.Y}
        Dim dstSize As New NativeSize With {.Width = target.Width, .Height = target.Height}
        ' This is the surface point that lands on the window's top-left, so a surface larger than
        ' target is shown only in part.
        Dim srcPos As New NativePoint With {.X = source.X, .Y = source.Y}
        ' Per-pixel alpha (AlphaFormat 1) requires premultiplied colour values in the surface.
        Dim blend As New BLENDFUNCTION With {
            .BlendOp = 0,
            .BlendFlags = 0,
            .SourceConstantAlpha = 255,
            .AlphaFormat = 1
        }

        ' 0 = AC_SRC_OVER, 1 = AC_SRC_ALPHA, 2 = ULW_ALPHA
        NativeMethods.UpdateLayeredWindow(Handle, IntPtr.Zero, dstPos, dstSize,
                                          _hdc, srcPos, 0, blend, 2)
        If Not Visible Then Show()
    End Sub

    '' Fills the whole surface with the opaque backdrop (BlitTile then draws
    '' the tiles over it). Returns False on an allocation/invalid failure.
    Public Function PrepareCanvas(width As Integer, height As Integer, fill As Byte()) As Boolean
        If width <= 0 OrElse height <= 0 OrElse fill Is Nothing OrElse fill.Length < 4 Then Return False
        EnsureSurface(width, height)
        If _bits = IntPtr.Zero Then Return False

        '' Build one BGRA scanline, then copy it down every row
        _fillRow = New Byte(width * 4 - 1) {}
        For i = 0 To width - 1
            _fillRow(i * 4) = fill(0)
            _fillRow(i * 4 + 1) = fill(1)
            _fillRow(i * 4 + 2) = fill(2)
            _fillRow(i * 4 + 3) = fill(3)
        Next
        For y = 0 To height - 1
            ' Row y starts at byte y*width*4. Here width equals _w, because EnsureSurface just
            ' ran.
            Marshal.Copy(_fillRow, 0, IntPtr.Add(_bits, y * width * 4), width * 4)
        Next
        Return True
    End Function

    '' Fills the part of r that lies on the surface with the backdrop.
    Public Sub FillRect(r As Rectangle)
        If _bits = IntPtr.Zero OrElse _fillRow Is Nothing Then Return
        Dim clip As Rectangle = Rectangle.Intersect(r, New Rectangle(0, 0, _w, _h))
        If clip.Width <= 0 OrElse clip.Height <= 0 Then Return
        Dim byteWidth As Integer = clip.Width * 4
        For y = clip.Y To clip.Bottom - 1
            ' The offset is counted in whole surface rows. For example, _w=100, y=3 and clip.X=10
            ' give (300+10)*4 = 1240. _fillRow spans the full surface width, so byteWidth always
            ' fits inside it.
            Marshal.Copy(_fillRow, 0, IntPtr.Add(_bits, (y * _w + clip.X) * 4), byteWidth)
        Next
    End Sub

    '' Copies a tileSize×tileSize BGRA tile to (dstX,dstY), clipped to the surface.
    Public Sub BlitTile(tile As Byte(), tileSize As Integer, dstX As Integer, dstY As Integer)
        If _bits = IntPtr.Zero OrElse tile Is Nothing OrElse tileSize <= 0 Then Return
        Dim clip As Rectangle = Rectangle.Intersect(New Rectangle(dstX, dstY, tileSize, tileSize),
                                                    New Rectangle(0, 0, _w, _h))
        If clip.Width <= 0 OrElse clip.Height <= 0 Then Return
        Dim byteWidth As Integer = clip.Width * 4
        For y = clip.Y To clip.Bottom - 1
            ' src = the same row and column offset inside the tile
            Dim src As Integer = ((y - dstY) * tileSize + (clip.X - dstX)) * 4
            ' Example: tileSize=32 at dstX=-5, dstY=0 clips to clip.X=0 and a width of 27. Row y=2
            ' then reads from (2*32+5)*4 = 276.
            Marshal.Copy(tile, src, IntPtr.Add(_bits, (y * _w + clip.X) * 4), byteWidth)
        Next
    End Sub

    Private Sub EnsureSurface(width As Integer, height As Integer)
        ' The existing surface is reused only at the same size. Otherwise it is freed and its
        ' pixels are lost.
        If _hdc <> IntPtr.Zero AndAlso width = _w AndAlso height = _h Then Return
        ReleaseSurface()

        Dim screenDc As IntPtr = NativeMethods.GetDC(IntPtr.Zero)
        Try
            _hdc = NativeMethods.CreateCompatibleDC(screenDc)
            If _hdc = IntPtr.Zero Then Return

            ' A negative height makes the rows top-down, which matches the y*_w offsets used by
            ' every copy.
            Dim bih As New BITMAPINFOHEADER With {
                .biSize = CUInt(Marshal.SizeOf(GetType(BITMAPINFOHEADER))),
                .biWidth = width,
                .biHeight = -height,        ' top-down rows
                .biPlanes = 1,
                .biBitCount = 32,
                .biCompression = 0UI        ' BI_RGB
            }
            ' 0 = DIB_RGB_COLORS
            _hBitmap = NativeMethods.CreateDIBSection(_hdc, bih, 0UI,
                                                      _bits, IntPtr.Zero, 0UI)
            ' Releasing here also deletes the new DC, so _bits stays zero and callers return
            ' early.
            If _hBitmap = IntPtr.Zero Then
                ReleaseSurface()
                Return
            End If

            ' The previous bitmap is kept so ReleaseSurface can select it back before deleting the
            ' DC.
            _oldBitmap = NativeMethods.SelectObject(_hdc, _hBitmap)
            _w = width
            _h = height
        Finally
            ' The screen DC is only a template for the memory DC and is released on every path.
            NativeMethods.ReleaseDC(IntPtr.Zero, screenDc)
        End Try
    End Sub

    Private Sub ReleaseSurface()
        Try
            If _hdc <> IntPtr.Zero Then
                ' The DIB is selected out first, because a bitmap still selected into a DC cannot
                ' be deleted.
                If _oldBitmap <> IntPtr.Zero Then NativeMethods.SelectObject(_hdc, _oldBitmap)
                NativeMethods.DeleteDC(_hdc)
            End If
            If _hBitmap <> IntPtr.Zero Then NativeMethods.DeleteObject(_hBitmap)
        Catch
        End Try
        ' The fields are cleared even if a native call threw, so the next EnsureSurface always
        ' rebuilds.
        _hdc = IntPtr.Zero
        _hBitmap = IntPtr.Zero
        _oldBitmap = IntPtr.Zero
        _bits = IntPtr.Zero
        _fillRow = Nothing
        _w = 0
        _h = 0
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The native DC and bitmap are freed only on an explicit Dispose, not during finalisation.
        If disposing Then ReleaseSurface()
        MyBase.Dispose(disposing)
    End Sub
End Class
