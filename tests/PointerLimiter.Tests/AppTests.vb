Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Public Class LocTests

    <Fact>
    Public Sub T_FormatsArgs_UnknownKeysAndLanguagesFallBack()
        Dim changes = 0
        Dim counter As Loc.LanguageChangedEventHandler = Sub() changes += 1
        AddHandler Loc.LanguageChanged, counter
        Try
            Loc.Initialize("cs")
            Assert.Equal("Předvolby", Loc.T("Prefs_Title"))
            Assert.Equal("PridaTor – Circle na Display 1", Loc.T("Tip_Format", PointerStyle.Circle, "Display 1"))
            Assert.Contains("{0}", Loc.T("Upd_DownloadFailedFmt"))
            Assert.Equal("No_Such_Key", Loc.T("No_Such_Key"))

            Loc.Initialize("de")
            Assert.Equal("en", Loc.Language)
            Assert.Equal("Preferences", Loc.T("Prefs_Title"))
            Assert.Equal(2, changes)
        Finally
            RemoveHandler Loc.LanguageChanged, counter
            Loc.Initialize("en")
        End Try
    End Sub

    <Fact>
    Public Sub EveryKeyUsedInTheSources_IsInEachLanguage()
        Dim used As New HashSet(Of String)()
        For Each source In Directory.GetFiles(RepositoryRoot(), "*.vb", SearchOption.AllDirectories)
            If source.Contains(Path.DirectorySeparatorChar & "tests" & Path.DirectorySeparatorChar) Then Continue For
            For Each m As Match In Regex.Matches(File.ReadAllText(source), "Loc\.T\(""(\w+)""")
                used.Add(m.Groups(1).Value)
            Next
        Next
        Assert.True(used.Count >= 72)
        Assert.Equal(Loc.Languages.Length, Loc.LanguageNames.Length)

        For Each code In Loc.Languages
            Using stream = GetType(LicenseRecord).Assembly.GetManifestResourceStream("Texts." & code & ".txt"),
                  reader As New StreamReader(stream)
                Dim keys = reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
                           Select(Function(line) line.Split("="c)(0)).ToList()
                Assert.Empty(used.Except(keys))
            End Using
        Next
    End Sub
End Class

Public Class LicenseTests

    Private ReadOnly _file As String = Path.Combine(AppSettings.FolderPath, "license.xml")

    Public Sub New()
        If File.Exists(_file) Then File.Delete(_file)
        Loc.Initialize("en")
    End Sub

    <Fact>
    Public Async Function FirstStart_IsTrialWith30Days() As Task
        Assert.True(Await LicenseManager.StartupGateAsync())
        Assert.Equal(LicenseState.Trial, LicenseManager.State)
        Assert.Equal(30, LicenseManager.TrialDaysLeft)
    End Function

    <Fact>
    Public Async Function FirstStart31DaysAgo_IsLocked() As Task
        WriteRecord(Date.UtcNow.AddDays(-31), Nothing)
        Assert.False(Await LicenseManager.StartupGateAsync())
        Assert.Equal(LicenseState.Locked, LicenseManager.State)
        Assert.False(LicenseManager.IsAllowed)
    End Function

    <Fact>
    Public Async Function Activate_EmptyKey_IsRefusedWithoutAsking() As Task
        Await LicenseManager.StartupGateAsync()
        Assert.Equal(Loc.T("Lic_EmptyKey"), Await Unreachable(Function() LicenseManager.ActivateAsync("  ")))
    End Function

    <Fact>
    Public Async Function Activate_KeyRefusedByTheStandIn_ChangesNothing() As Task
        Await LicenseManager.StartupGateAsync()
        Assert.Equal("The licence server stand-in accepts no key.", Await LicenseManager.ActivateAsync("ABCD-1234"))
        Assert.Equal(LicenseState.Trial, LicenseManager.State)
        Assert.Null(LicenseManager.CurrentKey)
    End Function

    <Fact>
    Public Async Function Activate_UnreachableServer_SaysSo() As Task
        Await LicenseManager.StartupGateAsync()
        Assert.Equal(Loc.T("Lic_Unreachable"), Await Unreachable(Function() LicenseManager.ActivateAsync("ABCD-1234")))
        Assert.Equal(LicenseState.Trial, LicenseManager.State)
    End Function

    <Fact>
    Public Async Function StoredKey_StaysUnverifiedWhenUnreachable_FallsToTheTrialWhenRefused() As Task
        WriteRecord(Date.UtcNow.AddDays(-40), "ABCD-1234")
        Assert.True(Await Unreachable(Function() LicenseManager.StartupGateAsync()))
        Assert.Equal(LicenseState.Licensed, LicenseManager.State)
        Assert.True(LicenseManager.Unverified)

        Assert.False(Await LicenseManager.StartupGateAsync())
        Assert.Equal(LicenseState.Locked, LicenseManager.State)
    End Function

    Private Sub WriteRecord(firstStart As Date, key As String)
        Directory.CreateDirectory(AppSettings.FolderPath)
        Using stream = File.Create(_file)
            Call New XmlSerializer(GetType(LicenseRecord)).Serialize(stream, New LicenseRecord With {.FirstStartUtc = firstStart, .Key = key})
        End Using
    End Sub

    ''' <summary>Runs the call with the licence server pointed at a closed port, then back at the stand-in.</summary>
    Private Shared Async Function Unreachable(Of T)(action As Func(Of Task(Of T))) As Task(Of T)
        Dim standIn = Environment.GetEnvironmentVariable("POINTERLIMITER_LICENSE_SERVER")
        Environment.SetEnvironmentVariable("POINTERLIMITER_LICENSE_SERVER", "http://127.0.0.1:" & FreeTcpPort())
        Try
            Return Await action()
        Finally
            Environment.SetEnvironmentVariable("POINTERLIMITER_LICENSE_SERVER", standIn)
        End Try
    End Function
End Class
