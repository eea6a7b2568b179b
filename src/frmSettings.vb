''' <summary>
''' Dialog for entering or editing one network drive mapping: drive letter, UNC path, display name,
''' credentials and options for VPN and a program password. The caller fills the fields through the
''' TB* properties, BearbeiteterEintragId, ProfileMode and ReservedDriveLetters before the form
''' loads. Load then builds the list of free drive letters from the unmounted letters C to Z, minus
''' letters used by other INI slots or other profiles. On accept, the inputs are validated and
''' copied into shared fields of frmNetz, and bolAend and DialogResult OK are set. Abr records that
''' a button ended the dialog, so Closing leaves that result alone.
''' </summary>
Public Class frmSettings
    ''' <summary>
    ''' Set to True by both buttons. While it is False, closing the form any other way forces
    ''' DialogResult Abort in frmSettings_Closing.
    ''' </summary>
    Public Abr As Boolean = False
    ''' <summary>
    ''' 0 marks a new entry. A positive value is the INI slot number (LW1 to LW20) of the edited
    ''' entry. That slot is skipped in the INI scan, and the entry's original letter stays offered
    ''' even if it is mounted.
    ''' </summary>
    Private _BearbeiteterEintragId As Integer = 0
    ''' <summary>
    ''' True, wenn das Formular zum Anlegen/Bearbeiten eines Profils geöffnet wurde.
    ''' In diesem Modus wird der INI-basierte Laufwerks-Scan übersprungen, sodass
    ''' der Laufwerksbuchstabe des aktuell gewählten Profils nicht fälschlich als
    ''' belegt gefiltert wird.
    ''' </summary>
    Private _ProfileMode As Boolean
    ''' <summary>
    ''' Read only in ProfileMode, and ignored when Nothing.
    ''' </summary>
    Private _ReservedDriveLetters As IEnumerable(Of String)
    ''' <summary>
    ''' Written only by the TBLW setter, so TBLW must be set before Load for the original letter to
    ''' be kept and preselected.
    ''' </summary>
    Private urspruenglichesLaufwerk As String = String.Empty
    Public Property BearbeiteterEintragId As Integer
        Get
            Return _BearbeiteterEintragId
        End Get
        Set(value As Integer)
            _BearbeiteterEintragId = value
        End Set
    End Property

    Public Property ProfileMode As Boolean
        Get
            Return _ProfileMode
        End Get
        Set(value As Boolean)
            _ProfileMode = value
        End Set
    End Property

    ''' <summary>
    ''' Enthält die Laufwerksbuchstaben, die bereits von anderen Profilen belegt sind.
    ''' </summary>
    Public Property ReservedDriveLetters As IEnumerable(Of String)
        Get
            Return _ReservedDriveLetters
        End Get
        Set(value As IEnumerable(Of String))
            _ReservedDriveLetters = value
        End Set
    End Property

    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboLW.Items.Clear()
        cboLW.Enabled = True

        ' ── 1. Laufwerke ermitteln, die derzeit vom System als gemountet
        '       gemeldet werden.
        Dim mountedDrives As New List(Of String)(
            IO.Directory.GetLogicalDrives().Select(Function(d) d.Replace("\", "").ToUpper()))

        ' ── 2. A: rausschmeißen, C:–Z: als Pool ─────────────────────────────
        For i = Asc("C"c) To Asc("Z"c)
            ' GetLogicalDrives returns roots like "D:\", and stripping the backslash lets them
            ' compare with the "X:" form built here. The letters A and B are never offered.
            Dim LW As String
            LW = Chr(i) & ":"
            ' Wenn der Buchstabe noch nicht gemountet ist ODER es sich um das
            ' ursprüngliche Laufwerk des bearbeiteten Eintrags handelt,
            ' kann er vom Benutzer als freies Laufwerk angeboten werden.
            If Not mountedDrives.Contains(LW) OrElse
               (BearbeiteterEintragId > 0 AndAlso LW = urspruenglichesLaufwerk) Then
                cboLW.Items.Add(LW)
            End If
        Next

        ' ── 3. Laufwerke ausschließen, die in unserer eigenen INI-Datei
        '       geführt werden, ABER NICHT die des aktuell zu bearbeitenden
        '       Eintrags. Im ProfileMode überspringen.
        Dim path As New Text.StringBuilder(512)
        Dim txt As String
        If Not ProfileMode Then
            ' Each non-empty value in slots LW1 to LW20 of section Netz is upper-cased and removed
            ' from the list. Only a value stored exactly as letter plus colon matches; "D:\" would
            ' not remove "D:". The StringBuilder is reused as the read buffer, with its capacity
            ' of 512 passed as the size.
            For i As Integer = 1 To 20
                If i = BearbeiteterEintragId Then Continue For   ' eigenen Datensatz überspringen
                INI.Lesen("Netz", "LW" & i, "", path, path.Capacity, frmNetz.setPath & "\Settings.ini")
                txt = path.ToString().Trim().ToUpper()
                If txt <> "" AndAlso cboLW.Items.Contains(txt) Then
                    cboLW.Items.Remove(txt)
                End If
            Next
        End If

        ' ── 4. Laufwerksbuchstaben, die bereits von anderen Profilen
        '       belegt sind, aus dem Pool entfernen (nur im ProfileMode).
        If ProfileMode AndAlso ReservedDriveLetters IsNot Nothing Then
            For Each drive In ReservedDriveLetters
                ' Values are trimmed and upper-cased so "e: " removes "E:". Removing a letter that
                ' is absent leaves the list unchanged. Unlike the INI scan, nothing here spares
                ' the edited entry's own letter.
                cboLW.Items.Remove(drive.Trim().ToUpperInvariant())
            Next
        End If

        ' ── 5. Fallback & Vorauswahl ───────────────────────────────────────
        If BearbeiteterEintragId > 0 AndAlso cboLW.Items.Contains(urspruenglichesLaufwerk) Then
            ' Exiting early keeps the original letter selected instead of the first list item.
            cboLW.SelectedItem = urspruenglichesLaufwerk
            Exit Sub
        End If

        If cboLW.Items.Count > 0 Then
            cboLW.SelectedIndex = 0
        Else
            ' When no letter remains, a single placeholder is shown and the combo box is disabled.
            ' The cboLW.Enabled check in Btn_Übernehmen_Click then refuses to save.
            cboLW.Items.Add(LanguageManager.T("MSG_FREI"))
            cboLW.SelectedIndex = 0
            cboLW.Enabled = False
        End If
    End Sub

    Private Sub frmSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Abr = False Then
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End If
    End Sub
    Private Sub Btn_Beenden_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnBeenden.Click
        ' The result is Abort instead of Cancel whenever the program-password fields are visible.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        If txtProgrammPasswort.Visible = True Then
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End If

        Abr = True
    End Sub

    Private Sub Btn_Übernehmen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnUebernehmen.Click
        ' The first check requires an enabled combo box, a selection of exactly two characters
        ' ending in ":" and a path of at least three characters. The UNC format is checked next.
        ' The VPN address is checked only when the form is wider than 210 pixels and the field is
        ' not empty.
        If cboLW.Enabled AndAlso cboLW.SelectedIndex >= 0 AndAlso cboLW.Text.Length = 2 AndAlso cboLW.Text(1) = ":"c AndAlso txtPfad.Text.Length >= 3 Then
            If Not IsValidUncPath(txtPfad.Text) Then
                MsgBox(LanguageManager.T("COL_Fehler") + vbCr + " " + LanguageManager.T("COL_Pfad") + ": " + LanguageManager.T("MSG_MUSS"))
                Exit Sub
            ElseIf Me.Width > 210 AndAlso txtVPN.Text.Length > 0 AndAlso Not frmNetz.IstStrengeIPv4(txtVPN.Text) Then
                MsgBox(LanguageManager.T("COL_Fehler") + vbCr + " " + LanguageManager.T("MSG_VPNIP"))
                Exit Sub
            Else
                ' These frmNetz fields are written before the program-password checks. If a check
                ' below exits, they already hold the new values, but bolAend and DialogResult stay
                ' unset.
                frmNetz.strLW = cboLW.Text
                frmNetz.strPfad = txtPfad.Text
                frmNetz.strPfadName = txtPfadName.Text
                frmNetz.strBenutzer = txtBenutzer.Text
                frmNetz.strPasswort = txtPassword.Text
                frmNetz.bolVPN = chkVPN.Checked
                frmNetz.bolPW = chkPW.Checked

                ' The program password, exit value and VPN text are transferred only when the
                ' password fields are visible. The password must be non-blank and equal to its
                ' repetition.
                If txtProgrammPasswort.Visible = True Then
                    If String.IsNullOrWhiteSpace(txtProgrammPasswort.Text) Then
                        MsgBox(LanguageManager.T("COL_Fehler") + vbCr + LanguageManager.T("") + vbCr + _
                               LanguageManager.T("MSG_DN") + vbCr + vbCr + LanguageManager.T("MSG_LS"))
                        Exit Sub
                    ElseIf txtProgrammPasswort.Text <> txtProgrammPasswortW.Text Then
                        MsgBox(LanguageManager.T("COL_Fehler") + vbCr + LanguageManager.T("MSG_PWH") + vbCr + LanguageManager.T("MSG_IUS"))
                        Exit Sub
                    End If

                    frmNetz.strProgPasswort = txtProgrammPasswort.Text
                    frmNetz.strPExit = txtPEnde.Text
                    frmNetz.strVPN = txtVPN.Text
                End If

                frmNetz.bolAend = True
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Abr = True
            End If
        Else
            MsgBox(LanguageManager.T("COL_Fehler") + vbCr + LanguageManager.T("MSG_LBS") + vbCr + LanguageManager.T("MSG_KLWV") + vbCr + vbCr + LanguageManager.T("MSG_SNV"))
        End If
    End Sub

    Public Property TBLW As String
        Get
            Return cboLW.Text
        End Get
        Set(ByVal value As String)
            ' The original letter is normalized to the list's "X:" form, so " z:\ " becomes "Z:",
            ' and Nothing becomes an empty string.
            urspruenglichesLaufwerk = If(value, String.Empty).Trim().TrimEnd("\"c).ToUpperInvariant()
            cboLW.Text = value
        End Set
    End Property

    Public Property TBPfad As String
        Get
            Return txtPfad.Text
        End Get
        Set(ByVal value As String)
            txtPfad.Text = value
        End Set
    End Property

    Public Property TBPfadName As String
        Get
            Return txtPfadName.Text
        End Get
        Set(ByVal value As String)
            txtPfadName.Text = value
        End Set
    End Property

    Public Property TBBenutzer As String
        Get
            Return txtBenutzer.Text
        End Get
        Set(ByVal value As String)
            txtBenutzer.Text = value
        End Set
    End Property

    Public Property TBPasswort As String
        Get
            Return txtPassword.Text
        End Get
        Set(ByVal value As String)
            txtPassword.Text = value
        End Set
    End Property

    Public Property TBVPN_Chk As Boolean
        Get
            Return chkVPN.Checked
        End Get
        Set(ByVal value As Boolean)
            chkVPN.Checked = value
        End Set
    End Property

    Public Property TBPW_Chk As Boolean
        Get
            Return chkPW.Checked
        End Get
        Set(ByVal value As Boolean)
            chkPW.Checked = value
        End Set
    End Property

    Private Sub chkPasswort_CheckedChanged(sender As Object, e As EventArgs) Handles chkPasswort.CheckedChanged
        If chkPasswort.Checked Then
            ' NullChar shows the text in clear, while '@' masks both password boxes together.
            txtProgrammPasswort.PasswordChar = ControlChars.NullChar
            txtProgrammPasswortW.PasswordChar = ControlChars.NullChar
        Else
            txtProgrammPasswort.PasswordChar = "@"c
            txtProgrammPasswortW.PasswordChar = "@"c
        End If
    End Sub

    Private Sub chkPass_CheckedChanged(sender As Object, e As EventArgs) Handles chkPass.CheckedChanged
        txtPassword.PasswordChar = If(chkPass.Checked, ControlChars.NullChar, "*"c)
    End Sub

    Private Shared Function IsValidUncPath(value As String) As Boolean
        ' The value needs a leading "\\", a non-blank server and share segment, and no NUL, CR or
        ' LF. For example, "\\srv\daten\x" splits into srv, daten, x and passes. "\\srv" yields
        ' one part and "\\srv\" a blank share, so both fail.
        If String.IsNullOrWhiteSpace(value) OrElse Not value.StartsWith("\\", StringComparison.Ordinal) Then
            Return False
        End If

        Dim parts = value.Substring(2).Split("\"c)
        Return parts.Length >= 2 AndAlso
            Not String.IsNullOrWhiteSpace(parts(0)) AndAlso
            Not String.IsNullOrWhiteSpace(parts(1)) AndAlso
            value.IndexOfAny({ControlChars.NullChar, ControlChars.Lf, ControlChars.Cr}) < 0
    End Function

    ''' <summary>
    ''' Checks the characters of perm at indexes 2, 1 and 0 against permneed, adding 1 on a match
    ''' and subtracting 1 otherwise. If index 2 matches, the function returns False before index 1
    ''' is read. The result is True only when index 2 differs and indexes 1 and 0 match; e.g. "xxy"
    ''' with "x" gives -1, 0, 1. Every other case returns the default False, and perm needs at least
    ''' three characters for Substring.
    ''' </summary>
    Public Function Privilege(ByVal perm As String, ByVal permneed As String) As Boolean
        'Rechte Prüfen
        Dim com As Integer = 0
        For t As Integer = 2 To 0 Step -1
            If (t = 0 And com = 2) Or (t = 1 And com = 1) Then
                Privilege = False
                Exit Function
            Else
                If perm.Substring(t, 1) = permneed Then
                    com += 1
                Else
                    com -= 1
                End If
            End If
        Next
        If com = 1 Then
            Privilege = True
        End If
    End Function

    Private Sub txtPfad_GotFocus(sender As Object, e As EventArgs) Handles txtPfad.GotFocus
        ' Places the caret after the first two characters, behind a leading "\\" of a UNC path,
        ' without selecting text.
        txtPfad.Select(2, 0)
    End Sub
End Class
