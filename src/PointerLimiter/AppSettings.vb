' Holds the user's settings as one XML-serialized object in a folder under the roaming
' application-data directory. Property initializers supply the defaults, so a missing or partial
' file still yields usable values. Load reads and deserializes the file and falls back to a fresh
' default instance on any failure. Save writes the current object back, creating the folder first.
' Colors are stored as integer ARGB values, with non-serialized Color wrappers over them, and
' Clone gives an independent copy.
Imports System.Drawing
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' User settings, persisted in %AppData%\EA Pointer Limiter\settings.xml.
''' </summary>
<XmlRoot("EAPointerLimiter")>
Public Class AppSettings
    ' Plain public properties so the XmlSerializer is happy.
    Public Property DisplayDeviceName As String
    Public Property Language As String = String.Empty
    Public Property IgnoreSpotlightClick As Boolean = True

    ' OSC input for vibration requests.
    Public Property OscEnabled As Boolean = True
    Public Property OscPort As Integer = 9000
    Public Property OscVibrateAddress As String = "/pointer/vibrate"

    ' HTTP input for vibration requests.
    Public Property HttpEnabled As Boolean = False
    Public Property HttpPort As Integer = 9010
    Public Property HttpVibratePath As String = "/vibrate"

    Public Property Sensitivity As Double = 1.0

    Public Property DriftX As Double
    Public Property DriftY As Double

    ' ---- Pointer decoration (the overlay shape) ----
    Public Property Style As PointerStyle = PointerStyle.Circle
    Public Property CircleDiameter As Integer = 34
    ''' <summary>
    ''' ToArgb packs alpha, red, green and blue into one Int32, so this default is &amp;HFFFFD600,
    ''' which is -10752 as a signed Integer and is the number written to the XML.
    ''' </summary>
    Public Property CircleFillArgb As Integer = Color.FromArgb(255, 214, 0).ToArgb()
    Public Property CircleFillOpacity As Integer = 100
    Public Property CircleOutlineArgb As Integer = Color.Black.ToArgb()
    Public Property CircleOutlineWidth As Single = 3.0F
    Public Property HighlightDiameter As Integer = 220
    Public Property HighlightDimOpacity As Integer = 55
    Public Property HighlightDimArgb As Integer = Color.Black.ToArgb()
    Public Property HighlightEdgeSoftness As Integer = 12
    Public Property MagnifyDiameter As Integer = 260
    Public Property MagnifyZoom As Double = 2.0
    Public Property MagnifyOutlineArgb As Integer = Color.Black.ToArgb()
    Public Property MagnifyOutlineWidth As Single = 3.0F

    ''' <summary>
    ''' Color itself is kept out of the XML. The getter and setter read and write the ARGB integer
    ''' above, so a round trip keeps alpha as well as RGB; the same pattern applies to the three
    ''' wrappers below.
    ''' </summary>
    <XmlIgnore>
    Public Property CircleFill As Color
        Get
            Return Color.FromArgb(CircleFillArgb)
        End Get
        Set(value As Color)
            CircleFillArgb = value.ToArgb()
        End Set
    End Property

    <XmlIgnore>
    Public Property CircleOutline As Color
        Get
            Return Color.FromArgb(CircleOutlineArgb)
        End Get
        Set(value As Color)
            CircleOutlineArgb = value.ToArgb()
        End Set
    End Property

    <XmlIgnore>
    Public Property HighlightDim As Color
        Get
            Return Color.FromArgb(HighlightDimArgb)
        End Get
        Set(value As Color)
            HighlightDimArgb = value.ToArgb()
        End Set
    End Property

    <XmlIgnore>
    Public Property MagnifyOutline As Color
        Get
            Return Color.FromArgb(MagnifyOutlineArgb)
        End Get
        Set(value As Color)
            MagnifyOutlineArgb = value.ToArgb()
        End Set
    End Property

    Public Shared ReadOnly Property FolderPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EA Pointer Limiter")
        End Get
    End Property

    Public Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(FolderPath, "settings.xml")
        End Get
    End Property

    ''' <summary>
    ''' A missing file, any exception while opening or deserializing, or a result that is not an
    ''' AppSettings all end in a new default instance, so callers always receive a non-null object.
    ''' </summary>
    Public Shared Function Load() As AppSettings
        Try
            If File.Exists(FilePath) Then
                Dim serializer As New XmlSerializer(GetType(AppSettings))
                Using fileStream As FileStream = File.OpenRead(FilePath)
                    Dim loaded As AppSettings = TryCast(serializer.Deserialize(fileStream), AppSettings)
                    If loaded IsNot Nothing Then Return loaded
                End Using
            End If
        Catch
            ' Corrupt / unreadable settings: fall back to defaults.
        End Try
        Return New AppSettings()
    End Function

    Public Sub Save()
        ' Any failure is swallowed, so the caller is not told when the in-memory settings differ
        ' from what is on disk.
        Try
            ' CreateDirectory does nothing when the folder already exists, so calling it on every
            ' save is harmless; File.Create then truncates any older file before writing.
            Directory.CreateDirectory(FolderPath)
            Dim serializer As New XmlSerializer(GetType(AppSettings))
            Using fileStream As FileStream = File.Create(FilePath)
                serializer.Serialize(fileStream, Me)
            End Using
        Catch
            ' Best-effort persistence.
        End Try
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, but every member is a String or a value type, so
    ''' changing a property on the copy leaves the original untouched.
    ''' </summary>
    Public Function Clone() As AppSettings
        Return DirectCast(MemberwiseClone(), AppSettings)
    End Function
End Class
