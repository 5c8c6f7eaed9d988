''' <summary>
''' Parses hex text into a byte pattern in which each position is either a required byte value or a
''' wildcard, and tests whether byte arrays begin with it. Parse fills the paired value and mask
''' arrays position by position, and Matches compares only the positions whose mask is True.
''' </summary>
Public NotInheritable Class BytePattern
    Private ReadOnly _values As Byte()
    Private ReadOnly _mask As Boolean()

    Private Sub New(values As Byte(), mask As Boolean())
        _values = values
        _mask = mask
    End Sub

    Public Shared Function Parse(pattern As String) As BytePattern
        If String.IsNullOrWhiteSpace(pattern) Then Return Nothing
        ' Spaces, commas and hyphens all separate tokens, so "A1-??,03" and "A1 ?? 03" parse the
        ' same way.
        Dim tokens = pattern.Split(New Char() {" "c, ","c, "-"c}, StringSplitOptions.RemoveEmptyEntries)

        Dim bytes(tokens.Length - 1) As Byte
        Dim maskArr(tokens.Length - 1) As Boolean
        For i = 0 To tokens.Length - 1
            Dim tok = tokens(i).Trim()

            If tok = "??" OrElse tok = "*" Then
                maskArr(i) = False ' don't care
            Else
                maskArr(i) = True
                ' Any non-wildcard token must be hex that fits in one byte, or Convert.ToByte
                ' throws.
                bytes(i) = Convert.ToByte(tok, 16)
            End If
        Next

        Return New BytePattern(bytes, maskArr)
    End Function

    Public Function Matches(data As Byte()) As Boolean
        ' Only the first pattern-length bytes are checked, so longer data matches by prefix: "A1
        ' ?? 03" matches A1 7F 03 10.
        If data Is Nothing OrElse data.Length < _values.Length Then
            Return False
        End If

        For i = 0 To _values.Length - 1
            If _mask(i) AndAlso data(i) <> _values(i) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
