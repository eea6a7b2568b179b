Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class frmNetz
    Inherits System.Windows.Forms.Form

    Dim Anzahl As Integer
    ''' <summary>
    ''' Key material passed to CryptInternal when FrageProgrammPasswort decodes the stored program
    ''' password; ctSalt on the next line plays the same role for drive passwords that lack the
    ''' "AW|" prefix in LadeEintraege.
    ''' </summary>
    Dim btSalt() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Dim ctSalt() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    'Abfrage auf NTLM

    Sub New()

        Dim createdNew As Boolean
        ' The mutex is requested with initial ownership under a fixed name, and createdNew reports
        ' whether this process created it. If another process already created it, the constructor
        ' only sets zweiteInstanz, and frmNetz_Shown later shows the warning and closes the form.
        appMutex = New Mutex(True, "Netzlaufwerk_AW_Einmalig", createdNew)

        If Not createdNew Then
            zweiteInstanz = True
        End If

        InitializeComponent()
        LanguageManager.LoadLanguage()
        Admin = False

    End Sub ' Bestehende Initialisierung beibehalten
    ''' <summary>
    ''' The translations for this menu are applied both in frmNetz_Shown and in SetLanguage, so
    ''' items added to it stay translated after a language switch.
    ''' </summary>
    Dim myMenu As New ContextMenuStrip()

    Private Sub frmNetz_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' A second instance is closed here, before any language or grid setup runs, so it never
        ' touches the combo box or settings.ini.
        If zweiteInstanz Then
            MessageBox.Show(
                LanguageManager.T("MSG_DPBG"),
                LanguageManager.T("MSG_HW"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            Me.Close()
            Return
        End If
        ' isInitializing stays True while the combo box is filled and preselected, so that
        ' cmbLanguage_SelectedIndexChanged returns early instead of calling SetLanguage and
        ' rewriting settings.ini during startup.
        isInitializing = True

        With cmbLanguage
            .DataSource = Nothing
            .Items.Clear()

            ' OwnerDraw aktivieren
            .DrawMode = DrawMode.OwnerDrawFixed
            .DropDownStyle = ComboBoxStyle.DropDownList
            .ItemHeight = 24
        End With

        LanguageManager.LoadLanguage()

        LoadLanguages()
        ' This must run after LoadLanguages, because it searches the combo items that
        ' LoadLanguages just created.
        SyncLanguageComboToCurrentLanguage()

        LanguageManager.ApplyLanguage(Me)
        LanguageManager.ApplyToolTips(Me, tTip)
        LanguageManager.ApplyDataGridViewHeaders(dgvHosts)
        If myMenu IsNot Nothing Then LanguageManager.ApplyToolStripLanguage(myMenu)
        If dgvHosts.ContextMenuStrip IsNot Nothing Then LanguageManager.ApplyToolStripLanguage(dgvHosts.ContextMenuStrip)
        isInitializing = False
    End Sub


    ''' <summary>
    ''' Releasing the mutex lets a later start create it again and run normally. In a second
    ''' instance the mutex is not owned, so ReleaseMutex throws, and the empty Catch swallows that
    ''' exception.
    ''' </summary>
    Private Sub frmNetz_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            If appMutex IsNot Nothing Then
                appMutex.ReleaseMutex()
                appMutex.Dispose()
                appMutex = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each key from GetAvailableLanguages becomes one LanguageItem. The lower-cased key selects
    ''' the flag, the upper-cased key becomes both Code and DisplayName, and the dictionary value is
    ''' kept as FileName for SetLanguage. For example, the key " de " gets the de flag and Code
    ''' "DE", while an unlisted key such as "it" gets the world image.
    ''' </summary>
    Private Sub LoadLanguages()

        cmbLanguage.DataSource = Nothing
        cmbLanguage.Items.Clear()

        Dim languages As Dictionary(Of String, String) = LanguageManager.GetAvailableLanguages()
        For Each kvp In languages
            Dim code As String = kvp.Key.Trim().ToLowerInvariant()
            Dim flagImage As Image = Nothing
            Select Case code
                Case "de" : flagImage = My.Resources.de
                Case "en" : flagImage = My.Resources.en
                Case "fr" : flagImage = My.Resources.fr
                Case "es" : flagImage = My.Resources.es
                Case Else : flagImage = My.Resources.world
            End Select
            cmbLanguage.Items.Add(New LanguageItem With {.Code = kvp.Key.Trim().ToUpperInvariant(), .DisplayName = kvp.Key.Trim().ToUpperInvariant(), .Flag = flagImage, .FileName = kvp.Value})
        Next

        cmbLanguage.Invalidate()
        cmbLanguage.Refresh()

    End Sub

    Private Sub cmbLanguage_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cmbLanguage.DrawItem

        ' The background is drawn before the index checks, so the highlight still appears for
        ' index -1, which is used when the closed box has no selection.
        e.DrawBackground()

        If e.Index < 0 Then Return
        If e.Index >= cmbLanguage.Items.Count Then Return

        Dim item As LanguageItem = TryCast(cmbLanguage.Items(e.Index), LanguageItem)
        If item Is Nothing Then Return

        ' 1. Bild zeichnen
        If item.Flag IsNot Nothing Then
            ' The flag is 20 pixels wide starting at x+2, and the text starts at x+26, which
            ' leaves a 4-pixel gap between them.
            e.Graphics.DrawImage(item.Flag, e.Bounds.Left + 2, e.Bounds.Top + 4, 20, 16)
        End If

        ' 2. Text zeichnen
        Using b As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(item.DisplayName, e.Font, b, e.Bounds.Left + 26, e.Bounds.Top + 4)
        End Using

        e.DrawFocusRectangle()

    End Sub

    Private Sub cmbLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLanguage.SelectedIndexChanged

        If isInitializing Then Return
        If cmbLanguage.SelectedItem Is Nothing Then Return
        Dim lang As LanguageItem = DirectCast(cmbLanguage.SelectedItem, LanguageItem)
        SetLanguage(lang.FileName)

    End Sub

    ''' <summary>
    ''' The choice is persisted before it is loaded, and then every translatable part of the form is
    ''' refreshed. If Me.Tag is set, it holds the translation key for the window title.
    ''' </summary>
    Private Sub SetLanguage(fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then Return
        SaveLanguage(fileName)
        LanguageManager.LoadLanguage(fileName)
        If Me.Tag IsNot Nothing Then Me.Text = LanguageManager.T(Me.Tag.ToString())
        LanguageManager.ApplyLanguage(Me)
        LanguageManager.ApplyToolTips(Me, tTip)
        LanguageManager.ApplyDataGridViewHeaders(dgvHosts)
        If myMenu IsNot Nothing Then LanguageManager.ApplyToolStripLanguage(myMenu)
        If dgvHosts.ContextMenuStrip IsNot Nothing Then LanguageManager.ApplyToolStripLanguage(dgvHosts.ContextMenuStrip)
        cmbLanguage.Invalidate()
        cmbLanguage.Refresh()
    End Sub

    ''' <summary>
    ''' The lines are walked while tracking whether the current section is [Visible]. The first
    ''' LANG= line in that section is replaced; if the section ends without one, a LANG line is
    ''' inserted just before the next section header. For example, "[Visible]", "X=1", "[Netz]"
    ''' becomes "[Visible]", "X=1", "LANG=…", "[Netz]".
    ''' </summary>
    Private Sub SaveLanguage(langFile As String)

        ' Datei absolut zur EXE auflösen
        Dim iniPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.ini")

        Dim lines As List(Of String)

        If File.Exists(iniPath) Then
            ' alle vorhandenen Zeilen einlesen
            lines = File.ReadAllLines(iniPath).ToList()
        Else
            ' Datei existiert noch nicht: leere Liste anlegen
            lines = New List(Of String)
        End If

        Dim inVisible As Boolean = False
        Dim langWritten As Boolean = False

        For i = 0 To lines.Count - 1
            Dim s = lines(i).Trim()

            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                ' Sektion gewechselt
                If inVisible AndAlso Not langWritten Then
                    lines.Insert(i, "LANG=" & langFile)
                    langWritten = True
                    Exit For
                End If
                ' The section name is matched case-insensitively, so "[visible]" also counts.
                inVisible = s.Equals("[Visible]", StringComparison.OrdinalIgnoreCase)

            ElseIf inVisible AndAlso s.StartsWith("LANG=", StringComparison.OrdinalIgnoreCase) Then
                lines(i) = "LANG=" & langFile
                langWritten = True
                Exit For
            End If
        Next

        ' Fall 1: keine Visible-Sektion vorhanden
        If Not inVisible Then
            If lines.Count > 0 AndAlso lines(lines.Count - 1) <> "" Then
                lines.Add("")
            End If
            lines.Add("[Visible]")
            lines.Add("LANG=" & langFile)
            langWritten = True
        End If

        ' Fall 2: Sektion vorhanden, aber LANG nie gesetzt
        If inVisible AndAlso Not langWritten Then
            lines.Add("LANG=" & langFile)
        End If

        ' schreiben
        Try
            ' Write errors are swallowed, and Lang is still set on the next step. The running
            ' program therefore uses the new language even if it could not be saved.
            File.WriteAllLines(iniPath, lines)
        Catch
        End Try

        Lang = langFile 'Sprache merken
    End Sub

    ''' <summary>
    ''' The item whose Code equals LanguageManager.CurrentLanguageCode, ignoring case, is selected.
    ''' isInitializing suppresses SetLanguage during this programmatic selection. SelectedIndex is
    ''' cleared first, so if no item matches, nothing stays selected.
    ''' </summary>
    Private Sub SyncLanguageComboToCurrentLanguage()
        Dim langCode As String = LanguageManager.CurrentLanguageCode

        If String.IsNullOrWhiteSpace(langCode) Then Return
        langCode = langCode.Trim().ToUpperInvariant()

        ' Items is an untyped collection, and the typed range variable casts each entry to
        ' LanguageItem.
        Dim match As LanguageItem =
        Aggregate item As LanguageItem In cmbLanguage.Items
        Where String.Equals(item.Code, langCode, StringComparison.OrdinalIgnoreCase)
        Into FirstOrDefault()
        isInitializing = True
        cmbLanguage.SelectedIndex = -1
        If match IsNot Nothing Then
            cmbLanguage.SelectedItem = match
        End If
        cmbLanguage.Invalidate()
        cmbLanguage.Update()
        cmbLanguage.Refresh()
        isInitializing = False
    End Sub

    ' Liest aus settings.ini die Sprache aus der Sektion [Visible] über Key "LANG" ein.
    ' Gibt den Pfad als String zurück (z.B. "lang\de.ini"). Wenn nicht vorhanden => Nothing.
    Private Function ReadLanguageFromSettingsStrict() As String
        ' The file is accepted only if it consists of exactly one [Visible] section containing
        ' exactly one LANG line, apart from blank lines and lines starting with ";" or "#". Any
        ' other section, any line before the section, any other key, or a second LANG makes the
        ' result Nothing. For example, "[Visible]" followed by "LANG=lang\de.ini" returns
        ' "lang\de.ini", but adding a "[Netz]" line returns Nothing.
        Dim settingsPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.ini")
        If Not File.Exists(settingsPath) Then Return Nothing

        Dim inVisible As Boolean = False
        Dim visibleSeen As Boolean = False
        Dim langSeen As Boolean = False
        Dim langVal As String = Nothing

        For Each raw As String In File.ReadAllLines(settingsPath)
            Dim line As String = raw.Trim()
            If String.IsNullOrWhiteSpace(line) Then Continue For
            If line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For

            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                If line.Equals("[Visible]", StringComparison.OrdinalIgnoreCase) Then
                    If visibleSeen Then Return Nothing
                    visibleSeen = True
                    inVisible = True
                    Continue For
                Else
                    Return Nothing
                End If
            End If

            If Not inVisible Then
                Return Nothing
            End If

            If line.StartsWith("LANG=", StringComparison.OrdinalIgnoreCase) Then
                If langSeen Then Return Nothing
                ' Substring(5) skips exactly the five characters of "LANG=".
                langVal = line.Substring(5).Trim()
                langSeen = True
            Else
                Return Nothing
            End If
        Next

        If Not visibleSeen OrElse Not langSeen OrElse String.IsNullOrWhiteSpace(langVal) Then Return Nothing

        Return langVal
    End Function


    ''' <summary>
    ''' Up to 20 numbered entries are read from the [Netz] section of setPath\Settings.ini. Reading
    ''' stops at the first index whose "LW" key is empty, so the numbering must have no gaps: if LW3
    ''' is missing, LW4 and later are never read. Each entry keeps its index i as ID.
    ''' </summary>
    Private Function LadeEintraege() As List(Of NetzEintrag)
        Dim Liste As New List(Of NetzEintrag)
        Dim sb As New StringBuilder(1024)
        For i As Integer = 1 To 20

            INI.Lesen("Netz", "LW" & i, "", sb, sb.Capacity, setPath & "\Settings.ini")
            Dim eLW As String = sb.ToString()
            If eLW = "" Then Exit For
            INI.Lesen("Netz", "Pfad" & i, "", sb, sb.Capacity, setPath & "\Settings.ini")
            Dim ePfad As String = sb.ToString()
            INI.Lesen("Netz", "PfadName" & i, "", sb, sb.Capacity, setPath & "\Settings.ini")
            Dim eAnzeigename As String = sb.ToString()
            INI.Lesen("Netz", "Benutzer" & i, "", sb, sb.Capacity, setPath & "\Settings.ini")
            Dim eBenutzer As String = sb.ToString()
            INI.Lesen("Netz", "VPN" & i, "", sb, sb.Capacity, setPath & "\Settings.ini")
            ' After trimming and lower-casing, only "true", "1", "ja" or "yes" turn VPN on; an
            ' empty or any other value turns it off.
            Dim sVPN As String = sb.ToString().Trim().ToLower()
            Dim eVPN As Boolean =
                sVPN = "true" OrElse
                sVPN = "1" OrElse
                sVPN = "ja" OrElse
                sVPN = "yes"

            ' Passwort einzeln holen, NICHT 20 Passworte in sb sammeln!
            sb.Clear()
            INI.Lesen("Netz", "Passwort" & i.ToString(), "", sb, sb.Capacity, System.IO.Path.Combine(setPath, "Settings.ini"))
            ' Both whitespace and NUL characters are trimmed, so padding left in the buffer does
            ' not reach the decryption.
            Dim rawPw As String = sb.ToString().Trim().Trim(ChrW(0))
            Dim plainPassword As String = String.Empty
            If Not String.IsNullOrWhiteSpace(rawPw) Then

                ' The "AW|" prefix routes the value to DecryptDrivePassword, and every other
                ' non-empty value goes to CryptInternal with ctSalt. An empty stored value leaves
                ' the password as String.Empty.
                If rawPw.StartsWith("AW|", StringComparison.Ordinal) Then
                    ' DPAPI-geschütztes Passwort des angemeldeten Benutzers entschlüsseln
                    plainPassword = DecryptDrivePassword(rawPw)
                Else
                    plainPassword = CryptInternal(rawPw, False, ctSalt)

                End If
            End If

            ' The default is "False", and only "true" in any letter case counts as protected.
            INI.Lesen("Netz", "PW" & i, "False", sb, sb.Capacity, setPath & "\Settings.ini")
            Dim ePassGeschuetzt As Boolean = (sb.ToString().ToLower() = "true")

            Liste.Add(New NetzEintrag With {.ID = i, .LW = eLW, .Pfad = ePfad, .Anzeigename = eAnzeigename, .Benutzer = eBenutzer, .Passwort = plainPassword, .PasswortGeschuetzt = ePassGeschuetzt, .VPN = eVPN})
        Next
        Return Liste
    End Function

    ''' <summary>
    ''' The stored ProgPasswort value is decoded with btSalt and compared with what the user types
    ''' in frmPasswort. The result is False both when the dialog is cancelled and when the texts
    ''' differ.
    ''' </summary>
    Private Function FrageProgrammPasswort() As Boolean
        Dim sb As New StringBuilder(1024)
        INI.Lesen("Setup", "ProgPasswort", "Geheim", sb, sb.Capacity, setPath & "\Settings.ini")
        Dim gespeichertetb As String = CryptInternal(sb.ToString, False, btSalt)
        Using pwDialog As New frmPasswort()
            If pwDialog.ShowDialog() = DialogResult.OK Then
                Return pwDialog.TBGPasswort = gespeichertetb
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Called from a worker thread, the update is marshalled to the UI thread with the blocking
    ''' Invoke and runs the same checks there. The row colour is chosen by comparing status with
    ''' texts from LanguageManager.T, so callers must pass texts obtained from T under the current
    ''' language, or the row falls back to black.
    ''' </summary>
    Private Sub DGV_SetStatus(row As Integer, status As String, Optional fehler As String = "")
        If dgvHosts.InvokeRequired Then
            dgvHosts.Invoke(Sub()
                                ' Kein doppelter Aufruf – einfach direkt den Code ausführen
                                If row >= 0 AndAlso row < dgvHosts.Rows.Count AndAlso dgvHosts.Columns.Contains("COL_Status") AndAlso dgvHosts.Columns.Contains("COL_Fehler") Then
                                    dgvHosts.Rows(row).Cells("COL_Fehler").Value = fehler
                                    dgvHosts.Rows(row).Cells("COL_Status").Value = status
                                    Select Case status
                                        Case LanguageManager.T("MSG_VBUN")
                                            dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkGreen
                                            dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkGreen
                                        Case LanguageManager.T("COL_Fehler")
                                            dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkRed
                                            dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkRed
                                        Case LanguageManager.T("MSG_VBI")
                                            dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkOrange
                                            dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkOrange
                                        Case Else
                                            dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.Black
                                            dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.Black

                                    End Select
                                    dgvHosts.InvalidateRow(row)
                                    dgvHosts.Refresh()
                                Else
                                    ' An out-of-range row or a missing status or error column only
                                    ' produces a log line, so a row removed in the meantime does
                                    ' not raise an exception.
                                    Log(String.Format("WARN: Ungültiger Zeilenindex {0} für DGV_SetStatus (Count={1})", row, dgvHosts.Rows.Count))
                                End If
                            End Sub)
            Return
        End If

        ' UI-Thread: Zeile prüfen, dann schreiben

        If row >= 0 AndAlso row < dgvHosts.Rows.Count Then
            If Not dgvHosts.Columns.Contains("COL_Status") Then Return
            If Not dgvHosts.Columns.Contains("COL_Fehler") Then Return
            dgvHosts.Rows(row).Cells("COL_Fehler").Value = fehler
            dgvHosts.Rows(row).Cells("COL_Status").Value = status
            Select Case status
                Case LanguageManager.T("MSG_VBUN")
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkGreen
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkGreen
                Case LanguageManager.T("COL_Fehler")
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkRed
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkRed
                Case LanguageManager.T("MSG_VBI")
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkOrange
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkOrange
                Case Else
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.Black
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.Black

            End Select
            dgvHosts.InvalidateRow(row)
            dgvHosts.Refresh()
        Else ' unzulässige Zeile: einfach loggen

            Log(String.Format("WARN: Ungültiger Zeilenindex {0} für DGV_SetStatus (Count={1})", row, dgvHosts.Rows.Count))
        End If

    End Sub

    ' Holt hostname oder ip aus einem Unc Pfad. "\\server\freigabe"
    Private Function HoleServerAusUncPfad(pfad As String) As String
        ' For example, "\\srv01\share\dir" yields "srv01", while a path without the leading double
        ' backslash, such as "C:\x", yields an empty string.
        If String.IsNullOrWhiteSpace(pfad) Then Return ""
        Dim p As String = pfad.Trim()
        If Not p.StartsWith("\\") Then Return ""
        p = p.Substring(2)
        Dim parts As String() = p.Split("\"c)
        If parts.Length = 0 Then Return ""
        Return parts(0).Trim()
    End Function

    Private Sub dgvHosts_DoubleClick(sender As Object, e As EventArgs)

        ' Double-clicking reuses the connect button's click handling rather than duplicating the
        ' connect logic.
        btnVerbinden.PerformClick()

    End Sub

End Class
