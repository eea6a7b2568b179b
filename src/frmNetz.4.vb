Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.IO

Partial Public Class frmNetz
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds one network entry: drive, path, display name, credentials and two flags. None of the
    ''' code here fills or reads it.
    ''' </summary>
    Public Class NetzEintrag
        Public Property ID As Integer
        Public Property LW As String
        Public Property Pfad As String
        Public Property Anzeigename As String
        Public Property Benutzer As String
        Public Property Passwort As String
        Public Property VPN As Boolean
        Public Property PasswortGeschuetzt As Boolean
    End Class

    ''' <summary>
    ''' Without an Ansi or Unicode modifier, a VB Declare marshals strings as ANSI, matching the "A"
    ''' entry point. Declare also records the last Win32 error, which is why
    ''' Marshal.GetLastWin32Error after a zero result reports this call's failure.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String) As Int32


    ''' <summary>
    ''' Builds the string that is hashed into the PChk checksum. It also has side effects: it sets
    ''' lRow, ProgrammExit, SekundenZähler and txtTimer.Text. Only callers that want those values
    ''' refreshed should call it.
    ''' </summary>
    Private Function GetCRC() As String
        Dim iRow As Integer

        ' Arrays are sized 0..20, but only indices 1..20 are used, matching the INI keys
        ' LW1..LW20.
        Dim arLW(20) As String
        Dim arPFad(20) As String
        Dim arPFadName(20) As String
        Dim arBenutzer(20) As String
        Dim arPassword(20) As String
        Dim arPassword2(20) As String
        Dim arVPN(20) As String
        Dim arNr(20) As Boolean
        Dim ar(20) As String
        Dim strCRC As String = ""

        ' lRow ends as the first slot whose LW value is empty. It stays 1 when all 20 slots are
        ' filled.
        lRow = 1
        Dim NoData As Boolean

        ' The same buffer is reused for every read. Each INI.Lesen call overwrites it before
        ' sb.ToString is taken.
        Dim sb As New Text.StringBuilder(1024)
        For iRow = 1 To 20
            INI.Lesen("Netz", "LW" & iRow, "", sb, sb.Capacity, setPath & "\Settings.ini")
            arLW(iRow) = sb.ToString
            ' The default passed for Pfad, Passwort and PW is a single space, while the other keys
            ' pass an empty default.
            INI.Lesen("Netz", "Pfad" & iRow, " ", sb, sb.Capacity, setPath & "\Settings.ini")
            arPFad(iRow) = sb.ToString
            INI.Lesen("Netz", "PfadName" & iRow, "", sb, sb.Capacity, setPath & "\Settings.ini")
            arPFadName(iRow) = sb.ToString
            INI.Lesen("Netz", "Benutzer" & iRow, "", sb, sb.Capacity, setPath & "\Settings.ini")
            arBenutzer(iRow) = sb.ToString
            INI.Lesen("Netz", "VPN" & iRow, "", sb, sb.Capacity, setPath & "\Settings.ini")
            ' The VPN flag accepts true, 1, ja or yes in any case and with surrounding spaces. Any
            ' other value counts as False. The flag is not part of the checksum string.
            Select Case sb.ToString.Trim.ToLower
                Case "true", "1", "ja", "yes"
                    arNr(iRow) = True
                Case Else
                    arNr(iRow) = False
            End Select

            INI.Lesen("Netz", "Passwort" & iRow, " ", sb, sb.Capacity, setPath & "\Settings.ini")
            arPassword(iRow) = sb.ToString
            INI.Lesen("Netz", "PW" & iRow, " ", sb, sb.Capacity, setPath & "\Settings.ini")
            arPassword2(iRow) = sb.ToString

            ' Fields are appended with no separator, in a fixed order per slot. Reordering these
            ' lines changes every checksum already stored in PChk.
            strCRC = strCRC & arLW(iRow)
            strCRC = strCRC & arPFad(iRow)
            strCRC = strCRC & arPFadName(iRow)
            strCRC = strCRC & arBenutzer(iRow)
            strCRC = strCRC & arPassword(iRow)
            strCRC = strCRC & arPassword2(iRow)

            ar(iRow) = iRow
            ' NoData latches on the first empty drive letter. For example, if LW1..LW3 are set and
            ' LW4 is empty, lRow becomes 4 and later empty slots leave it unchanged.
            If arLW(iRow) = "" Then
                If NoData = False Then
                    lRow = iRow
                End If
                NoData = True
            Else

            End If
        Next iRow

        Dim iZeit As Integer
        ' ReadIniInt falls back to 600 when the key is missing or not an integer.
        iZeit = ReadIniInt("Setup", "PExit", 600, IO.Path.Combine(setPath, "Settings.ini"))

        ProgrammExit = iZeit

        ' Zero or negative timer values are also replaced by 600. For example, PExit=0 or PExit=-5
        ' both end up as 600 in the checksum and the countdown.
        If ProgrammExit <= 0 Then
            ProgrammExit = 600
        End If

        txtTimer.Text = ProgrammExit.ToString
        ' The timer value is appended after all 20 slots, so the checksum changes whenever PExit
        ' changes.
        strCRC = strCRC & ProgrammExit
        SekundenZähler = ProgrammExit

        INI.Lesen("Setup", "vpnIP", "0", sb, sb.Capacity, setPath & "\Settings.ini")
        ' The vpnIP value is added only when it differs from "0" after trimming and lowercasing,
        ' so an unset address and "0" give the same checksum.
        Dim sVPN As String = sb.ToString.Trim.ToLower
        If Not sVPN = "0" Then
            strCRC &= sVPN
        End If

        ' The stored, encrypted password text is appended last. Changing the password therefore
        ' requires rewriting PChk.
        INI.Lesen("Setup", "ProgPasswort", "Geheim", sb, sb.Capacity, setPath & "\Settings.ini")
        strCRC &= sb.ToString


        Return strCRC
    End Function

    ''' <summary>
    ''' Maps a language name to its .lng file by exact, case-sensitive match. Unknown names, and
    ''' "German" with a capital letter, fall back to deutsch.lng.
    ''' </summary>
    Function Trans(tmp As String) As String
        Dim returnStr As String
        Select Case tmp
            Case "german"
                returnStr = "deutsch.lng"
            Case "english"
                returnStr = "english.lng"
            Case "french"
                returnStr = "french.lng"
            Case "spanish"
                returnStr = "spanish.lng"
            Case "russian"
                returnStr = "russian.lng"
            Case Else
                returnStr = "deutsch.lng"
        End Select
        Return returnStr
    End Function

    ''' <summary>
    ''' Maps four specific result codes to localized texts. Any other code is shown raw; for
    ''' example, 5 returns "Code -&gt; 5".
    ''' </summary>
    Function RueckMap(tmp As Integer) As String
        Select Case tmp
            Case 0
                Return LanguageManager.T("MSG_EV")
            Case 10
                Return LanguageManager.T("MSG_LSV")
            Case 53
                Return LanguageManager.T("MSG_FNV")
            Case 86
                Return LanguageManager.T("MSG_PBF")
            Case Else
                Return "Code -> " & tmp
        End Select
    End Function


    Private Sub lblAW_Click(sender As Object, e As EventArgs)
        frmAbout.Show()
    End Sub


    ''' <summary>
    ''' Keys.Escape and Keys.F1 compare KeyData, so they match only without modifiers. The Ctrl
    ''' shortcuts compare KeyCode together with e.Control.
    ''' </summary>
    Private Sub KeyAktion(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim path As String = Application.StartupPath
        If e.KeyData = Keys.Escape Then
            ' Sound_Destroy runs before Close so the sound is released while the form still
            ' exists.
            Sound_Destroy()
            Me.Close()
        End If

        If e.KeyData = Keys.F1 Then
            Dim dblAns As Integer
            ' HH.EXE opens the compiled help file with the ms-its protocol. Its path is built from
            ' the application startup folder, so the .chm must sit next to the executable.
            dblAns = Shell("HH.EXE ""ms-its:" & path & "\netzlaufwerk.chm""", vbNormalFocus)
        End If

        If e.KeyData = Keys.F11 Then

        End If

        If e.Control AndAlso e.KeyCode = Keys.A Then
            AdminTools.StarteNeuAlsAdmin()

        End If

        If e.Control AndAlso e.KeyCode = Keys.L Then
            ' Ctrl+L toggles the log button. Marking the key as handled keeps the keystroke from
            ' also reaching the control.
            btnLog.Visible = Not btnLog.Visible
            e.Handled = True
        End If

        If e.Control AndAlso e.KeyCode = Keys.M Then
            LanguageManager.ShowMissingKeys(Me)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Both handlers forward to KeyAktion so the grid and the form share one shortcut table.
    ''' </summary>
    Private Sub dgvHosts_KeyDown(sender As Object, e As KeyEventArgs)
        KeyAktion(sender, e)
    End Sub


    Private Sub frmNetz_KeyDown(sender As Object, e As KeyEventArgs)
        KeyAktion(sender, e)
    End Sub

    ''' <summary>
    ''' If the process is not an administrator, it starts an elevated copy of itself. The form
    ''' closes only when that launch succeeded.
    ''' </summary>
    Private Sub DoAdmin()
        ' Check to see if we are running with administrator privileges
        Dim isAdmin As Boolean = IsAdministrator()
        ' If we are not, then spawn an elevated version of ourself and exit
        If isAdmin = False Then
            Dim fileLocation As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
            Dim result As Boolean = RunElevated(fileLocation)
            If result Then Me.Close()


        End If
    End Sub

    Private Shared Function IsAdministrator() As Boolean
        Dim identity As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()
        Dim principal As New Security.Principal.WindowsPrincipal(identity)
        Return principal.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
    End Function

    Private Shared Function RunElevated(ByVal fileName As String) As Boolean
        Dim info As New ProcessStartInfo()
        ' The runas verb asks Windows for elevation through a UAC prompt. If the user declines,
        ' Process.Start throws a Win32Exception, which ends as False.
        info.Verb = "runas"
        info.FileName = fileName
        Try

            Process.Start(info)
            Return True
        Catch ex As System.ComponentModel.Win32Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each read calls FrageProgrammPasswort again; nothing is cached between reads.
    ''' </summary>
    Private ReadOnly Property ProgrammPasswortGeprueft As Boolean
        Get
            Return FrageProgrammPasswort()
        End Get
    End Property

    Private Sub txtProgrammPW_MouseClick(sender As Object, e As EventArgs)
        Dim btRes As DialogResult

        ' The dialog receives the current password as CryptInternal returns it when called with
        ' False.
        Using objPass As New frmPass(CryptInternal(strProgPasswort, False, btSalt))

            objPass.Label1.Text = LanguageManager.T("lblALTPASSW")                ' "Geben Sie bitte das alte Passwort ein."
            objPass.Label2.Text = LanguageManager.T("lblNEUPASSW")                ' "Geben Sie bitte das neue Passwort ein."
            objPass.Label3.Text = LanguageManager.T("lblPASSWIEDERN")             ' "Geben Sie bitte das neue Passwort zur Überprüfung erneut ein."

            objPass.BtnCancel.Text = LanguageManager.T("btnABBRUCH")
            objPass.BtnOk.Text = LanguageManager.T("btnOK")

            objPass.lblALTPASSWA.Text = LanguageManager.T("lblALTPASSWA")          ' "Passwort - Alt - abweichend"
            objPass.lblALTPASSWF.Text = LanguageManager.T("lblALTPASSWF")          ' "Passwort - Alt - falsch"
            objPass.lblNEUPASSWE.Text = LanguageManager.T("lblNEUPASSWE")          ' "Passwort - Neu - erfolgreich geändert"
            objPass.lblPASSWIEDERF.Text = LanguageManager.T("lblPASSWIEDERF")      ' "Passwort - Wiederholung - falsch"

            objPass.chkPW.Text = LanguageManager.T("chkPASSWORTV")


            btRes = objPass.ShowDialog(Me)

            If btRes = DialogResult.OK Then
                ' The new password is passed through CryptInternal with True before it is stored,
                ' so the INI file never receives the dialog's raw text.
                strProgPasswort = objPass.NewPassword

                strProgPasswort = CryptInternal(strProgPasswort, True, btSalt)
                Dim liRes As Int32 = WritePrivateProfileString("Setup", "ProgPasswort", strProgPasswort, setPath & "\Settings.ini")
                If liRes = 0 Then
                    Dim lastError As Integer = Marshal.GetLastWin32Error()
                    Select Case lastError
                        ' Error 5 gets the read-only or no-write-permission message; other codes
                        ' get a generic text with the error number appended.
                        Case 5 'Datei ggf Readonly oder Keine Schreibrechte
                            MessageBox.Show(LanguageManager.T("MSG_DIDK") & Environment.NewLine & _
                                            LanguageManager.T("MSG_VFSA") & Environment.NewLine & _
                                            setPath, LanguageManager.T("MSG_INIS"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Case 3 'Datei nicht gefunden
                            MessageBox.Show(LanguageManager.T("MSG_PINI") & Environment.NewLine & _
                                            setPath, LanguageManager.T("MSG_INIS"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Case Else
                            MessageBox.Show(LanguageManager.T("MSG_FINI") & Environment.NewLine & _
                                            LanguageManager.T("MSG_DATE") & setPath & Environment.NewLine & _
                                            LanguageManager.T("MSG_W32") & lastError.ToString, LanguageManager.T("MSG_INIS"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Select
                End If

                ' PExit is written here so the file agrees with the timer value that GetCRC will
                ' read.
                WritePrivateProfileString("Setup", "PExit", strPExit, setPath & "\Settings.ini")

                ' This must come after both writes above. GetCRC reads the file again, so the
                ' checksum covers the new password and timer.
                Dim currentCRC As UInteger = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC))

                ' X8 formats the checksum as eight uppercase hex digits with leading zeros, for
                ' example 0000ABCD.
                WritePrivateProfileString("Setup", "PChk", currentCRC.ToString("X8"), setPath & "\Settings.ini")

            Else
            End If
        End Using


    End Sub

    ''' <summary>
    ''' Toggles the VPN address, timer and program-password fields together. txtVPNIP's current
    ''' visibility decides which way all six controls switch.
    ''' </summary>
    Private Sub AdminVisible()
        If txtVPNIP.Visible = True Then

            txtVPNIP.Visible = False
            lblVPNIP.Visible = False

            txtTimer.Visible = False
            lblTimer.Visible = False

            txtProgrammPW.Visible = False
            lblProgrammpasswort.Visible = False

        Else
            txtVPNIP.Visible = True
            lblVPNIP.Visible = True

            txtTimer.Visible = True
            lblTimer.Visible = True

            txtProgrammPW.Visible = True
            lblProgrammpasswort.Visible = True
        End If
    End Sub

    Public Function IstStrengeIPv4(ipText As String) As Boolean
        If String.IsNullOrWhiteSpace(ipText) Then
            Return False
        End If

        Dim parts() As String = ipText.Split("."c)
        If parts.Length <> 4 Then
            Return False
        End If

        For Each part In parts
            If part = "" Then
                Return False
            End If

            Dim number As Integer
            Dim success = Integer.TryParse(part, number)

            If Not success OrElse number < 0 OrElse number > 255 Then
                Return False
            End If

            ' A single "0" is allowed, but "00" or "010" is rejected even though it parses.
            If part.Length > 1 AndAlso part.StartsWith("0") Then
                Return False
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' The step is marshalled to the UI thread when needed, so worker threads may call this. The
    ''' check against Maximum keeps extra calls from overrunning the bar.
    ''' </summary>
    Private Sub ProgressPlus()
        If pbStatus.InvokeRequired Then
            pbStatus.Invoke(Sub()
                                If pbStatus.Value < pbStatus.Maximum Then pbStatus.Value += 1
                            End Sub)
        Else
            If pbStatus.Value < pbStatus.Maximum Then pbStatus.Value += 1
        End If
    End Sub

    ''' <summary>
    ''' Column 9 holds the entry ID. Values are compared as strings, so a cell holding 7 or "7" both
    ''' match ID 7. Returns -1 when no row matches.
    ''' </summary>
    Private Function FindeDgvRowIndexById(id As Integer) As Integer
        For Each row As DataGridViewRow In dgvHosts.Rows
            ' The grid's placeholder row for new input is skipped because it holds no entry.
            If row.IsNewRow Then
                Continue For
            End If

            Dim idValue = row.Cells(9).Value
            If idValue IsNot Nothing AndAlso idValue.ToString() = id.ToString() Then
                Return row.Index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Returns the German message for the first rule that fails, checked in order: length,
    ''' uppercase, lowercase, digit, special character. An empty string means the password passes.
    ''' pwd must not be Nothing. For example, "abcdefgh" fails at the uppercase rule.
    ''' </summary>
    Public Function CheckPasswordRules(pwd As String) As String
        If pwd.Length < 8 Then Return "Mindestens 8 Zeichen."
        If Not pwd.Any(AddressOf Char.IsUpper) Then Return "Mindestens 1 Großbuchstabe."
        If Not pwd.Any(AddressOf Char.IsLower) Then Return "Mindestens 1 Kleinbuchstabe."
        If Not pwd.Any(AddressOf Char.IsDigit) Then Return "Mindestens 1 Zahl."
        ' Only characters in this fixed list count as special. A password whose only special
        ' character is a space or "~" still fails.
        If Not pwd.Any(Function(c) "!§$%&/()=?*+#-_.:,;@<>".Contains(c)) Then Return "Mindestens 1 Sonderzeichen."

        Return ""
    End Function


    ''' <summary>
    ''' Writes one INI value and shows the same localized error messages as the password change.
    ''' Returns False after the message box when the write fails, so callers can stop.
    ''' </summary>
    Public Function IniWriteValue(section As String, key As String, value As String, filePath As String) As Boolean
        Dim liRes As Int32 = WritePrivateProfileString(section, key, value, filePath)
        If liRes = 0 Then
            Dim lastError As Integer = Marshal.GetLastWin32Error()
            Select Case lastError
                Case 5 'Datei ggf Readonly oder Keine Schreibrechte
                    MessageBox.Show(LanguageManager.T("MSG_DIDK") & Environment.NewLine & _
                                    LanguageManager.T("MSG_VFSA") & Environment.NewLine & _
                                    filePath, LanguageManager.T("MSG_INIS"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case 3 'Datei nicht gefunden
                    MessageBox.Show(LanguageManager.T("MSG_PINI") & Environment.NewLine & _
                                    filePath, LanguageManager.T("MSG_INIS"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case Else
                    MessageBox.Show(LanguageManager.T("MSG_FINI") & Environment.NewLine & _
                                    LanguageManager.T("MSG_DATE") & filePath & Environment.NewLine & _
                                    LanguageManager.T("MSG_W32") & lastError.ToString, LanguageManager.T("MSG_INIS"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Select
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sends one ping with a 1000 ms timeout, blocking the caller for up to a second. Any
    ''' exception, such as an unresolvable host, is treated as unreachable.
    ''' </summary>
    Public Function IsVpnServerReachable(ip As String) As Boolean
        Try
            Using ping As New System.Net.NetworkInformation.Ping()
                Dim reply = ping.Send(ip, 1000)
                If reply IsNot Nothing AndAlso reply.Status = IPStatus.Success Then
                    Return True
                End If
            End Using
        Catch
            ' Ignorieren
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads a key as an integer, trimming whitespace and trailing null characters first. For
    ''' example, " 45 " yields 45, while "abc" or an empty value yields defaultValue.
    ''' </summary>
    Private Function ReadIniInt(section As String, key As String, defaultValue As Integer, filePath As String) As Integer
        Dim sb As New System.Text.StringBuilder(256)
        INI.Lesen(section, key, defaultValue.ToString(), sb, sb.Capacity, filePath)

        Dim raw = sb.ToString().Trim().Trim(ChrW(0))

        Dim retval As Integer
        If Integer.TryParse(raw, retval) Then
            Return retval
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Admin-group membership and elevation are shown separately, because under UAC a member of the
    ''' administrators group can still run unelevated.
    ''' </summary>
    Private Sub UpdateStatus()
        ' Aktuellen Status holen
        Dim isAdmin As Boolean = AdminTools.UserIstInAdminGruppe()
        Dim isElevated As Boolean = AdminTools.IstAlsAdminGestartet()

        lblUserAdmin.Text = LanguageManager.T("MSG_BIA") & " " & If(isAdmin, "✅", "⛔")
        lblAppElevated.Text = LanguageManager.T("MSG_PLE") & " " & If(isElevated, "✅", "⛔")

    End Sub

    ''' <summary>
    ''' One handler pair serves both labels. The two status lines appear together while the mouse is
    ''' over either one and hide together when it leaves.
    ''' </summary>
    Private Sub lblUserAdmin_MouseEnter(sender As Object, e As EventArgs) Handles lblUserAdmin.MouseEnter, lblAppElevated.MouseEnter
        lblUserAdmin.Visible = True
        lblAppElevated.Visible = True
    End Sub

    Private Sub lblUserAdmin_MouseLeave(sender As Object, e As EventArgs) Handles lblUserAdmin.MouseLeave, lblAppElevated.MouseLeave
        lblAppElevated.Visible = False
        lblUserAdmin.Visible = False
    End Sub

    ''' <summary>
    ''' Hovering over the picture rechecks both admin states each time before showing the labels, so
    ''' the text reflects a restart as administrator.
    ''' </summary>
    Private Sub PictureBox1_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox1.MouseEnter
        lblUserAdmin.Text = LanguageManager.T("MSG_BIA") & " " & If(AdminTools.UserIstInAdminGruppe, "✅", "⛔")
        lblAppElevated.Text = LanguageManager.T("MSG_PLE") & " " & If(AdminTools.IstAlsAdminGestartet, "✅", "⛔")
        lblUserAdmin.Visible = True
        lblAppElevated.Visible = True

    End Sub

    Private Sub PictureBox1_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox1.MouseLeave
        lblAppElevated.Visible = False
        lblUserAdmin.Visible = False

    End Sub

End Class
