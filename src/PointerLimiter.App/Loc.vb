Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' The UI texts. Each language is an embedded UTF-8 resource Texts.&lt;code&gt;.txt with one
''' key=value line per text. A key missing in the chosen language falls back to English, a key
''' missing everywhere comes back as the key itself.
''' </summary>
Friend Module Loc

    ''' <summary>Language codes, in the order of the Language menu.</summary>
    Public ReadOnly Languages As String() = {"en", "cs"}
    ''' <summary>The names shown in the Language menu, in the order of Languages.</summary>
    Public ReadOnly LanguageNames As String() = {"English", "Čeština"}

    Private ReadOnly _english As Dictionary(Of String, String) = LoadTexts("en")
    Private _texts As Dictionary(Of String, String) = _english
    Private _language As String = "en"

    ''' <summary>Raised by Initialize once the new texts are in place.</summary>
    Public Event LanguageChanged()

    Public ReadOnly Property Language As String
        Get
            Return _language
        End Get
    End Property

    ''' <summary>Switches the texts to the language code. An empty code takes the UI culture's
    ''' language when there are texts for it; anything else falls back to English.</summary>
    Public Sub Initialize(language As String)
        Dim code As String = If(language, String.Empty).Trim()
        If code.Length = 0 Then code = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        code = If(Languages.FirstOrDefault(Function(l) String.Equals(l, code, StringComparison.OrdinalIgnoreCase)), "en")
        _texts = LoadTexts(code)
        _language = code
        RaiseEvent LanguageChanged()
    End Sub

    ''' <summary>The text of the key; with args it is formatted by String.Format.</summary>
    Public Function T(key As String, ParamArray args As Object()) As String
        Dim text As String = Nothing
        If Not _texts.TryGetValue(key, text) AndAlso Not _english.TryGetValue(key, text) Then text = key
        If args Is Nothing OrElse args.Length = 0 Then Return text
        Return String.Format(text, args)
    End Function

    Private Function LoadTexts(code As String) As Dictionary(Of String, String)
        Dim texts As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Texts." & code & ".txt")
            If stream Is Nothing Then Return texts
            Using reader As New StreamReader(stream, Encoding.UTF8)
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    Dim eq As Integer = line.IndexOf("="c)
                    If eq > 0 Then texts(line.Substring(0, eq)) = line.Substring(eq + 1)
                    line = reader.ReadLine()
                End While
            End Using
        End Using
        Return texts
    End Function
End Module
