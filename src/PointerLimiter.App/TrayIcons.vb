' Supplies the tray and window icon for an active or inactive state, loading the embedded icon
' resource at the system small-icon size and caching each result in a shared field until Release
' clears it. The inactive icon is that resource redrawn with its alpha scaled to 45%, and a
' missing or unreadable resource gives a drawn ring-and-dot icon instead. Icons built from bitmaps
' have their native handles recorded so Release can destroy them, which leaves earlier returned
' icons unusable.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
''' <summary>
''' Tray / window icon set. The active icon is the embedded PridaTor.ico.
''' The inactive icon is the same file faded to ~45% opacity.
''' </summary>
Friend NotInheritable Class TrayIcons
    Private Const ResourceName As String = "PridaTor.ico"

    Private Shared _active As Icon
    Private Shared _inactive As Icon

    Private Sub New()
    End Sub

    ''' <summary>Returns the icon to use for the given activity state.</summary>
    Public Shared Function Build(active As Boolean) As Icon
        ' Each state is built on first request and the same instance is returned afterwards, so
        ' every caller shares one object.
        If active Then
            If _active Is Nothing Then _active = LoadActive()
            Return _active
        Else
            If _inactive Is Nothing Then _inactive = LoadInactive()
            Return _inactive
        End If
    End Function

    ''' <summary>Resets cached icons and destroys the icon handles created here.</summary>
    Public Shared Sub Release()
        _active = Nothing
        _inactive = Nothing
        ' Only handles made by FromBitmap are listed, so the resource-loaded active icon is only
        ' dropped here, not destroyed.
        For Each h In _ownedHandles
            Try
                DestroyIcon(h)
            Catch
            End Try
        Next
        _ownedHandles.Clear()
    End Sub

    Private Shared ReadOnly Property TraySize As Size
        Get
            Dim s = SystemInformation.SmallIconSize
            ' A non-positive system size falls back to 16 by 16.
            If s.Width <= 0 OrElse s.Height <= 0 Then Return New Size(16, 16)
            Return s
        End Get
    End Property

    Private Shared Function OpenResource() As Stream
        Return Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceName)
    End Function

    Private Shared Function LoadActive() As Icon
        Try
            ' A null stream, meaning the resource is absent, or any exception while reading falls
            ' through to the drawn fallback.
            Using s = OpenResource()
                If s IsNot Nothing Then
                    Dim sz = TraySize
                    Return New Icon(s, sz.Width, sz.Height)
                End If
            End Using
        Catch
        End Try
        Return DrawFallback(True)
    End Function

    Private Shared Function LoadInactive() As Icon
        Try
            Using s = OpenResource()
                If s IsNot Nothing Then
                    Dim sz = TraySize
                    Using baseIcon As New Icon(s, sz.Width, sz.Height)
                        ' The bitmap from ToBitmap is disposed inside Fade. GetHicon copies the
                        ' pixels into a new handle, so faded can be disposed straight after.
                        Using faded As Bitmap = Fade(baseIcon.ToBitmap(), 0.45F)
                            Return FromBitmap(faded)
                        End Using
                    End Using
                End If
            End Using
        Catch
        End Try
        Return DrawFallback(False)
    End Function

    ''' <summary>Returns a copy of the bitmap with every pixel's alpha multiplied by factor.</summary>
    Private Shared Function Fade(source As Bitmap, factor As Single) As Bitmap
        Dim result As New Bitmap(source.Width, source.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(result)
            g.Clear(Color.Transparent)
            Dim fadeMatrix As New Imaging.ColorMatrix()
            ' Matrix33 maps alpha to alpha with the other entries left as identity, so a pixel of
            ' alpha 200 becomes 90 at 0.45 while its colour channels stay unchanged.
            fadeMatrix.Matrix33 = factor ' scale alpha channel
            Using attributes As New Imaging.ImageAttributes()
                attributes.SetColorMatrix(fadeMatrix)
                g.DrawImage(source,
                            New Rectangle(0, 0, result.Width, result.Height),
                            0, 0, source.Width, source.Height,
                            GraphicsUnit.Pixel, attributes)
            End Using
        End Using
        ' Fade takes ownership of source, so callers must not use it afterwards.
        source.Dispose()
        Return result
    End Function

    Private Shared ReadOnly _ownedHandles As New List(Of IntPtr)()

    Private Shared Function FromBitmap(bmp As Bitmap) As Icon
        Dim h As IntPtr = bmp.GetHicon()
        _ownedHandles.Add(h)
        ' Icon.FromHandle does not own the handle; Release destroys it.
        Return Icon.FromHandle(h)
    End Function

    ''' <summary>Fallback: a white ring with a yellowish dot.</summary>
    Private Shared Function DrawFallback(active As Boolean) As Icon
        ' Always drawn at 32 by 32 regardless of TraySize: the outer ring spans 2 to 29, the inner
        ' ring 8 to 23, and the dot 12 to 20, all centred on 16.
        Dim sz As Integer = 32
        Using bmp As New Bitmap(sz, sz, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(Color.Transparent)

                ' Inactive colours use alpha 140 of 255, about 55% opacity, and a grey dot in
                ' place of the yellow one.
                Dim ringColor As Color = If(active,
                    Color.FromArgb(255, 255, 255, 255), Color.FromArgb(140, 255, 255, 255))
                Dim dotColor As Color = If(active,
                    Color.FromArgb(255, 255, 205, 0), Color.FromArgb(140, 190, 190, 190))

                Using pen As New Pen(ringColor, 2.5F)
                    g.DrawEllipse(pen, 2, 2, sz - 5, sz - 5)
                    g.DrawEllipse(pen, 8, 8, sz - 17, sz - 17)
                End Using

                Using br As New SolidBrush(dotColor)
                    g.FillEllipse(br, 12, 12, 8, 8)
                End Using
            End Using

            Return FromBitmap(bmp)
        End Using
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function
End Class
