' Holds the translated UI texts in a key-to-value dictionary and applies them to controls, menus,
' tooltips and grid headers, using each control's Tag or each column's name as the key.
' LoadLanguage fills the dictionary from the embedded default resource and then from a .lng file
' in the program directory, so file entries replace defaults and keys the file lacks keep their
' default text. SelectLanguageFile chooses the file from settings.ini, the registry, the UI
' culture, English or any .lng file, in that order. CheckMissingKeys and ShowMissingKeys report
' Tags and column names that have no entry.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Public Class LanguageManager

    ''' <summary>
    ''' Set before the file's existence is checked. The parameterless LoadLanguage leaves it
    ''' unchanged when no file is selected.
    ''' </summary>
    Public Shared CurrentLanguageFile As String = ""
    ''' <summary>
    ''' Upper-cased value of the file's lang= line. It is empty before a file is loaded and Nothing
    ''' if the file has no such line.
    ''' </summary>
    Public Shared CurrentLanguageCode As String = ""

    ''' <summary>
    ''' Uses the default case-sensitive comparer, so a Tag of Btn does not find an entry stored as
    ''' btn.
    ''' </summary>
    Private Shared ReadOnly dict As New Dictionary(Of String, String)

    ''' <summary>
    ''' Keys that are never reported as missing. Matching here ignores case, unlike lookups in dict.
    ''' </summary>
    Private Shared ReadOnly IgnoredKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "lblAW",
        "btnEinstell",
        "btnLog",
        "ID",
        "ID_TT",
        "COL_LW_TT",
        "COL_Pfad_TT",
        "COL_PfadName_TT",
        "COL_Benutzer_TT",
        "COL_Passwort_TT",
        "COL_chk_VPN_TT",
        "COL_Status_TT",
        "COL_Fehler_TT"
    }

    Public Shared Sub LoadLanguage(fileName As String)
        ' Clearing first drops keys from an earlier language that the new file does not define.
        dict.Clear()
        CurrentLanguageFile = fileName
        CurrentLanguageCode = ""

        ' Parsed before the file, so the file's lines overwrite matching keys.
        LoadFromMyResource(My.Resources._default) ' Fallback

        Dim pfad As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
        If File.Exists(pfad) Then
            LoadFromFile(pfad)
            ' The file is read a second time, here only to find its lang= line.
            CurrentLanguageCode = ReadLangCode(pfad)
        End If
    End Sub


    Public Shared Sub LoadLanguage()
        dict.Clear()

        ' 1) Fallback zuerst (nur fehlende Keys füllen statt überschreiben)
        LoadFromMyResource(My.Resources._default)

        ' 2) Sprache wählen
        Dim fileName As String = SelectLanguageFile()
        ' With no file selected, only the defaults are loaded.
        If String.IsNullOrEmpty(fileName) Then
            ' Keine Sprachdatei gefunden → nur Fallback bleibt bestehen
            Return
        End If

        CurrentLanguageFile = fileName
        CurrentLanguageCode = ""

        ' 3) Sprache laden
        Dim pfad As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
        If File.Exists(pfad) Then
            LoadFromFile(pfad)
            CurrentLanguageCode = ReadLangCode(pfad)
        End If
    End Sub


    Private Shared Sub LoadFromMyResource(data As Byte())
        ' The resource arrives as bytes and is read as UTF-8 text, then handled line by line like
        ' a file.
        Dim content As String = Encoding.UTF8.GetString(data)
        Using sr As New StringReader(content)
            Dim line As String
            While True
                line = sr.ReadLine()
                If line Is Nothing Then Exit While
                ParseLine(line)
            End While
        End Using
    End Sub

    Private Shared Sub LoadFromFile(pfad As String)
        Dim lines() As String = System.IO.File.ReadAllLines(pfad)
        For Each line In lines
            ParseLine(line)
        Next
    End Sub

    Private Shared Sub ParseLine(line As String)
        If String.IsNullOrWhiteSpace(line) Then Return
        ' Only a # in the very first column marks a comment. An indented # line that contains = is
        ' parsed as an entry.
        If line.StartsWith("#") Then Return
        If Not line.Contains("=") Then Return

        ' Splitting into at most two parts keeps later = signs in the value: A=x=y stores key A
        ' with value x=y.
        Dim parts() As String = line.Split(New Char() {"="c}, 2)

        Dim key As String = parts(0).Trim()
        Dim value As String = parts(1).Trim()

        ' Assigning by index lets a later duplicate replace an earlier one instead of throwing.
        ' The lang= header line is stored like any other entry.
        dict(key) = value
    End Sub

    Public Shared Function T(key As String) As String
        ' key ist der Sprachschlüssel
        If dict.ContainsKey(key) Then
            Return DecodeEscapes(dict(key))
        End If
        ' A missing key comes back as !key!, e.g. !btnOK!. The tooltip and grid code test for the
        ' leading ! to detect this.
        Return "!" & key & "!"
    End Function

    ' Format-Wrapper
    Public Shared Function TF(key As String, ParamArray args() As Object) As String
        ' String.Format throws a FormatException when the text uses more placeholders than there
        ' are args. A missing key yields !key!, which has no placeholders.
        Return String.Format(T(key), args)
    End Function


    ' rekursiv durchlaufen
    ' Controls und Toolstrip/Menüs
    Public Shared Sub ApplyLanguage(ctrl As Control)
        If ctrl Is Nothing Then Return

        ' --- Control selbst ---
        If ctrl IsNot frmNetz.lblAW Then
            ' frmNetz.lblAW keeps its existing text. Every other control with a Tag gets T(Tag),
            ' or !Tag! when the key is absent.
            If ctrl.Tag IsNot Nothing Then
                ctrl.Text = T(ctrl.Tag.ToString())
            End If
        End If
        ' --- ContextMenuStrip ---
        If ctrl.ContextMenuStrip IsNot Nothing Then
            ' An attached ContextMenuStrip is not in the Controls collection, so it is translated
            ' here.
            ApplyToolStripLanguage(ctrl.ContextMenuStrip)
        End If
        ' --- MenuStrip / ToolStrip Control selbst ---
        If TypeOf ctrl Is MenuStrip Then
            ' Strip items are ToolStripItems, not Controls, so the child loop below never reaches
            ' them. MenuStrip and ContextMenuStrip derive from ToolStrip, and every branch calls
            ' the same method.
            ApplyToolStripLanguage(CType(ctrl, MenuStrip))
        ElseIf TypeOf ctrl Is ContextMenuStrip Then
            ApplyToolStripLanguage(CType(ctrl, ContextMenuStrip))
        ElseIf TypeOf ctrl Is ToolStrip Then
            ApplyToolStripLanguage(CType(ctrl, ToolStrip))
        End If
        ' --- Kindsteuerelemente rekursiv ---
        For Each child As Control In ctrl.Controls
            ' Depth-first recursion reaches controls inside nested containers.
            ApplyLanguage(child)
        Next
    End Sub

    ' Hilfsmethode für ToolStrip / MenuStrip
    Public Shared Sub ApplyToolStripLanguage(strip As ToolStrip)
        If strip Is Nothing Then Return

        For Each item As ToolStripItem In strip.Items
            ' Items without a Tag keep their current text.
            ApplyToolStripItemLanguage(item)
        Next
    End Sub

    ' Rekursive Hilfsmethode für ToolStripItems
    Private Shared Sub ApplyToolStripItemLanguage(item As ToolStripItem)
        If item Is Nothing Then Return

        ' Text setzen
        If item.Tag IsNot Nothing Then
            item.Text = T(item.Tag.ToString())
        End If

        ' Untermenüs rekursiv
        Dim dropDown As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
        If dropDown IsNot Nothing Then
            For Each subItem As ToolStripItem In dropDown.DropDownItems
                ' Recursing through DropDownItems reaches submenus at any depth.
                ApplyToolStripItemLanguage(subItem)
            Next
        End If
    End Sub


    Public Shared Sub ApplyToolTips(ctrl As Control, tt As ToolTip)
        ' Normales Control
        If ctrl.Tag IsNot Nothing Then
            ' The tooltip key is the Tag plus _TT, so Tag btnSave looks up btnSave_TT.
            Dim ttTag As String = ctrl.Tag.ToString() & "_TT"
            Dim ttText As String = GetFormattedToolTipText(ttTag)
            ' A missing key leaves the existing tooltip untouched. A translation that itself
            ' starts with ! is skipped the same way.
            If Not ttText.StartsWith("!") Then
                tt.SetToolTip(ctrl, ttText)
            End If
        End If

        ' Rekursiv für Kindsteuerelemente
        For Each child As Control In ctrl.Controls
            ApplyToolTips(child, tt)
        Next
    End Sub


    Public Shared Sub ApplyDataGridViewHeaders(dgv As DataGridView)
        ' The header is always set, so a column without an entry shows !Name!. The tooltip is set
        ' only when the Name_TT key exists.
        For Each col As DataGridViewColumn In dgv.Columns
            ' Kopfzeile
            col.HeaderText = T(col.Name)

            ' Tooltip
            Dim ttKey As String = col.Name & "_TT"
            Dim ttText As String = T(ttKey)
            If Not ttText.StartsWith("!") Then col.ToolTipText = ttText
        Next
    End Sub


    Public Shared Function CheckMissingKeys(ctrl As Control) As List(Of String)
        Dim missing As New List(Of String)

        ' Control selbst
        If ctrl.Tag IsNot Nothing Then
            Dim key As String = ctrl.Tag.ToString().Trim()
            ' Blank Tags and IgnoredKeys entries are not reported. A key used by several controls
            ' appears once per control.
            If Not String.IsNullOrWhiteSpace(key) AndAlso Not IsIgnoredKey(key) AndAlso Not dict.ContainsKey(key) Then
                missing.Add(key)
            End If
        End If

        ' Kindsteuerelemente
        For Each child As Control In ctrl.Controls
            ' Child results are appended after the control's own key, giving depth-first order.
            missing.AddRange(CheckMissingKeys(child))
        Next

        Return missing
    End Function


    Private Shared Function IsIgnoredKey(key As String) As Boolean
        If String.IsNullOrWhiteSpace(key) Then Return True
        Return IgnoredKeys.Contains(key)
    End Function


    Public Shared Sub CreateTemplate(missingKeys As List(Of String), templateFile As String)
        If missingKeys Is Nothing OrElse missingKeys.Count = 0 Then Return

        ' Distinct keeps the first occurrence of each key in list order.
        Dim uniqueKeys = missingKeys.Distinct().ToList()

        ' The file is overwritten rather than appended to. Each line is key= with an empty value
        ' to be filled in.
        Using sw As New System.IO.StreamWriter(templateFile, False)
            For Each key In uniqueKeys
                ' Platzhalter-Text oder leerer Wert
                sw.WriteLine(key & "=")
            Next
        End Using
    End Sub


    Public Shared Sub ShowMissingKeys(frm As Form)
        Dim missing As New List(Of String)

        ' Normales Form-/Controle
        missing.AddRange(CheckMissingKeys(frm))

        ' DataGridView-Spaltennamen sammeln
        For Each ctrl As Control In frm.Controls
            ' Grid columns are keyed by name rather than Tag, so they are collected in a separate
            ' pass starting at the form's children.
            SammleDgvMissingKeys(ctrl, missing)
        Next

        ' Duplikate entfernen
        Dim uniqueMissing = missing.Distinct().OrderBy(Function(x) x).ToList()


        ' With nothing missing, only a notice is shown. Otherwise missing_keys.txt in the program
        ' directory is rewritten and its keys are listed.
        If uniqueMissing.Count = 0 Then
            MessageBox.Show("Keine fehlenden Sprachschlüssel gefunden.", "Missing Keys",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Dim templateFile As String = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "missing_keys.txt")
            CreateTemplate(uniqueMissing, templateFile)
            MessageBox.Show("Fehlende Sprachschlüssel gefunden: " & uniqueMissing.Count.ToString & Environment.NewLine & Environment.NewLine &
                        String.Join(Environment.NewLine, uniqueMissing) & Environment.NewLine & Environment.NewLine &
                        "Datei wurde erstellt:" & Environment.NewLine &
                        templateFile,
                        "Missing Keys",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' Hilfsfunktion zum Sammeln von fehlenden Keys in DataGridView-Spalten
    Private Shared Sub SammleDgvMissingKeys(ctrl As Control, missing As List(Of String))
        If TypeOf ctrl Is DataGridView Then
            Dim dgv As DataGridView = CType(ctrl, DataGridView)
            For Each col As DataGridViewColumn In dgv.Columns
                ' Each column gives two candidate keys: its Name for the header and Name_TT for
                ' the tooltip, the same keys ApplyDataGridViewHeaders looks up.
                If Not IgnoredKeys.Contains(col.Name) Then
                    If Not dict.ContainsKey(col.Name) Then
                        missing.Add(col.Name)
                    End If
                End If

                Dim ttKey As String = col.Name & "_TT"
                If Not IgnoredKeys.Contains(ttKey) Then
                    If Not dict.ContainsKey(ttKey) Then
                        missing.Add(ttKey)
                    End If
                End If
            Next
        End If

        For Each child As Control In ctrl.Controls
            SammleDgvMissingKeys(child, missing)
        Next
    End Sub


    ' --- Sprache auswählen ---
    Private Shared Function GetLngFiles() As List(Of String)
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Only files directly in the program directory are listed, not subfolders.
        Return System.IO.Directory.GetFiles(baseDir, "*.lng").ToList()
    End Function


    Private Shared Function ReadLangCode(filePath As String) As String
        Try
            For Each line In IO.File.ReadLines(filePath)
                ' Leading spaces and letter case are ignored, so Lang=de gives DE. A space before
                ' the = prevents a match.
                If line.TrimStart().StartsWith("lang=", StringComparison.OrdinalIgnoreCase) Then
                    Dim parts = line.Split(New Char() {"="c}, 2)
                    If parts.Length > 1 Then
                        ' Only the first lang= line counts.
                        Return parts(1).Trim().ToUpper()
                    End If
                End If
            Next
        Catch
            ' ignorieren, falls Datei defekt ist
        End Try
        ' Nothing means the file has no lang= line or could not be read.
        Return Nothing
    End Function

    Private Shared Function ReadIniLanguageFile() As String
        Dim iniPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.ini")
        If Not File.Exists(iniPath) Then Return Nothing

        ' LANG= is honoured only inside a [Visible] section. Any other section header switches the
        ' flag off again.
        Dim inVisibleSection As Boolean = False

        For Each rawLine In File.ReadAllLines(iniPath)
            Dim line = rawLine.Trim()

            If String.IsNullOrWhiteSpace(line) Then Continue For
            If line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For

            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inVisibleSection = line.Equals("[Visible]", StringComparison.OrdinalIgnoreCase)
                Continue For
            End If

            If inVisibleSection AndAlso line.StartsWith("LANG=", StringComparison.OrdinalIgnoreCase) Then
                ' Substring(5) removes the five characters of LANG=, leaving the file name.
                Dim fileName = line.Substring(5).Trim()
                If Not String.IsNullOrEmpty(fileName) Then
                    Dim fullPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
                    If File.Exists(fullPath) Then
                        ' The first matching entry that names an existing file wins. Only its file
                        ' name is returned, and LoadLanguage joins that name with the program
                        ' directory again.
                        Return Path.GetFileName(fullPath)
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function ReadRegistryLanguageFile() As String
        Try
            ' The 32-bit registry view is opened, so on 64-bit Windows the value is read from the
            ' WOW6432Node branch.
            Using baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(
                                Microsoft.Win32.RegistryHive.LocalMachine,
                                Microsoft.Win32.RegistryView.Registry32)

                Using key = baseKey.OpenSubKey("SOFTWARE\Netzlaufwerke\Settings", False)
                    If key Is Nothing Then Return Nothing

                    Dim langFile = TryCast(key.GetValue("Language"), String)
                    If String.IsNullOrWhiteSpace(langFile) Then Return Nothing

                    langFile = langFile.Trim()

                    ' Version 1: nur Dateiname
                    ' Version 2: evtl. vollständiger Pfad
                    If Path.IsPathRooted(langFile) Then
                        ' A rooted path is returned whole, so the file can lie outside the program
                        ' directory.
                        If File.Exists(langFile) Then
                            Return langFile
                        End If
                    Else
                        Dim fullPath = Path.Combine(
                            AppDomain.CurrentDomain.BaseDirectory,
                            langFile
                        )
                        If File.Exists(fullPath) Then
                            ' A relative value is returned as a bare file name, to be resolved
                            ' against the program directory.
                            Return Path.GetFileName(fullPath)
                        End If
                    End If
                End Using
            End Using
        Catch
            ' ignorieren – z.B. fehlende Rechte oder Registry nicht vorhanden
        End Try

        Return Nothing
    End Function

    Public Shared Function SelectLanguageFile() As String
        ' Prüfen, ob eine andere Sprache im INI [Visible] angegeben ist
        Dim iniLang As String = ReadIniLanguageFile()
        ' The first source that yields a name wins, so an INI entry overrides the registry and
        ' both override the culture.
        If Not String.IsNullOrEmpty(iniLang) Then
            Return iniLang
        End If

        ' Prüfen, ob eine andere Sprache im Register angegeben wurde
        Dim regLang As String = ReadRegistryLanguageFile()
        If Not String.IsNullOrEmpty(regLang) Then
            Return regLang
        End If

        ' aktuelle Sprache der Maschine
        Dim currentLang As String = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper()

        ' Exakte Übereinstimmung mit der System-Sprache
        For Each datei In GetLngFiles()
            ' With UI culture de-DE, currentLang is DE and a file containing lang=de matches,
            ' because ReadLangCode upper-cases its value.
            Dim code = ReadLangCode(datei)
            If code = currentLang Then
                Return IO.Path.GetFileName(datei)
            End If
        Next

        ' Fallback auf englisch (EN)
        For Each datei In GetLngFiles()
            ' Each pass lists and reads all the files again.
            Dim code = ReadLangCode(datei)
            If code = "EN" Then
                Return IO.Path.GetFileName(datei)
            End If
        Next

        ' Erste verfügbare Sprache
        Dim first = GetLngFiles().FirstOrDefault()
        ' Reached only when no file matches the culture or EN. Which file comes first depends on
        ' the order GetFiles returns.
        If first IsNot Nothing Then
            Return IO.Path.GetFileName(first)
        End If

        ' Nothing means there is no .lng file, and the caller keeps only the defaults.
        Return Nothing
    End Function


    ' --- Liste aller *.lng Dateien und deren Sprachen zurückgeben ---
    Public Shared Function GetAvailableLanguages() As Dictionary(Of String, String)
        ' Maps language code to file name. When several files share a code, the last one read is
        ' kept, and files without a lang= line are left out.
        Dim result As New Dictionary(Of String, String)

        For Each datei In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.lng")
            Dim code = ReadLangCode(datei)
            If Not String.IsNullOrEmpty(code) Then
                result(code) = Path.GetFileName(datei)
            End If
        Next

        Return result
    End Function

    ' --- Steuerzeichen wie \n oder \t in echte Zeichen umwandeln ---
    Private Shared Function DecodeEscapes(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        ' An escaped backslash is held aside until \n and \t are decoded, so "C:\\neu" keeps it and a
        ' stored "Zeile1\nZeile2" comes out as two lines. The dictionary keeps the raw text and
        ' decoding runs on every T call.
        Return value.Replace("\\", ChrW(0)).Replace("\n", Environment.NewLine).Replace("\t", ControlChars.Tab).Replace(ChrW(0), "\")
    End Function


    Private Shared Function GetFormattedToolTipText(key As String) As String
        Select Case key
            Case "lblAW_TT"
                Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
                Dim version As String = fvi.ProductVersion
                Dim appVersion = Application.ProductVersion.ToString
                Return TF("lblAW_TT", T("MSG_VERSION"), version, My.Application.Info.ProductName,
                  My.Application.Info.Copyright, Environment.NewLine)
        End Select
        ' Für alle anderen Keys Standardverhalten
        Return T(key)
    End Function


End Class
