Partial Class LicenseDialog
    Inherits Form

    Private ReadOnly _status As New Label()
    Private ReadOnly _keyLabel As New Label()
    Private ReadOnly _key As New TextBox()
    Private ReadOnly _activate As New Button()
    Private ReadOnly _message As New Label()
    Private ReadOnly _howTo As New Label()
    Private ReadOnly _detail As New Label()
    Private ReadOnly _buy As New Button()
    Private ReadOnly _close As New Button()
End Class
