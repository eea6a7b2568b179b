' The language files, the form resources and the missing-keys check (Ctrl+M).
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The Forms collection is shared with DialogTests, so the global language switches here never
''' overlap with a dialog test.
''' </summary>
<Collection("Forms")>
Public Class LanguageTests

    ''' <summary>
    ''' The list from the Tag check is handed to the private grid check, which adds its findings to
    ''' that same list in place.
    ''' </summary>
    Private Shared Function MissingKeys(form As Form) As List(Of String)
        ' The same two checks ShowMissingKeys makes: the Tags, then each grid column and its tooltip.
        Dim missing = LanguageManager.CheckMissingKeys(form)
        Dim collectGridKeys = GetType(LanguageManager).GetMethod("SammleDgvMissingKeys", BindingFlags.NonPublic Or BindingFlags.Static)
        ' Each top-level control of the form is handed to the grid check in turn, together with
        ' the one shared list.
        For Each child As Control In form.Controls
            collectGridKeys.Invoke(Nothing, New Object() {child, missing})
        Next
        Return missing
    End Function

    <Fact>
    Public Sub EveryFormFindsAllItsKeysInBothLanguages()
        ' Every form is built after its language is loaded, so the check sees the keys of that
        ' language file.
        For Each file In {"deutsch.lng", "english.lng"}
            LanguageManager.LoadLanguage(file)
            For Each form As Form In {New frmNetz(), New frmSettings(), New frmPass(), New frmMsg(), New frmAbout(), New frmPasswort()}
                Using form
                    Assert.Empty(MissingKeys(form))
                End Using
            Next
        Next
    End Sub

    <Fact>
    Public Sub MainWindowIsLaidOutFromItsResources()
        Using form As New frmNetz()
            Assert.Equal("Netzlaufwerk", form.Text)
            Assert.True(form.ClientSize.Width > 600)
            Dim grid = form.Controls.OfType(Of DataGridView)().Single()
            ' The 11 columns include the hidden ID column.
            Assert.Equal(11, grid.Columns.Count)
            Assert.False(grid.Columns("ID").Visible)
            Assert.True(form.Controls.OfType(Of Button)().All(Function(b) b.Width > 0 AndAlso b.Height > 0))
        End Using
    End Sub

    <Fact>
    Public Sub EnglishReplacesGermanAndGermanComesBack()
        LanguageManager.LoadLanguage("english.lng")
        Assert.Equal("EN", LanguageManager.CurrentLanguageCode)
        Assert.Equal("&Connect", LanguageManager.T("btnVERBINDEN"))
        ' German is loaded again at the end, so later tests find German as the current language.
        LanguageManager.LoadLanguage("deutsch.lng")
        Assert.Equal("DE", LanguageManager.CurrentLanguageCode)
        Assert.Equal("&Verbinden", LanguageManager.T("btnVERBINDEN"))
    End Sub

    <Fact>
    Public Sub RegistryLanguageGivenWithItsFullPathIsLoadedFromThere()
        ' A GUID in "N" format (32 hex digits, no dashes) keeps each run's folder apart from
        ' others in the shared temp folder.
        Dim folder = Path.Combine(Path.GetTempPath(), "nlw-language-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim own = Path.Combine(folder, "eigene.lng")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "english.lng"), own)
        ' The Language value holds a full path outside the program folder, which LoadLanguage
        ' without arguments must follow.
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Netzlaufwerke\Settings")
            key.SetValue("Language", own)
        End Using
        Try
            LanguageManager.LoadLanguage()
            Assert.Equal("EN", LanguageManager.CurrentLanguageCode)
            ' CurrentLanguageFile keeps only the file name, not the folder it was loaded from.
            Assert.Equal("eigene.lng", LanguageManager.CurrentLanguageFile)
        Finally
            ' Removing the whole key tree and reloading German leaves later tests with the default
            ' language, even when an assert above fails.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Netzlaufwerke")
            LanguageManager.LoadLanguage("deutsch.lng")
        End Try
    End Sub

    <Fact>
    Public Sub LanguageBoxOffersGermanAndEnglish()
        Dim languages = LanguageManager.GetAvailableLanguages()
        Assert.Equal("deutsch.lng", languages("DE"))
        Assert.Equal("english.lng", languages("EN"))
        Assert.Equal("English", LanguageManager.LanguageDisplayName("english.lng", "EN"))
    End Sub

    <Fact>
    Public Sub EveryFormattedTextTakesTheArgumentsItsCallersPass()
        ' Each key comes with the arguments its callers pass, including a line break and an
        ' integer; a translation that drops a placeholder loses that argument and fails the
        ' Contains check.
        Dim calls As New Dictionary(Of String, Object()) From {
            {"ABOUT_TEXT", {"Netzlaufwerk", "1.0", "0", "Linux", "4.0", vbCrLf}},
            {"lblAW_TT", {"Version", "1.0", "Netzlaufwerk", "(c)", vbCrLf}},
            {"MSG_SMB_CHECK", {"srv"}}, {"MSG_SERVER_UNREACHABLE", {"srv"}},
            {"PROFILE_DELETE_CONFIRM", {"X:"}}, {"PROFILE_IMPORT_CHOICE", {"user"}},
            {"PROFILE_IMPORT_CONFLICT", {"X:"}}, {"PROFILE_IMPORT_INVALID_ENTRY", {3}},
            {"PROFILE_INVALID_CHECKSUM", {"Shared.ini"}}, {"PROFILE_LINKED_FOLDER", {"/tmp"}},
            {"SETTINGS_VALUE_LONG", {"LW1"}}}
        For Each file In {"deutsch.lng", "english.lng"}
            LanguageManager.LoadLanguage(file)
            For Each item In calls
                Dim text = LanguageManager.TF(item.Key, item.Value)
                ' Substring(0, 1) throws on an empty result, so an empty text fails here as well
                ' as one that starts with "!".
                Assert.DoesNotContain("!", text.Substring(0, 1))
                For Each argument In item.Value
                    Assert.Contains(argument.ToString(), text)
                Next
            Next
        Next
    End Sub

End Class
