''' <summary>
''' Event argument types carry either a pointer movement delta or a raw device report made of a
''' device name, a report type and its payload bytes. Each value is set once in its constructor and
''' is exposed only through read-only properties. ToHex renders the payload as text.
''' </summary>
Public Class SpotlightMoveEventArgs
    Inherits EventArgs

    Private _DeltaX As Integer
    Private _DeltaY As Integer

    Public ReadOnly Property DeltaX As Integer
        Get
            Return _DeltaX
        End Get
    End Property

    Public ReadOnly Property DeltaY As Integer
        Get
            Return _DeltaY
        End Get
    End Property

    Public Sub New(dx As Integer, dy As Integer)
        _DeltaX = dx
        _DeltaY = dy
    End Sub
End Class

Public Class SpotlightRawReportEventArgs
    Inherits EventArgs

    Private _DeviceName As String
    Private _ReportType As Integer
    Private _Data As Byte()

    Public ReadOnly Property DeviceName As String
        Get
            Return _DeviceName
        End Get
    End Property

    Public ReadOnly Property ReportType As Integer
        Get
            Return _ReportType
        End Get
    End Property

    Public ReadOnly Property Data As Byte()
        Get
            Return _Data
        End Get
    End Property

    Public Sub New(deviceName As String, reportType As Integer, data() As Byte)
        _DeviceName = deviceName
        _ReportType = reportType
        ' The array is stored by reference, so the caller's later changes to it show through Data.
        _Data = data
    End Sub

    Public Function ToHex() As String
        ' A null payload gives an empty string instead of throwing.
        If Data Is Nothing Then
            Return String.Empty
        End If

        ' Each byte takes two uppercase hex digits plus a space, which gives the three characters
        ' per byte reserved here. TrimEnd removes the final space, so {10, 255} gives "0A FF".
        Dim sb As New System.Text.StringBuilder(Data.Length * 3)

        For Each value In Data
            sb.Append(value.ToString("X2")).Append(" "c)
        Next

        Return sb.ToString().TrimEnd()
    End Function
End Class
