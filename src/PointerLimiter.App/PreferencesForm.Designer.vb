Partial Friend Class PreferencesForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _style As New ComboBox()
    Private ReadOnly _preview As New Panel()

    Private ReadOnly _grpCircle As New GroupBox()
    Private ReadOnly _circleDiameter As New NumericUpDown()
    Private ReadOnly _circleFill As New Button()
    Private ReadOnly _circleFillOpacity As New NumericUpDown()
    Private ReadOnly _circleOutline As New Button()
    Private ReadOnly _circleOutlineWidth As New NumericUpDown()

    Private ReadOnly _grpHighlight As New GroupBox()
    Private ReadOnly _highlightDiameter As New NumericUpDown()
    Private ReadOnly _highlightColor As New Button()
    Private ReadOnly _highlightOpacity As New NumericUpDown()
    Private ReadOnly _highlightSoftness As New NumericUpDown()

    Private ReadOnly _grpMagnify As New GroupBox()
    Private ReadOnly _magnifyDiameter As New NumericUpDown()
    Private ReadOnly _magnifyZoom As New NumericUpDown()
    Private ReadOnly _magnifyOutline As New Button()
    Private ReadOnly _magnifyOutlineWidth As New NumericUpDown()

    Private ReadOnly _sensitivity As New NumericUpDown()
    Private ReadOnly _ignoreClick As New CheckBox()
    Private ReadOnly _clickHint As New Label()

    Private ReadOnly _oscEnabled As New CheckBox()
    Private ReadOnly _oscHint As New Label()
    Private ReadOnly _oscPort As New NumericUpDown()
    Private ReadOnly _oscAddress As New TextBox()

    Private ReadOnly _httpEnabled As New CheckBox()
    Private ReadOnly _httpHint As New Label()
    Private ReadOnly _httpPort As New NumericUpDown()
    Private ReadOnly _httpPath As New TextBox()

    Private ReadOnly _driftX As New NumericUpDown()
    Private ReadOnly _driftY As New NumericUpDown()
    Private ReadOnly _btnMeasure As New Button()

End Class
