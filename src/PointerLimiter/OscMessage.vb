Imports System.Globalization

''' <summary>One OSC message: its address, its arguments (Integer, Single or String) and who sent it.</summary>
Public NotInheritable Class OscMessage

    Friend Sub New(address As String, from As String)
        Me.Address = address
        Me.From = from
    End Sub

    ''' <summary>The OSC address pattern, e.g. /pointer/vibrate.</summary>
    Public ReadOnly Property Address As String
    ''' <summary>The sending endpoint's IP address.</summary>
    Public ReadOnly Property From As String
    Friend ReadOnly Property Arguments As New List(Of Object)()

    ''' <summary>An int argument as is, a float one rounded; <paramref name="fallback"/> when the
    ''' argument is missing or not a number.</summary>
    Public Function IntAt(index As Integer, fallback As Integer) As Integer
        If index < 0 OrElse index >= Arguments.Count Then Return fallback
        Dim value = Arguments(index)
        If TypeOf value Is Integer Then Return CInt(value)
        If TypeOf value Is Single Then
            Dim f = CSng(value)
            If Single.IsNaN(f) OrElse Math.Abs(f) > Integer.MaxValue Then Return fallback
            Return CInt(Math.Round(f))
        End If
        Return fallback
    End Function

    Public Overrides Function ToString() As String
        Dim parts As New List(Of String) From {Address}
        For Each value In Arguments
            parts.Add(Convert.ToString(value, CultureInfo.InvariantCulture))
        Next
        Return String.Join(" ", parts)
    End Function

End Class
