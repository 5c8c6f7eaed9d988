Imports System.Globalization

''' <summary>A single HTTP GET request to the trigger: the path, the query parameters, and who sent it.
''' Set Handled when the command was recognized here; the server then answers 200. An unhandled request yields 404.</summary>
Public NotInheritable Class HttpTriggerRequest

    Public Sub New(path As String, query As Dictionary(Of String, String), from As String)
        Me.Path = path
        Me.Query = query
        Me.From = from
    End Sub

    ''' <summary>The request path as sent, URL-decoded, without the query string - e.g. /cursor.</summary>
    Public ReadOnly Property Path As String
    ''' <summary>The query parameters, keys matched case-insensitively.</summary>
    Public ReadOnly Property Query As Dictionary(Of String, String)
    ''' <summary>The sending endpoint's IP address.</summary>
    Public ReadOnly Property From As String
    ''' <summary>Set True when the command has been recognized and executed; controls the response (200 vs 404).</summary>
    Public Property Handled As Boolean

    ''' <summary>Reads a query parameter as an integer; <paramref name="fallback"/> on absence or a bad value.</summary>
    Public Function IntOf(key As String, fallback As Integer) As Integer
        Dim raw As String = Nothing
        If Not Query.TryGetValue(key, raw) Then Return fallback
        Dim value As Integer
        If Integer.TryParse(raw, NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return value
        Return fallback
    End Function

    Public Overrides Function ToString() As String
        If Query.Count = 0 Then Return Path
        Dim parts As New List(Of String)()
        For Each pair In Query
            parts.Add(pair.Key & "=" & pair.Value)
        Next
        Return Path & "?" & String.Join("&", parts.ToArray())
    End Function

End Class
