Imports Microsoft.Win32

Public Class LanguageManager

	Public Shared CurrentLanguageFile As String = ""
	Public Shared CurrentLanguageCode As String = ""

	''' <summary>
	''' Keys are case-insensitive, both for lookups and when a file overwrites an embedded entry.
	''' </summary>
	Private Shared ReadOnly dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

	' Keys die nie als fehlend gemeldet werden (Label-Namen, IDs etc.)
	Private Shared ReadOnly IgnoredKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
		"lblAW",
		"btnEinstell",
		"btnLog",
		"ID",            ' DataGridView-Spaltenname, kein Lang-Key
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

	' ----------------------------------------------------------
	' Einstiegspunkt: lädt immer die eingebettete Standardsprache als Basis, dann opt. Datei
	' ----------------------------------------------------------
	Public Shared Sub LoadLanguage(ByVal fileName As String)

		dict.Clear()

		' ① Eingebettete Standardsprache als Fallback immer zuerst laden
		CurrentLanguageFile = "deutsch.lng"
		CurrentLanguageCode = "DE"

		' The embedded defaults go in first so every key the language file lacks still resolves to
		' the German text.
		LoadFromMyResource(My.Resources.Resources._default)


		' ② Optionale Datei überschreibt vorhandene Einträge
		Dim path As String = ResolveLanguageFile(fileName)
		If path IsNot Nothing Then
			Dim code As String = ReadLangCode(path)
			' If reading the file throws, the exception leaves LoadLanguage with the embedded
			' defaults loaded and CurrentLanguageFile and CurrentLanguageCode still set to German.
			LoadFromFile(path)
			' A file without a lang= header is still loaded but reported as "DE".
			If code Is Nothing Then code = "DE"
			CurrentLanguageCode = code
			CurrentLanguageFile = IO.Path.GetFileName(path)
		End If

	End Sub

	Public Shared Sub LoadLanguage()
		LoadLanguage(SelectLanguageFile())
	End Sub

	' ----------------------------------------------------------
	' Laden aus eingebetteten Ressourcen (My.Resources.Resources._default)
	' ----------------------------------------------------------
	Private Shared Sub LoadFromMyResource(ByVal data As Byte())
		Dim content As String = Text.Encoding.UTF8.GetString(data)
		Using reader As New IO.StringReader(content)
			Do
				Dim line As String = reader.ReadLine()
				If line Is Nothing Then Exit Do
				ParseLine(line)
			Loop
		End Using

	End Sub

	' ----------------------------------------------------------
	' Laden aus Datei (überschreibt die eingebetteten Einträge)
	' ----------------------------------------------------------
	Private Shared Sub LoadFromFile(ByVal pfad As String)
		For Each line As String In IO.File.ReadAllLines(pfad)
			ParseLine(line)
		Next

	End Sub

	' ----------------------------------------------------------
	' Zerlegt eine Zeile in key=value und speichert sie
	' ----------------------------------------------------------
	Private Shared Sub ParseLine(ByVal line As String)
		If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("#") OrElse Not line.Contains("=") Then Exit Sub
		' Splits at the first "=" only, so values may contain "=". Example: "MSG=a=b" gives key
		' "MSG" and value "a=b". A later line with the same key overwrites the earlier one.
		Dim parts() As String = line.Split(New Char() {"="c}, 2)
		dict(parts(0).Trim()) = parts(1).Trim()

	End Sub

	' ----------------------------------------------------------
	' Übersetzung abrufen ⁞ bei fehlendem Key: "!key!"
	' \n in Werten wird in echte Newlines umgewandelt
	' ----------------------------------------------------------
	Public Shared Function T(ByVal key As String) As String

		' Schlüssel nicht gefunden
		If Not dict.ContainsKey(key) Then Return "!" & key & "!"

		Return DecodeEscapes(dict(key))

	End Function

	' ----------------------------------------------------------
	' Übersetzen + formatieren (Format-Meldungen)
	' ----------------------------------------------------------
	Public Shared Function TF(ByVal key As String, ByVal ParamArray args() As Object) As String

		' A missing key yields "!key!" without placeholders, so the arguments are dropped. Literal
		' braces in a translation must be written as {{ and }}.
		Return String.Format(T(key), args)

	End Function

	' ----------------------------------------------------------
	' Sprache auf Formular-Ebene übertragen
	' ----------------------------------------------------------
	Public Shared Sub ApplyLanguage(ByVal ctrl As Control)

		If ctrl Is Nothing Then Exit Sub

		' Übersetzen, außer für das Label "lblAW"
		If ctrl IsNot frmNetz.lblAW AndAlso ctrl.Tag IsNot Nothing Then
			ctrl.Text = T(ctrl.Tag.ToString())
		End If

		' Zugewiesenes ContextMenuStrip übersetzen (gehört nicht zu ctrl.Controls)
		If ctrl.ContextMenuStrip IsNot Nothing Then
			ApplyToolStripLanguage(ctrl.ContextMenuStrip)
		End If

		' MenuStrip / ContextMenuStrip / ToolStrip: Items übersetzen
		If TypeOf ctrl Is MenuStrip Then
			ApplyToolStripLanguage(DirectCast(ctrl, MenuStrip))
		ElseIf TypeOf ctrl Is ContextMenuStrip Then
			ApplyToolStripLanguage(DirectCast(ctrl, ContextMenuStrip))
		ElseIf TypeOf ctrl Is ToolStrip Then
			ApplyToolStripLanguage(DirectCast(ctrl, ToolStrip))
		End If

		' Alle Kind-Controls rekursiv durchlaufen
		For Each child As Control In ctrl.Controls
			ApplyLanguage(child)
		Next

	End Sub

	' ----------------------------------------------------------
	' ToolStrip / MenuStrip / ContextMenuStrip: Liste aller Items übersetzen
	' ----------------------------------------------------------
	Public Shared Sub ApplyToolStripLanguage(ByVal strip As ToolStrip)

		If strip Is Nothing Then Exit Sub
		For Each item As ToolStripItem In strip.Items
			ApplyToolStripItemLanguage(item)
		Next

	End Sub

	' ----------------------------------------------------------
	' Einzelnes Item übersetzen (dann alle Kind-Items rekursiv)
	' ----------------------------------------------------------
	Private Shared Sub ApplyToolStripItemLanguage(ByVal item As ToolStripItem)

		If item Is Nothing Then Exit Sub

		' Text aus dem Schlüssel im Tag des Items übersetzen
		If item.Tag IsNot Nothing Then
			item.Text = T(item.Tag.ToString())
		End If

		' Die Kind-Items für Dropdown-Menüs auch übersetzen
		Dim drop As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
		If drop IsNot Nothing Then
			For Each child As ToolStripItem In drop.DropDownItems
				ApplyToolStripItemLanguage(child)
			Next
		End If

	End Sub

	' ----------------------------------------------------------
	' Tooltips übersetzen (Controls rekursiv)
	' ----------------------------------------------------------
	Public Shared Sub ApplyToolTips(ByVal ctrl As Control, ByVal tt As ToolTip)

		If ctrl.Tag IsNot Nothing Then
			Dim txt As String = GetFormattedToolTipText(ctrl.Tag.ToString() & "_TT")
			' T marks a missing key as "!key!", so a missing tooltip key sets nothing. Any
			' translation that itself starts with "!" is skipped the same way.
			If Not txt.StartsWith("!") Then tt.SetToolTip(ctrl, txt)
		End If
		For Each child As Control In ctrl.Controls
			ApplyToolTips(child, tt)
		Next

	End Sub

	Private Shared Function GetFormattedToolTipText(ByVal key As String) As String

		Select Case key
			Case "lblAW_TT"
				' Versionsnummer
				Dim version As String = FileVersionInfo.GetVersionInfo(Application.ExecutablePath).ProductVersion
				Dim product As String = My.Application.Info.ProductName
				Dim copyright As String = My.Application.Info.Copyright
				Return TF("lblAW_TT", T("MSG_VERSION"), version, product, copyright, Environment.NewLine)

			Case Else
				Return T(key)

		End Select

	End Function

	' ----------------------------------------------------------
	' DataGridView-Spaltenüberschriften + ToolTips auf Sprache setzen
	' ----------------------------------------------------------
	Public Shared Sub ApplyDataGridViewHeaders(ByVal dgv As DataGridView)

		For Each col As DataGridViewColumn In dgv.Columns

			col.HeaderText = T(col.Name)

			' ToolTip für die einzelne Spalte
			Dim tt As String = T(col.Name & "_TT")
			' The header above always gets T's result, so a missing column key shows as "!Name!".
			' A missing tooltip key leaves the existing ToolTipText.
			If Not tt.StartsWith("!") Then col.ToolTipText = tt
		Next

	End Sub

	' ----------------------------------------------------------
	' Prüft ein Control rekursiv auf fehlende Übersetzungen (Tag-Schlüssel)
	' ----------------------------------------------------------
	Public Shared Function CheckMissingKeys(ByVal ctrl As Control) As List(Of String)

		Dim missing As New List(Of String)

		' Eigenen Tag prüfen
		If ctrl.Tag IsNot Nothing Then
			Dim key As String = ctrl.Tag.ToString().Trim()
			If Not String.IsNullOrWhiteSpace(key) _
				AndAlso Not IsIgnoredKey(key) _
				AndAlso Not dict.ContainsKey(key) Then
				missing.Add(key)
			End If
		End If

		' Kind-Controls rekursiv prüfen
		For Each child As Control In ctrl.Controls
			' The list can contain duplicates. ShowMissingKeys removes them.
			missing.AddRange(CheckMissingKeys(child))
		Next

		Return missing

	End Function

	' ----------------------------------------------------------
	' Prüft, ob ein Key als "ignoriert" gilt
	' ----------------------------------------------------------
	Private Shared Function IsIgnoredKey(ByVal key As String) As Boolean

		If String.IsNullOrWhiteSpace(key) Then Return True
		Return IgnoredKeys.Contains(key)

	End Function

	' ----------------------------------------------------------
	' Schreibt fehlende Keys als Vorlage in eine Datei
	' ----------------------------------------------------------
	Public Shared Sub CreateTemplate(ByVal missingKeys As List(Of String), ByVal templateFile As String)

		' An empty or missing list writes nothing and leaves any existing template file unchanged.
		If missingKeys Is Nothing OrElse missingKeys.Count = 0 Then Exit Sub

		' Duplikate entfernen
		Dim unique As List(Of String) = missingKeys.Distinct().ToList()

		Using writer As New IO.StreamWriter(templateFile, False)
			For Each key As String In unique
				' Each key is written with an empty value. Loaded as a language file, such lines
				' would store empty translations.
				writer.WriteLine(key & "=")
			Next
		End Using

	End Sub

	' ----------------------------------------------------------
	' Prüft Form + alle DGVs + speichert und zeigt die fehlenden Keys an
	' ----------------------------------------------------------
	Public Shared Sub ShowMissingKeys(ByVal frm As Form)

		Dim results As New List(Of String)

		' Formular prüfen
		results.AddRange(CheckMissingKeys(frm))

		' DGVs prüfen (Spaltennamen + _TT-Schlüssel)
		For Each ctrl As Control In frm.Controls
			SammleDgvMissingKeys(ctrl, results)
		Next

		' Doppelte entfernen
		results = results.Distinct().OrderBy(Function(x) x).ToList()

		If results.Count = 0 Then
			MessageBox.Show("Keine fehlenden Sprachschlüssel gefunden.", _
				"Missing Keys", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Exit Sub
		End If

		' Datei schreiben
		Dim outputFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "missing_keys.txt")
		CreateTemplate(results, outputFile)

		MessageBox.Show("Fehlende Sprachschlüssel gefunden: " & results.Count.ToString() & _
			 Environment.NewLine & Environment.NewLine & _
			 String.Join(Environment.NewLine, results) & _
			 Environment.NewLine & Environment.NewLine & _
			 "Datei wurde erstellt:" & Environment.NewLine & outputFile, _
			 "Missing Keys", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

	End Sub

	' ----------------------------------------------------------
	' Sammelt fehlende Spaltennamen aller DataGridViews (inkl. _TT)
	' ----------------------------------------------------------
	Private Shared Sub SammleDgvMissingKeys(ByVal ctrl As Control, ByVal missing As List(Of String))

		' DataGridViews direkt prüfen (auch ohne Tag)
		If TypeOf ctrl Is DataGridView Then
			Dim dgv As DataGridView = CType(ctrl, DataGridView)
			For Each col As DataGridViewColumn In dgv.Columns
				' Columns are checked by Name whether or not a Tag is set, matching how
				' ApplyDataGridViewHeaders looks them up.
				If Not IgnoredKeys.Contains(col.Name) AndAlso Not dict.ContainsKey(col.Name) Then
					missing.Add(col.Name)
				End If
				Dim ttKey As String = col.Name & "_TT"
				If Not IgnoredKeys.Contains(ttKey) AndAlso Not dict.ContainsKey(ttKey) Then
					missing.Add(ttKey)
				End If
			Next
		End If

		For Each child As Control In ctrl.Controls
			SammleDgvMissingKeys(child, missing)
		Next

	End Sub

	' ----------------------------------------------------------
	' Ermittelt den Pfad aller vorhandenen *.lng-Dateien (sortiert)
	' ----------------------------------------------------------
	Private Shared Function GetLngFiles() As List(Of String)

		Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
		Dim result As New List(Of String)

		' Auch in "Resources"- und "Languages"-Unterordner suchen
		For Each folder As String In {IO.Path.Combine(baseDir, "Resources"),
									  IO.Path.Combine(baseDir, "Languages"),
									  baseDir}
			If IO.Directory.Exists(folder) Then
				' Folders are read in the order Resources, Languages, base, and sorted only within
				' each folder. A name present in several folders appears once per folder.
				result.AddRange(IO.Directory.GetFiles(folder, "*.lng").OrderBy(Function(f) f))
			End If
		Next

		Return result

	End Function

	' ----------------------------------------------------------
	' Sucht eine Sprachdatei im Programmordner und in den Unterordnern
	' ----------------------------------------------------------
	Private Shared Function ResolveLanguageFile(ByVal fileName As String) As String
		If String.IsNullOrWhiteSpace(fileName) Then Return Nothing
		' Absoluten Pfad direkt verwenden, wenn die Datei existiert
		If IO.Path.IsPathRooted(fileName) AndAlso IO.File.Exists(fileName) Then
			Return fileName
		End If

		Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory

		' Auch die Unterordner "Languages" und "Resources" prüfen
		For Each folder As String In {baseDir, IO.Path.Combine(baseDir, "Languages"), IO.Path.Combine(baseDir, "Resources")}
			' Only the file name is kept, so "Languages\x.lng", or a rooted path that does not
			' exist, is looked up as "x.lng" in the three folders.
			Dim candidate As String = IO.Path.Combine(folder, IO.Path.GetFileName(fileName))
			If IO.File.Exists(candidate) Then
				Return candidate
			End If
		Next

		Return Nothing

	End Function

	' ----------------------------------------------------------
	' Liest den langname-Header einer .lng-Datei, sonst wird die Fallback-Bezeichnung verwendet
	' ----------------------------------------------------------
	Public Shared Function LanguageDisplayName(ByVal fileName As String, ByVal fallback As String) As String
		Dim path As String = ResolveLanguageFile(fileName)
		If path IsNot Nothing Then
			For Each line As String In IO.File.ReadLines(path)
				Dim parts() As String = line.Split(New [Char]() {"="c}, 2)
				If parts.Length = 2 AndAlso parts(0).Trim().Equals("langname", StringComparison.OrdinalIgnoreCase) Then
					Return parts(1).Trim()
				End If
			Next
		End If
		' The "DE" fallback is shown as "Deutsch". Any other fallback is returned unchanged.
		Return If(fallback.Equals("DE", StringComparison.OrdinalIgnoreCase), "Deutsch", fallback)
	End Function

	' ----------------------------------------------------------
	' Liest den lang=-Header einer .lng-Datei (Sprachcode)
	' ----------------------------------------------------------
	Private Shared Function ReadLangCode(ByVal filePath As String) As String

		Try
			For Each line As String In IO.File.ReadLines(filePath)
				' Only "lang=" at the start of a line counts. "langname=" and "lang = en" do not
				' match. Example: "  lang=en" gives "EN".
				If line.TrimStart().StartsWith("lang=", StringComparison.OrdinalIgnoreCase) Then
					Dim parts() As String = line.Split(New Char() {"="c}, 2)
					If parts.Length > 1 Then
						Return parts(1).Trim().ToUpper()
					End If
				End If
			Next

		Catch
		End Try

		' Missing or unreadable files and files without a lang= line all give Nothing.
		Return Nothing

	End Function

	' ----------------------------------------------------------
	' Lädt die Sprachdatei aus der settings.ini (Sektion [visible])
	' Sie hat die höchste Priorität. Gibt den Dateinamen zurück
	' oder Nothing, wenn kein Eintrag gefunden wird.
	' ----------------------------------------------------------
	Private Shared Function ReadIniLanguageFile() As String

		Dim ini As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.ini")
		If Not IO.File.Exists(ini) Then Return Nothing

		Dim inVisible As Boolean = False

		For Each line As String In IO.File.ReadAllLines(ini)
			Dim trimmed As String = line.Trim()

			' Leere Zeilen und Kommentare überspringen
			If String.IsNullOrWhiteSpace(trimmed) OrElse
			   trimmed.StartsWith(";") OrElse trimmed.StartsWith("#") Then Continue For

			' Sektion erkennen
			If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
				inVisible = trimmed.Equals("[Visible]", StringComparison.OrdinalIgnoreCase)
				Continue For
			End If

			' LANG=... innerhalb [visible] lesen
			If inVisible AndAlso trimmed.StartsWith("LANG=", StringComparison.OrdinalIgnoreCase) Then
				Dim value As String = trimmed.Substring(5).Trim()
				If value.Length > 0 Then
					' Only the program folder is checked here. A LANG line whose file is absent is
					' skipped and scanning continues with later lines.
					Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, value)
					If IO.File.Exists(path) Then Return IO.Path.GetFileName(path)
				End If
			End If
		Next

		Return Nothing

	End Function

	' ----------------------------------------------------------
	' Versucht, die Sprache aus der Registry zu laden (Sprache selbst in "HKEY_LOCAL_MACHINE\SOFTWARE\Netzlaufwerke\Settings\")
	' ----------------------------------------------------------
	Private Shared Function ReadRegistryLanguageFile() As String

		Try
			' Reads the 32-bit registry view, read-only. Any registry error ends in Nothing.
			Using startKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
				Using subKey As RegistryKey = startKey.OpenSubKey("SOFTWARE\Netzlaufwerke\Settings", False)
					If subKey Is Nothing Then Return Nothing

					' So sieht es bisher aus im Regedit:
					' Hauptschlüssel:
					' "HKEY_LOCAL_MACHINE\SOFTWARE\Netzlaufwerke\Settings"
					' Name: Language
					' Typ: REG_SZ
					' Wert: deutsch.lng oder english.lng
					Dim langValue As String = TryCast(subKey.GetValue("Language"), String)
					If String.IsNullOrWhiteSpace(langValue) Then Return Nothing

					langValue = langValue.Trim()

					' A rooted path must exist and is returned whole, so the file is loaded from there.
					If IO.Path.IsPathRooted(langValue) Then
						If Not IO.File.Exists(langValue) Then Exit Try
						Return langValue
					End If

					Dim candidate As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, langValue)
					If IO.File.Exists(candidate) Then Return IO.Path.GetFileName(candidate)

				End Using
			End Using

		Catch
		End Try

		Return Nothing

	End Function

	' ----------------------------------------------------------
	' Sprachdatei-Priorität:
	' [1] settings.ini  [visible]  LANG=deutsch.lng
	' [2] Registry      HKLM\...\Settings  Language
	'     (Wert: z. B. "deutsch.lng" oder "english.lng")
	' [3] Systemkultur-Match (2-Buchstabencode: DE, EN …)
	' [4] Englisch
	' [5] Erste Datei mit lang=-Header
	' ----------------------------------------------------------
	Public Shared Function SelectLanguageFile() As String

		' [1] INI
		Dim iniLang As String = ReadIniLanguageFile()
		If Not String.IsNullOrEmpty(iniLang) Then Return iniLang

		' [2] Registry
		Dim regFile As String = ReadRegistryLanguageFile()
		If Not String.IsNullOrEmpty(regFile) Then Return regFile

		' [3] Systemkultur ⁞ lang=-Header der Dateien prüfen
		Dim sysCode As String = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper()
		' Passende Datei finden
		For Each file As String In GetLngFiles()
			' Only the file name is returned. LoadLanguage resolves it again through
			' ResolveLanguageFile, which searches the base directory before Languages and
			' Resources, so a file of the same name there is the one that gets loaded.
			If ReadLangCode(file) = sysCode Then Return IO.Path.GetFileName(file)
		Next

		' [4] Englische Datei suchen
		For Each file As String In GetLngFiles()
			If ReadLangCode(file) = "EN" Then Return IO.Path.GetFileName(file)
		Next

		' [5] Keine EN Datei = irgend eine vorhandene Datei
		Dim first As String = GetLngFiles().FirstOrDefault(Function(file As String) Not String.IsNullOrEmpty(ReadLangCode(file)))
		If first IsNot Nothing Then Return IO.Path.GetFileName(first)
		Return Nothing

	End Function

	' ----------------------------------------------------------
	' Alle verfügbaren Sprachen ermitteln
	' Gibt Dictionary zurück: CODE -> Dateiname
	' ----------------------------------------------------------
	Public Shared Function GetAvailableLanguages() As Dictionary(Of String, String)

		Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

		' Deutsch als Basis ist immer in der Liste
		result("DE") = "deutsch.lng"

		Dim files As List(Of String) = GetLngFiles()

		' Pro Datei den Code aus dem "lang="-Header lesen
		For Each file As String In files

			Dim code As String = ReadLangCode(file)
			' Later files overwrite earlier codes, so with GetLngFiles' order a base-directory
			' file wins. A file with lang=DE replaces the built-in "deutsch.lng" entry.
			If Not String.IsNullOrEmpty(code) Then result(code) = IO.Path.GetFileName(file)

		Next

		Return result

	End Function

	' ----------------------------------------------------------
	' Escape-Sequenzen in Übersetzungswerten umwandeln
	' \\   ‑‑> \
	' \n   ‑‑> Newline (in .lng als literales "\n" gespeichert)
	' \t   ‑‑> Tab
	' ----------------------------------------------------------
	Private Shared Function DecodeEscapes(ByVal value As String) As String

		If String.IsNullOrEmpty(value) Then Return value

		' Escapes are decoded on every T call, never at load time, so the dictionary keeps the raw
		' file text. Example: "Line1\nLine2" becomes two lines.
		' An escaped backslash is held aside until \n and \t are decoded, so "C:\\neu" keeps it.
		Return value.Replace("\\", ChrW(0)) _
					.Replace("\n", Environment.NewLine) _
					.Replace("\t", vbTab) _
					.Replace(ChrW(0), "\")

	End Function


End Class
