' Runs the network-drive form's grid, its right-click menu, the new, edit, delete and disconnect
' actions, and a small size-limited log file. A right-click on a grid row copies that row's drive
' letter, path, user, flags, INI index and decrypted password into shared form fields. The menu
' actions then read those fields and open frmSettings modally. When bolAend is True after the
' dialog closes, the entry's keys are written to or removed from Settings.ini under the row's
' numeric index, the PChk checksum is recomputed and the grid is reloaded. Mouse movement resets
' SekundenZähler, which tExit counts down on each tick until it calls the btnTrennen handler.
Imports System.IO
Imports System.Text
Partial Public Class frmNetz
    Inherits System.Windows.Forms.Form

    '--| Kontektmenue |---

    Private Function MapDriveFehlerText(ByVal code As Integer) As String
        ' Turns a drive-mapping result code into localized text. Any code not listed gets the
        ' MSG_UNBF text with the number appended, so 5 gives that text followed by "5".
        Select Case code
            Case 0 : Return LanguageManager.T("MSG_ERFOLG")
            Case 53 : Return LanguageManager.T("MSG_NWPNG")
            Case 67 : Return LanguageManager.T("MSG_ULNA")
            Case 85 : Return LanguageManager.T("MSG_LBBB")
            Case 1219 : Return LanguageManager.T("MSG_FBOP")
            Case 1244 : Return LanguageManager.T("MSG_BHKZ")
            Case 1326 : Return LanguageManager.T("MSG_ADU")
            Case 86 : Return LanguageManager.T("MSG_PWF")
            Case 87 : Return LanguageManager.T("MSG_UGP")
            Case 1200 : Return LanguageManager.T("MSG_RESNV")
            Case 10 : Return LanguageManager.T("MSG_LWBV")

            Case Else : Return LanguageManager.T("MSG_UNBF") & code.ToString
        End Select
    End Function


    ''' <summary>
    ''' False sorts before True, so entries without password protection come first, and each group
    ''' is ordered by drive letter. A new list is returned and the input list keeps its order.
    ''' </summary>
    Private Function SortiereEintraege(ByVal eintraege As List(Of NetzEintrag)) As List(Of NetzEintrag)
        Return eintraege.OrderBy(Function(x) x.PasswortGeschuetzt).ThenBy(Function(x) x.LW).ToList()
    End Function

    Private Function GetLogPfad() As String
        ' Runs before every log access and creates the Netzlaufwerke folder under the user's local
        ' application data when it is missing, so later file calls never hit a missing directory.
        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim ordner As String = System.IO.Path.Combine(appData, "Netzlaufwerke")
        If Not Directory.Exists(ordner) Then Directory.CreateDirectory(ordner)
        Return System.IO.Path.Combine(ordner, "netzlaufwerk.log")
    End Function

    '--- Logdatei Begrenzung ------
    Private Sub BegrenzeLogdatei()
        ' Rotates the log once it reaches MAX_LOG_GROESSE bytes. The current file becomes
        ' netzlaufwerk_alt.log and replaces any earlier archive, so at most two log files exist
        ' and the next append starts a new file. Every IO error is swallowed here.
        Try
            Dim logPfad As String = GetLogPfad()
            If Not File.Exists(logPfad) Then Return

            Dim info As New FileInfo(logPfad)
            If info.Length < MAX_LOG_GROESSE Then Return

            Dim archiv As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(logPfad), "netzlaufwerk_alt.log")
            ' File.Move throws when the target already exists, so the old archive has to be
            ' deleted first.
            If File.Exists(archiv) Then File.Delete(archiv)
            File.Move(logPfad, archiv)
        Catch
            ' Logging darf das Programm niemals beeinflussen
        End Try
    End Sub
    Private Sub Log(ByVal text As String)
        ' Does nothing unless logAktiv is set. Each line is a local timestamp in yyyy-MM-dd
        ' HH:mm:ss form, two spaces and the text. The size check runs before each append, and
        ' write errors are ignored.
        If Not logAktiv Then Exit Sub
        Try
            BegrenzeLogdatei() ' Größe prüfen, alte ggf. archivieren
            Dim logPfad As String = GetLogPfad()
            File.AppendAllText(logPfad, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") &
                           "  " & text & Environment.NewLine, Encoding.UTF8)
        Catch
        End Try
    End Sub

#Region "--- DataGridView ---"
    Private Sub dgv_Hosts_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        ' Keeps the cell's value from before the edit so CellEndEdit can put it back when column 1
        ' gets invalid input.
        strVorher = CStr(dgvHosts.CurrentRow.Cells(e.ColumnIndex).Value)
    End Sub
    Private Sub dgv_Hosts_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
    End Sub
    Private Sub dgv_Hosts_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        Dim i, intZell As Integer, bSuccess As Boolean
        Dim lPfadw As Long
        Dim strPfadw As String
        Dim strInput As New StringBuilder(1024)

        strPfadw = ""
        lPfadw = 0
        ' Column 9 holds the entry's INI index, which forms the key suffix such as LW3 or Pfad3,
        ' independent of the row's position in the grid.
        i = CInt(dgvHosts.Rows(e.RowIndex).Cells(9).Value)
        intZell = e.ColumnIndex

        Select Case (e.ColumnIndex)

            Case 0
                ' A column 0 edit stores the drive letter. If the entry's Tip key is missing or
                ' empty, a single space is written so that the key exists afterwards.
                bSuccess = IniWriteValue("Netz", "LW" & CStr(i), CStr(dgvHosts.CurrentRow.Cells(intZell).Value), setPath & "\Settings.ini")
                INI.Lesen("Netz", "Tip" & CStr(i), "", strInput, strInput.Capacity, setPath & "\Settings.ini")
                If Len(strInput.ToString) < 1 Then
                    WritePrivateProfileString("Netz", "Tip" & CStr(i), " ", setPath & "\Settings.ini")
                End If
            Case 1
                Dim i2 As Integer
                Dim bSucc As Boolean
                ' Column 1 accepts digits only. Each digit is appended to lPfadw, so "12a" gives
                ' 1, then 12, and at "a" the cell is reset to strVorher and strVorher is saved. An
                ' all-digit value is saved as a number without leading zeros ("007" is saved as
                ' "7") while the cell still shows "007". An empty cell skips the loop and saves
                ' "".
                For i2 = 1 To Len(dgvHosts.CurrentRow.Cells(intZell).Value)
                    If IsNumeric(Mid(dgvHosts.CurrentRow.Cells(intZell).Value, i2, 1)) Then
                        lPfadw = CLng(CStr(lPfadw) & Mid(dgvHosts.CurrentRow.Cells(intZell).Value, i2, 1))
                        strPfadw = CStr(lPfadw)
                    Else
                        dgvHosts.CurrentRow.Cells(intZell).Value = strVorher
                        strPfadw = strVorher
                        Exit For
                    End If
                Next
                bSucc = IniWriteValue("Netz", "Pfad" & CStr(i), strPfadw, setPath & "\Settings.ini")
        End Select
    End Sub
    Private Sub dgv_Hosts_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Any mouse movement over the grid restarts the inactivity countdown that tExit_Tick
        ' decrements.
        SekundenZähler = ProgrammExit

        ' Header cells report index -1, and the new-row placeholder holds no entry, so neither
        ' gets a tooltip.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        If dgvHosts.Rows(e.RowIndex).IsNewRow Then Exit Sub

        Dim pfadTooltip As String = LanguageManager.T("DGV_Pfad_TT")

        ' Columns 1 to 3 show the path tooltip. All other cells have their tooltip cleared.
        If (e.ColumnIndex >= 1 AndAlso e.ColumnIndex <= 3) Then
            dgvHosts.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = pfadTooltip
        Else
            dgvHosts.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = ""
        End If
    End Sub
    Private Sub dgv_Hosts_DoubleClick(sender As Object, e As EventArgs)
        ' A double-click reuses the connect button's handler for the current selection.
        btnVerbinden_Click(btnVerbinden, EventArgs.Empty)
    End Sub
    Private Sub dgv_Hosts_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub

        Dim hti = dgvHosts.HitTest(e.X, e.Y) ' Zeile UND Spalte

        ' Only real data cells open the menu. Header cells, empty grid area and indexes past the
        ' last row are ignored.
        If hti.Type <> DataGridViewHitTestType.Cell OrElse hti.RowIndex < 0 OrElse hti.RowIndex >= dgvHosts.Rows.Count Then
            ' Klick in Leerbereich oder nicht auf Zelle -> kein Menü
            Exit Sub
        End If

        Dim row = dgvHosts.Rows(hti.RowIndex)
        If row.IsNewRow Then Exit Sub ' ignoriert die leere Eingabezeile

        Dim lwVal = row.Cells(0).Value
        ' Rows without a drive letter in column 0 are not treated as entries, so the shared fields
        ' keep their previous values.
        If lwVal Is Nothing OrElse lwVal Is DBNull.Value OrElse String.IsNullOrWhiteSpace(Convert.ToString(lwVal)) Then Exit Sub

        ' sauber selektieren
        dgvHosts.ClearSelection()
        ' Setting CurrentCell makes this row CurrentRow, which ELoeschen removes and
        ' TrenneAusgewaehltesLaufwerk uses for the status reset.
        dgvHosts.CurrentCell = dgvHosts.Rows(hti.RowIndex).Cells(hti.ColumnIndex)
        row.Selected = True

        ' --- nur bei echtem Datensatz weitermachen ---
        strLW = Convert.ToString(row.Cells(0).Value)
        ' These fields are read later by EAendern, ELoeschen and TrenneAusgewaehltesLaufwerk.
        ' strID, taken from column 9, is the INI index.
        strPfad = Convert.ToString(row.Cells(1).Value)
        strPfadName = Convert.ToString(row.Cells(2).Value)
        strBenutzer = Convert.ToString(row.Cells(3).Value)
        strID = Convert.ToString(row.Cells(9).Value)

        ' Both flags start at False, so a missing or unparsable cell counts as False.
        ' Boolean.TryParse accepts "True" or "False" in any letter case.
        bolPW = False
        bolVPN = False
        If row.Cells(5).Value IsNot Nothing AndAlso row.Cells(5).Value IsNot DBNull.Value Then
            Boolean.TryParse(Convert.ToString(row.Cells(5).Value), bolPW)
        End If
        If row.Cells(6).Value IsNot Nothing AndAlso row.Cells(6).Value IsNot DBNull.Value Then
            Boolean.TryParse(Convert.ToString(row.Cells(6).Value), bolVPN)
        End If


        '----- PW einlesen ------
        Dim strInput As New StringBuilder(1024)
        ' The default "Geheim" marks a missing key. That default, a blank value and NUL padding
        ' all leave strPasswort empty. Values starting with "AW|" go through DecryptDrivePassword,
        ' and all others through the legacy CryptInternal with ctSalt.
        INI.Lesen("Netz", "Passwort" & strID, "Geheim", strInput, strInput.Capacity, System.IO.Path.Combine(setPath, "Settings.ini"))
        Dim gelesen As String = strInput.ToString().Trim().Trim(ChrW(0))
        strPasswort = String.Empty
        If Not String.IsNullOrWhiteSpace(gelesen) AndAlso Not String.Equals(gelesen, "Geheim", StringComparison.Ordinal) Then
            If gelesen.StartsWith("AW|", StringComparison.Ordinal) Then
                strPasswort = DecryptDrivePassword(gelesen)
            Else
                strPasswort = CryptInternal(gelesen, False, ctSalt)                            ' alt (nur legacy)
            End If
        End If

        ' AktRow gets the INI index that EAendern writes under, and SelRow gets the grid position.
        ' A non-numeric ID sets both to 0.
        If Integer.TryParse(strID, AktRow) Then
            SelRow = hti.RowIndex
        Else
            AktRow = 0
            SelRow = 0
        End If

        ' Menü immer direkt anzeigen, unabhängig von Pfadfeld
        myMenu.Show(dgvHosts, e.Location)
    End Sub

    Private Sub dgv_Ergebnis_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs)
        SekundenZähler = ProgrammExit
    End Sub

    Private Sub TrenneAusgewaehltesLaufwerk()
        ' strLW comes from the last right-click, so an empty value means no entry was chosen.
        If String.IsNullOrWhiteSpace(strLW) Then
            MessageBox.Show(LanguageManager.T("MSG_KLA"),
                        LanguageManager.T("MSG_LWT"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
            Exit Sub
        End If

        If UnMapDrive(strLW, True) Then
            MessageBox.Show(LanguageManager.T("") & " " & strLW & " " & LanguageManager.T("MSG_LWG"),
                            LanguageManager.T("MSG_LWT"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)

            ' After a successful disconnect, the status of the row made current by the right-click
            ' is cleared.
            Dim rowIdx As Integer = dgvHosts.CurrentCell.RowIndex
            If rowIdx >= 0 AndAlso rowIdx < dgvHosts.Rows.Count Then
                DGV_SetStatus(rowIdx, "", "")
            End If
        Else
            MessageBox.Show(LanguageManager.T("") & " " & strLW & " " & LanguageManager.T("MSG_KNGW"),
                            LanguageManager.T("MSG_LWT"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End If
    End Sub

#End Region

    ' -------- Alle Laufwerke trennen -------
    Private Sub btnTrennen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTrennen.Click
        Dim strLaufwerk(20) As String
        Dim strPWLaufwerk(20) As String
        Dim intCount(20) As String
        Dim strInput As New StringBuilder(1024)
        Dim i As Integer
        Dim bolFehler As Boolean

        ' Reads entries 1 to lRow and unmaps only those whose PW key is "true"; all others stay
        ' connected. The first index with an empty LW is stored in lRow, but the For bound was
        ' taken at loop start, so the remaining indexes are still read.
        For i = 1 To lRow
            INI.Lesen("Netz", "LW" & CStr(i), "", strInput, strInput.Capacity, setPath & "\Settings.ini")
            strLaufwerk(i) = strInput.ToString
            INI.Lesen("Netz", "PW" & CStr(i), " ", strInput, strInput.Capacity, setPath & "\Settings.ini")
            strPWLaufwerk(i) = strInput.ToString
            intCount(i) = CStr(i)
            'Laufwerk freigeben
            If strLaufwerk(i) = "" Then
                If bolFehler = False Then
                    lRow = i
                End If
                bolFehler = True
            Else
                If strPWLaufwerk(i).ToLower = "true" Then
                    If UnMapDrive(strLaufwerk(i), True) Then
                    Else
                    End If
                Else
                End If

            End If
        Next
        ' When aut is "true", the application exits after the disconnect. This also happens when
        ' the countdown triggers this handler.
        If aut.ToLower = "true" Then
            System.Windows.Forms.Application.Exit()
        End If

    End Sub

    '--- Programm beenden ---
    Private Sub btnBeenden_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ' ----- Zähler für den Programmexit -----
    Private Sub tExit_Tick(sender As Object, e As EventArgs)
        ' Each tick counts down by one and shows the rest in lblTime.
        SekundenZähler -= 1
        lblTime.Text = SekundenZähler
        If SekundenZähler <= 0 Then
            ' Zeit erreicht: wie ein Klick auf "Trennen"
            tExit.Stop()
            btnTrennen_Click(btnTrennen, EventArgs.Empty)
        End If
    End Sub

#Region "--- Kontextmenue ---"
    ''' <summary>
    ''' Builds a menu item wired to ContextMenu_Click, with its image scaled to the item's size.
    ''' </summary>
    Private Function CreateMenuItem(ByVal text As String, ByVal img As Image, Optional ByVal name As String = "") As ToolStripMenuItem
        Dim tsi = New ToolStripMenuItem(text, Nothing, AddressOf ContextMenu_Click, name) With {
            .Image = img,
            .ImageScaling = ToolStripItemImageScaling.SizeToFit
        }
        Return tsi
    End Function

    ''' <summary>
    ''' Builds new, edit, delete, a separator and disconnect. Each item's Tag keeps its language key
    ''' and Text its current translation, and all four items share ContextMenu_Click.
    ''' </summary>
    Public Sub CreateKontextMenu()
        Dim m_Neu As ToolStripMenuItem
        Dim m_Bearbeiten As ToolStripMenuItem
        Dim m_Loeschen As ToolStripMenuItem
        Dim m_Trennen As ToolStripMenuItem
        Dim i As Integer

        myMenu = New ContextMenuStrip

        m_Neu = New ToolStripMenuItem
        m_Neu.Name = "mNeu"
        m_Neu.Tag = "MSG_NEU"
        m_Neu.Text = LanguageManager.T("MSG_NEU")
        m_Neu.Image = My.Resources.neu_16
        AddHandler m_Neu.Click, AddressOf ContextMenu_Click
        myMenu.Items.Add(m_Neu)

        m_Bearbeiten = New ToolStripMenuItem
        m_Bearbeiten.Name = "mBearbeiten"
        m_Bearbeiten.Tag = "MSG_BEA"
        m_Bearbeiten.Text = LanguageManager.T("MSG_BEA")
        m_Bearbeiten.Image = My.Resources.edit_16
        AddHandler m_Bearbeiten.Click, AddressOf ContextMenu_Click
        myMenu.Items.Add(m_Bearbeiten)

        m_Loeschen = New ToolStripMenuItem
        m_Loeschen.Name = "mLoeschen"
        m_Loeschen.Tag = "MSG_LOE"
        m_Loeschen.Text = LanguageManager.T("MSG_LOE")
        m_Loeschen.Image = My.Resources.delete_16
        AddHandler m_Loeschen.Click, AddressOf ContextMenu_Click
        myMenu.Items.Add(m_Loeschen)

        myMenu.Items.Add(New ToolStripSeparator())

        m_Trennen = New ToolStripMenuItem
        m_Trennen.Name = "mTrennen"
        m_Trennen.Tag = "MSG_TRENNEN"
        m_Trennen.Text = LanguageManager.T("MSG_TRENNEN")
        m_Trennen.Image = My.Resources.trennen_50
        AddHandler m_Trennen.Click, AddressOf ContextMenu_Click
        i = myMenu.Items.Add(m_Trennen)

        ' Attaching the strip to the grid also lets the grid open it on right-click by itself.
        dgvHosts.ContextMenuStrip = myMenu
    End Sub

    Private Sub ContextMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim miSender As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        With miSender
            ' The dispatch compares the item's Text with the translation at click time. Item texts
            ' must therefore match the active language, or no case matches and the click does
            ' nothing.
            Select Case miSender.Text
                Case LanguageManager.T("MSG_BEA")
                    EAendern()
                Case LanguageManager.T("MSG_LOE")
                    ELoeschen()
                Case LanguageManager.T("MSG_NEU")
                    NeuEintrag()
                Case LanguageManager.T("MSG_TRENNEN")
                    TrenneAusgewaehltesLaufwerk()
            End Select
        End With
    End Sub
    '--- Eintrag ändern ---
    Public Sub EAendern()
        ' The countdown is paused and this form hidden while the modal dialog is open. The dialog
        ' is prefilled from the fields set by the last right-click.
        Dim frmA As New frmSettings
        Dim frm_Rueckgabe As DialogResult

        tExit.Stop()
        Me.Hide()
        frmA.StartPosition = FormStartPosition.CenterScreen
        frmA.TBLW = strLW
        frmA.TBPfad = strPfad
        frmA.TBPfadName = strPfadName
        frmA.TBBenutzer = strBenutzer
        frmA.TBPasswort = strPasswort
        frmA.TBVPN_Chk = bolVPN
        frmA.TBPW_Chk = bolPW

        frmA.BtnUebernehmen.Text = LanguageManager.T("btnUEBER")
        frmA.lblLaufwerk.Text = LanguageManager.T("")
        frmA.chkPW.Text = LanguageManager.T("")
        frmA.lblPfad.Text = LanguageManager.T("lblPFAD")
        frmA.lblPfadname.Text = LanguageManager.T("lblPFADNAME")
        frmA.lblBenutzer.Text = LanguageManager.T("lblBENUTZER")
        frmA.lblPasswort.Text = LanguageManager.T("lblPASSWORT")
        frmA.lblVPN.Text = LanguageManager.T("lblVPN")
        frmA.chkPass.Text = LanguageManager.T("chkPASSWORTV")
        frmA.BtnBeenden.Text = LanguageManager.T("btnABBRUCH")

        frmA.Text = LanguageManager.T("MSG_SB")
        frm_Rueckgabe = frmA.ShowDialog
        Me.Visible = True

        ' All keys are written under AktRow, the INI index, while SelRow only selects the grid
        ' row.
        If bolAend = True Then
            With dgvHosts
                .Rows(SelRow).Selected = True

                Dim bSucc As Boolean
                bSucc = IniWriteValue("Netz", "LW" & CStr(AktRow), strLW, setPath & "\Settings.ini")
                WritePrivateProfileString("Netz", "Pfad" & CStr(AktRow), strPfad, setPath & "\Settings.ini")
                WritePrivateProfileString("Netz", "PfadName" & CStr(AktRow), strPfadName, setPath & "\Settings.ini")
                WritePrivateProfileString("Netz", "Benutzer" & CStr(AktRow), strBenutzer, setPath & "\Settings.ini")
                WritePrivateProfileString("Netz", "VPN" & CStr(AktRow), bolVPN.ToString, setPath & "\Settings.ini")
                strPasswort = frmA.TBPasswort
                ' The password is encrypted again on every save, so a value read through the
                ' legacy path is stored in the same way NeuEintrag stores new entries.
                strPasswort = EncryptDrivePassword(strPasswort)
                WritePrivateProfileString("Netz", "Passwort" & CStr(AktRow), strPasswort, setPath & "\Settings.ini")
                WritePrivateProfileString("Netz", "PW" & CStr(AktRow), bolPW.ToString, setPath & "\Settings.ini")
                ' "PChk" über kumulativen Key-Hash aktualisieren
                Dim _crc As UInt32 = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC()))
                ' The checksum is computed from GetCRC's string after all entry keys have been
                ' written and stored as eight uppercase hex digits.
                WritePrivateProfileString("Setup", "PChk", _crc.ToString("X8"), setPath & "\Settings.ini")
                bolAend = False
                ' Only the result of the first write decides whether the error message appears.
                If bSucc = False Then
                    'INI-Datei konnte nicht geöffnet werden
                    MsgBox(LanguageManager.T("COL_Fehler") & Chr(13) & LanguageManager.T("MSG_SCS"))
                End If
            End With
        End If
        ' The grid is reloaded whether or not the dialog saved anything. Then the countdown is
        ' reset and restarted.
        HostLaden()
        SekundenZähler = ProgrammExit
        tExit.Start()
    End Sub

    Public Sub NeuEintrag()
        Dim frmB As New frmSettings
        Dim frm_Rueckgabe As DialogResult
        Dim bolNeuPW As Boolean

        ' An empty strProgPasswort marks first setup. In that case the dialog also shows program
        ' password, exit and VPN fields, is widened to 390, and the entry is forced to index 1.
        bolNeuPW = False
        tExit.Stop()
        strLW = ""
        strPfadName = ""
        strPfad = ""
        Me.Hide()
        frmB.StartPosition = FormStartPosition.CenterScreen
        If Len(strProgPasswort) < 1 Then
            frmB.lblVPN.Visible = True
            frmB.txtVPN.Visible = True
            frmB.txtPEnde.Visible = True
            frmB.txtProgrammPasswort.Visible = True
            frmB.txtProgrammPasswortW.Visible = True
            frmB.chkPasswort.Visible = True
            frmB.lblPPasswort.Visible = True
            frmB.lblProEnde.Visible = True
            frmB.lblPWieder.Visible = True
            frmB.Width = 390
            lRow = 1
            bolNeuPW = True
        End If

        frmB.BtnUebernehmen.Text = LanguageManager.T("MSG_NEU")
        frmB.lblLaufwerk.Text = LanguageManager.T("")
        frmB.chkPW.Text = LanguageManager.T("")
        frmB.lblPfad.Text = LanguageManager.T("lblPFAD")
        frmB.lblPfadname.Text = LanguageManager.T("lblPFADNAME")
        frmB.lblBenutzer.Text = LanguageManager.T("lblBENUTZER")
        frmB.lblPasswort.Text = LanguageManager.T("lblPASSWORT")
        frmB.chkPass.Text = LanguageManager.T("chkPASSWORTV")
        frmB.BtnBeenden.Text = LanguageManager.T("btnABBRUCH")
        frmB.lblProEnde.Text = LanguageManager.T("lblPROGEND")
        frmB.lblPPasswort.Text = LanguageManager.T("lblPROGPASS")
        frmB.lblPWieder.Text = LanguageManager.T("lblPASSWIEDER")
        frmB.chkPasswort.Text = LanguageManager.T("chkPASSWORTV")
        frmB.Text = LanguageManager.T("MSG_NE")
        ' The path field starts with the UNC prefix "\\".
        frmB.txtPfad.Text = "\\"
        frm_Rueckgabe = frmB.ShowDialog
        ' Abort ends the process at once through End, skipping every save below and the normal
        ' form closing.
        If frm_Rueckgabe = DialogResult.Abort Then
            End
        End If
        Me.Visible = True
        If bolAend = True Then
            If bolNeuPW = True Then
                ' The program password is encrypted with CryptInternal and btSalt, unlike drive
                ' passwords, which use EncryptDrivePassword.
                strProgPasswort = CryptInternal(strProgPasswort, True, btSalt)
                IniWriteValue("Setup", "ProgPasswort", strProgPasswort, setPath & "\Settings.ini")
                WritePrivateProfileString("Setup", "PExit", strPExit, setPath & "\Settings.ini")
                WritePrivateProfileString("Setup", "vpnIP", strVPN, setPath & "\Settings.ini")
            End If
            ' --- Passwort schreiben---
            Dim to_save As String = EncryptDrivePassword(strPasswort)      ' erzeugt "AW|" Token
            ' The new entry's keys are all written under index lRow. Only this first write's
            ' result is checked below.
            Dim writeOk As Boolean = IniWriteValue("Netz", "Passwort" & lRow.ToString, to_save, System.IO.Path.Combine(setPath, "Settings.ini"))
            WritePrivateProfileString("Netz", "LW" & CStr(lRow), strLW, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "Pfad" & CStr(lRow), strPfad, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "PfadName" & CStr(lRow), strPfadName, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "Benutzer" & CStr(lRow), strBenutzer, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "VPN" & CStr(lRow), bolVPN.ToString, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "PW" & CStr(lRow), bolPW.ToString, setPath & "\Settings.ini")
            WritePrivateProfileString("Visible", "lang", Lang, setPath & "\Settings.ini")
            ' -- entfernen von alten Fehlern---
            WritePrivateProfileString("Setup", "Error", vbNullString, setPath & "\Settings.ini")
            ' "PChk" über kumulativen Key-Hash aktualisieren
            Dim _crc As UInt32 = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC()))
            ' The checksum is recomputed only after every key of the entry and the setup section
            ' has been written.
            WritePrivateProfileString("Setup", "PChk", _crc.ToString("X8"), setPath & "\Settings.ini")
            bolAend = False
            If writeOk = False Then
                'INI-Datei konnte nicht geöffnet werden
                MsgBox(LanguageManager.T("COL_Fehler") & Chr(13) & LanguageManager.T("MSG_SCS"))
            End If
        End If
        ' The grid is reloaded and the countdown restarted whether or not anything was saved.
        HostLaden()
        SekundenZähler = ProgrammExit
        tExit.Start()
    End Sub

    Public Sub ELoeschen()
        ' Reuses the settings dialog as a delete confirmation, prefilled from the shared fields
        ' with user and password controls hidden.
        Dim frmA As New frmSettings
        Dim frm_Rueckgabe As DialogResult

        tExit.Stop()
        Me.Hide()
        frmA.StartPosition = FormStartPosition.CenterScreen
        frmA.TBLW = strLW
        frmA.TBPfad = strPfad
        frmA.TBPfadName = strPfadName
        frmA.TBBenutzer = strBenutzer
        frmA.TBPasswort = strPasswort
        frmA.TBVPN_Chk = bolVPN
        frmA.TBPW_Chk = bolPW

        frmA.BtnUebernehmen.Text = LanguageManager.T("MSG_LOE")
        frmA.lblLaufwerk.Text = LanguageManager.T("")
        frmA.chkPW.Text = LanguageManager.T("")
        frmA.lblPfad.Text = LanguageManager.T("lblPFAD")
        frmA.lblPfadname.Text = LanguageManager.T("lblPFADNAME")
        frmA.lblBenutzer.Text = LanguageManager.T("lblBENUTZER")
        frmA.lblPasswort.Text = LanguageManager.T("lblPASSWORT")
        frmA.lblVPN.Text = LanguageManager.T("lblVPN")
        frmA.chkPass.Text = LanguageManager.T("chkPASSWORTV")
        frmA.BtnBeenden.Text = LanguageManager.T("btnABBRUCH")
        frmA.Text = LanguageManager.T("MSG_ALO")
        frmA.txtPassword.Visible = False
        frmA.txtBenutzer.Visible = False
        frmA.chkPass.Visible = False
        frmA.lblBenutzer.Visible = False
        frmA.lblPasswort.Visible = False
        frm_Rueckgabe = frmA.ShowDialog
        Me.Visible = True
        If bolAend = True Then
            dgvHosts.Rows(SelRow).Selected = True
            ' Removes CurrentRow, the row the right-click made current, before the INI keys go.
            dgvHosts.Rows.Remove(dgvHosts.CurrentRow)
            Dim bSucc As Boolean
            ' The keys are deleted under strID, the row's INI index; passing Nothing as the value
            ' to WritePrivateProfileString deletes a key.
            bSucc = IniWriteValue("Netz", "LW" & strID, Nothing, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "Pfad" & strID, Nothing, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "PfadName" & strID, Nothing, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "Benutzer" & strID, Nothing, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "Passwort" & strID, Nothing, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "VPN" & strID, Nothing, setPath & "\Settings.ini")
            WritePrivateProfileString("Netz", "PW" & strID, Nothing, setPath & "\Settings.ini")
            bolAend = False

            ' "PChk" über kumulativen Key-Hash aktualisieren
            Dim _crc As UInt32 = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC()))
            WritePrivateProfileString("Setup", "PChk", _crc.ToString("X8"), setPath & "\Settings.ini")

            If bSucc = False Then
                'INI-Datei konnte nicht geöffnet werden
                MsgBox(LanguageManager.T("COL_Fehler") & Chr(13) & LanguageManager.T("MSG_SCS"))
            End If
        End If
        ' The countdown restarts before the grid is reloaded from the INI file.
        SekundenZähler = ProgrammExit
        tExit.Start()
        HostLaden()
    End Sub
#End Region

End Class
