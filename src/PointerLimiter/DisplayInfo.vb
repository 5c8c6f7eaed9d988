Imports System.Drawing

''' <summary>
''' One monitor, with a readable name where one is known.
''' </summary>
Public Class DisplayInfo
    Public Property DeviceName As String           ' \\.\DISPLAYn
    Public Property FriendlyName As String
    Public Property Bounds As Rectangle
    Public Property IsPrimary As Boolean

    ''' <summary>Localisable text of the "primary" tag.</summary>
    Public Shared PrimaryLabel As String = "primary"

    Public ReadOnly Property ShortName As String
        Get
            ' Falls back to DeviceName, so the text is empty only when both names are empty.
            If Not String.IsNullOrEmpty(FriendlyName) Then Return FriendlyName
            Return DeviceName
        End Get
    End Property

    Public ReadOnly Property MenuText As String
        Get
            ' The result looks like "\\.\DISPLAY2  (1920×1080, primary)", with two spaces before
            ' the bracket.
            Return $"{ShortName}  ({Bounds.Width}×{Bounds.Height}{If(IsPrimary, ", " & PrimaryLabel, "")})"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return MenuText
    End Function
End Class
