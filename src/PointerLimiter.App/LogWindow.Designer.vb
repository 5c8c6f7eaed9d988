Imports System.Windows.Forms

Partial Class LogWindow
    Inherits Form

    Private ReadOnly _text As New TextBox()
    Private ReadOnly _btnClear As New Button()
    Private ReadOnly _btnFolder As New Button()

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                If _file IsNot Nothing Then
                    _file.Dispose()
                End If
            Catch
            End Try
            _file = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
