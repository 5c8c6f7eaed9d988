' Turns per-user start at logon on or off by adding or removing one named value under the current
' user's Run registry key, and reports whether that value exists.
Imports Microsoft.Win32
Imports System.Reflection

''' <summary>Manages the HKCU\...\Run auto-start entry.</summary>
Public NotInheritable Class AutoStart

    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const ValueName As String = "EA Pointer Limiter"

    Private Sub New()
    End Sub

    Public Shared Function IsEnabled() As Boolean
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey, False)
                If key Is Nothing Then Return False
                Return key.GetValue(ValueName) IsNot Nothing
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub SetEnabled(enabled As Boolean)
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey, True)
                If key Is Nothing Then Return
                If enabled Then
                    ' The path is wrapped in quotes so that a location containing spaces is read
                    ' as one command.
                    key.SetValue(ValueName, """" & Assembly.GetEntryAssembly().Location & """")
                Else
                    ' Passing False means a value that is already absent is not treated as an
                    ' error.
                    key.DeleteValue(ValueName, False)
                End If
            End Using
        Catch
        End Try
    End Sub
End Class
