' Loads up to twenty network-drive entries from the Netz section of Settings.ini into the host
' grid, reorders and rewrites those entries, and maps, unmaps or renames drives through the
' Windows networking and Shell APIs. Each settings edit on this form rewrites a PChk checksum.
' HostLaden compares that value against a fresh CRC32, and when they differ it wipes the settings
' and ends the program. The program password field switches between an editable state and a locked
' "@" state, and it unlocks only after the entered text matches the decrypted stored password. Two
' encryption schemes coexist: CryptInternal uses a salt supplied by the caller and a derived IV,
' while the drive-password pair stores a random salt and IV with each value.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class frmNetz
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills dgvHosts from slots 1 to 20, sets lRow, then runs the settings integrity check; on a
    ''' mismatch the application ends, so callers get no return in that case.
    ''' </summary>
    Public Sub HostLaden()
        Dim LW(20) As String
        Dim Pfad(20) As String
        Dim PfadName(20) As String
        Dim Benutzer(20) As String
        Dim sVPN(20) As String
        Dim Passwort(20) As String
        Dim PW(20) As String
        Dim bVPN(20) As Boolean
        Dim tmpName(20) As String
        dgvHosts.Rows.Clear()
        dgvHosts.Refresh()

        ' lRow stays 1 when all twenty slots are filled; otherwise it becomes the first slot whose
        ' LW is empty, e.g. slots 1–3 filled and 4 empty gives lRow = 4, and Fehler ensures that
        ' only the first gap counts.
        lRow = 1
        Dim Fehler As Boolean

        Dim pass As New System.Text.StringBuilder(1024)
        For i As Integer = 1 To 20
            ' The same StringBuilder serves every key, so each value is copied out with ToString
            ' right after its read.
            INI.Lesen("Netz", "LW" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
            LW(i) = pass.ToString
            INI.Lesen("Netz", "Pfad" & i, " ", pass, pass.Capacity, setPath & "\Settings.ini")
            Pfad(i) = pass.ToString
            INI.Lesen("Netz", "PfadName" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
            PfadName(i) = pass.ToString
            INI.Lesen("Netz", "Benutzer" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
            Benutzer(i) = pass.ToString
            INI.Lesen("Netz", "VPN" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
            Dim boolText As String = pass.ToString.Trim.ToLower()
            ' Only "true", "1", "ja" or "yes" count as VPN enabled, in any letter case and with
            ' surrounding spaces ignored; anything else, including a missing key, gives False.
            bVPN(i) = (boolText = "true" OrElse boolText = "1" OrElse boolText = "ja" OrElse boolText = "yes")
            INI.Lesen("Netz", "Passwort" & i, " ", pass, pass.Capacity, setPath & "\Settings.ini")
            Passwort(i) = pass.ToString
            INI.Lesen("Netz", "PW" & i, " ", pass, pass.Capacity, setPath & "\Settings.ini")
            PW(i) = pass.ToString
            ' Integer i is implicitly converted to its decimal text, so the last grid column holds
            ' the slot number, e.g. "7", matching the numeric suffix of the keys the row was read
            ' from.
            tmpName(i) = i


            ' An empty drive letter marks a free slot; later filled slots are still shown, so a
            ' gap does not stop the loop.
            If LW(i) = "" Then
                If Fehler = False Then
                    lRow = i
                End If
                Fehler = True
            Else
                ' Column order is letter, path, path name, user, an empty fifth column, the PW
                ' value, the VPN bool, two empty columns and the slot number; Passwort(i) is read
                ' but not placed in the grid.
                dgvHosts.Rows.Add(New Object() {LW(i), Pfad(i), PfadName(i), Benutzer(i), "", PW(i), bVPN(i), "", "", tmpName(i)})

            End If
        Next

        ' The default "600" has three characters, while ToString("X8") always yields eight hex
        ' digits, so a missing PChk key never matches and triggers the wipe below.
        INI.Lesen("Setup", "PChk", "600", pass, pass.Capacity, setPath & "\Settings.ini")
        Dim PChk As String = pass.ToString
        Dim sCRC As System.UInt32 = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC))
        If PChk <> sCRC.ToString("X8") Then
            Dim Test As Boolean
            Test = IniWriteValue("Setup", Nothing, "", setPath & "\Settings.ini")
            ' Passing Nothing as the key to WritePrivateProfileString deletes the whole Netz
            ' section, so every stored drive entry is removed before the message appears.
            WritePrivateProfileString("Netz", Nothing, "", setPath & "\Settings.ini")
            WritePrivateProfileString("Setup", "Info", LanguageManager.T("MSG_DSN"), setPath & "\Settings.ini")
            WritePrivateProfileString("Setup", "Error", LanguageManager.T("MSG_GWM"), setPath & "\Settings.ini")

            ' The message box blocks until it is dismissed; the End that follows terminates the
            ' application instead of returning to the caller.
            MsgBox(LanguageManager.T("MSG_DGMF"), MsgBoxStyle.Exclamation, LanguageManager.T("MSG_FMA"))
            End
        End If

    End Sub


    Private Sub txt_ProgrammPW_MouseMove(sender As Object, e As MouseEventArgs)

        Dim shown As Boolean

    End Sub
    ''' <summary>
    ''' Remembers the text on entry so that LostFocus writes settings only when the value actually
    ''' changed.
    ''' </summary>
    Private Sub txt_Timer_GotFocus(sender As Object, e As EventArgs) Handles txtTimer.GotFocus
        tmpPExit = txtTimer.Text
    End Sub
    Private Sub txt_Timer_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTimer.KeyPress
        ' Accepts digits 0–9 (codes 48–57), Backspace (8), space (32) and comma (44); every other
        ' key is swallowed by setting Handled.
        Select Case Asc(e.KeyChar)
            Case 48 To 57, 8, 32, 44
            Case Else
                e.Handled = True
        End Select
    End Sub
    Private Sub txt_Timer_LostFocus(sender As Object, e As EventArgs) Handles txtTimer.LostFocus
        If tmpPExit = Me.txtTimer.Text Then
        Else
            ' The new PExit value is written first, then the CRC32 of GetCRC is recomputed and
            ' stored as PChk, the value HostLaden later compares.
            strPExit = txtTimer.Text
            Dim Test As Boolean = IniWriteValue("Setup", "PExit", strPExit, setPath & "\Settings.ini")
            Dim sCRC As System.UInt32 = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC))
            WritePrivateProfileString("Setup", "PChk", sCRC.ToString("X8"), setPath & "\Settings.ini")
            SekundenZähler = strPExit
        End If
    End Sub
    Private Sub txtVPNIP_GotFocus(sender As Object, e As EventArgs) Handles txtVPNIP.GotFocus
        tmpVPN = txtVPNIP.Text
    End Sub
    Private Sub txtVPNIP_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtVPNIP.KeyPress
        ' Only digits, Backspace (8) and period (46) get through, the characters a dotted IPv4
        ' address needs; the structure of the address is checked on LostFocus.
        Select Case Asc(e.KeyChar)
            Case 48 To 57, 8, 46
            Case Else
                e.Handled = True
        End Select
    End Sub
    Private Sub txtvpnip_lostfocus(sender As Object, e As EventArgs) Handles txtVPNIP.LostFocus
        If tmpVPN = txtVPNIP.Text Then
        Else
            ' An unchanged value writes nothing; a changed value is saved only if IstStrengeIPv4
            ' accepts it, otherwise the text box keeps the rejected text while strVPN keeps the
            ' old value.
            If IstStrengeIPv4(txtVPNIP.Text) Then
                strVPN = txtVPNIP.Text
                ' The Windows profile functions treat section and key names case-insensitively, so
                ' "setup" and "pchk" address the same entries as "Setup" and "PChk" used elsewhere
                ' in this form.
                Dim test As Boolean = IniWriteValue("setup", "vpnIP", strVPN, setPath & "\settings.ini")
                Dim crc As System.UInt32 = CRC32_AW.Compute(System.Text.Encoding.UTF8.GetBytes(GetCRC))
                WritePrivateProfileString("setup", "pchk", crc.ToString("X8"), setPath & "\settings.ini")
            Else
                MessageBox.Show(LanguageManager.T("MSG_UIP4"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the program password field between two states marked by PasswordChar: Chr(0) or "*"
    ''' means editable, while "@" means locked with the timer, VPN IP and two menu items disabled.
    ''' Locking needs no password, but unlocking requires the decrypted password.
    ''' </summary>
    Private Sub btnPWSichtbar1_Click(sender As Object, e As EventArgs)
        Dim Eingabe As String
        Dim Passwort As String = strProgPasswort
        Dim z As Integer
        Dim k As DialogResult
        Dim myMsg As New frmMsg
        If txtProgrammPW.PasswordChar = Chr(0) Or txtProgrammPW.PasswordChar = "*" Then
            ' z is the number of characters to cut so that at most four remain: a 10-character
            ' value gives z = 6 and Substring(0, 4), while a 3-character value keeps z = 0 and
            ' shows all three. The text shown is the stored value, not its decryption.
            If Not strProgPasswort.Length <= 4 Then
                z = strProgPasswort.Length - 4
            End If
            txtProgrammPW.Text = strProgPasswort.Substring(0, strProgPasswort.Length - z)
            txtProgrammPW.PasswordChar = "@"
            txtProgrammPW.Enabled = False
            txtTimer.Enabled = False
            txtVPNIP.Enabled = False
            myMenu.Items("mNeu").Enabled = False
            myMenu.Items("mBearbeiten").Enabled = False
        Else
            myMsg.Text = LanguageManager.T("COL_Passwort")
            myMsg.lblTitel.Text = LanguageManager.T("COL_Passwort")
            myMsg.chkPW.Text = LanguageManager.T("chkPASSWORTV")
            myMsg.btnAbbruch.Text = LanguageManager.T("btnABBRUCH")
            myMsg.btnOK.Text = LanguageManager.T("btnOK")
            k = myMsg.ShowDialog()
            Eingabe = myMsg.txtEingabe.Text
            ' DialogResult.None is 0 and OK is 1, so only those two continue; Cancel (2) and any
            ' higher result leave without a check.
            If k > 1 Then Exit Sub
            ' A single space triggers a message box, an empty entry does nothing, and any other
            ' text is compared.
            If Eingabe = " " Then
                MessageBox.Show(LanguageManager.T("MSG_AKTPASS"))
            ElseIf Eingabe = "" Then
            Else
                If strProgPasswort <> "" Then
                    ' The stored password is decrypted with btSalt before the comparison. If
                    ' strProgPasswort is empty, Passwort stays empty, and because empty input was
                    ' filtered out above, no entry can match.
                    Passwort = CryptInternal(strProgPasswort, False, btSalt)
                End If

                If Eingabe = Passwort Then
                    ' On a match the field shows the clear password, and the nested If flips the
                    ' lock state; the menu items are re-enabled only when adm is not "true" in any
                    ' letter case.
                    txtProgrammPW.Text = Passwort

                    If txtProgrammPW.PasswordChar = "@" Then
                        txtProgrammPW.PasswordChar = "*"
                        txtProgrammPW.Enabled = True
                        txtTimer.Enabled = True
                        txtVPNIP.Enabled = True
                        If adm.ToLower <> "true" Then
                            myMenu.Items("mNeu").Enabled = True
                            myMenu.Items("mBearbeiten").Enabled = True
                        End If
                    Else
                        txtProgrammPW.PasswordChar = "@"
                        txtProgrammPW.Enabled = False
                        txtTimer.Enabled = False
                        txtVPNIP.Enabled = False
                        myMenu.Items("mNeu").Enabled = False
                        myMenu.Items("mBearbeiten").Enabled = False
                    End If
                Else
                    MsgBox(LanguageManager.T("MSG_PIF"), MsgBoxStyle.Critical, LanguageManager.T(""))
                End If
            End If
        End If
    End Sub
    Private Sub btnPWSichtbar_Click(sender As Object, e As EventArgs) Handles btnPWSichtbar.Click

        Dim Eingabe As String
        Dim Passwort As String = strProgPasswort
        Dim myMsg As New frmMsg
        ' A form caption shorter than 15 characters together with Admin set to True sends the
        ' click to DoAdmin instead of the password toggle.
        If Len(Me.Text) < 15 And Admin = True Then
            DoAdmin()
            Exit Sub
        End If

        If txtProgrammPW.PasswordChar = Chr(0) Or txtProgrammPW.PasswordChar = "*" Then
            Dim Z As Integer
            If strProgPasswort.Length > 4 Then Z = strProgPasswort.Length - 4
            ' AdminVisible runs on both transitions: before the field is locked here, and after a
            ' successful match below.
            AdminVisible()
            txtProgrammPW.Text = strProgPasswort.Substring(0, strProgPasswort.Length - Z)
            txtProgrammPW.PasswordChar = "@"
            txtProgrammPW.Enabled = False
            txtTimer.Enabled = False
            txtVPNIP.Enabled = False
            myMenu.Items("mNeu").Enabled = False
            myMenu.Items("mBearbeiten").Enabled = False
        Else
            myMsg.Text = LanguageManager.T("")
            myMsg.lblTitel.Text = LanguageManager.T("")
            myMsg.chkPW.Text = LanguageManager.T("chkPASSWORTV")
            myMsg.btnAbbruch.Text = LanguageManager.T("btnABBRUCH")
            myMsg.btnOK.Text = LanguageManager.T("btnOK")

            Dim K As DialogResult = myMsg.ShowDialog()
            Eingabe = myMsg.txtEingabe.Text

            ' Same flow as btnPWSichtbar1_Click written with the inverse test, so only None (0)
            ' and OK (1) reach the password comparison.
            If K <= 1 Then
                If Eingabe = " " Then
                    MessageBox.Show(LanguageManager.T("MSG_AKTPASS"))
                ElseIf Eingabe = "" Then
                Else
                    If strProgPasswort <> "" Then
                        Passwort = CryptInternal(strProgPasswort, False, btSalt)
                    End If
                    If Eingabe = Passwort Then
                        txtProgrammPW.Text = Passwort
                        AdminVisible()
                        If txtProgrammPW.PasswordChar = "@" Then
                            txtProgrammPW.PasswordChar = "*"
                            txtProgrammPW.Enabled = True
                            txtTimer.Enabled = True
                            txtVPNIP.Enabled = True
                            If adm.ToLower <> "true" Then
                                myMenu.Items("mNeu").Enabled = True
                                myMenu.Items("mBearbeiten").Enabled = True
                            End If
                        Else
                            txtProgrammPW.PasswordChar = "@"
                            txtProgrammPW.Enabled = False
                            txtTimer.Enabled = False
                            txtVPNIP.Enabled = False
                            myMenu.Items("mNeu").Enabled = False
                            myMenu.Items("mBearbeiten").Enabled = False
                        End If
                    Else
                        MsgBox(LanguageManager.T("MSG_PWF"), MsgBoxStyle.Critical, LanguageManager.T(""))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Encrypts or decrypts with AES-256 in CBC mode, taking both key and IV from PBKDF2 over the
    ''' machine name and the given salt. The same input, salt and machine name therefore always give
    ''' the same ciphertext, and text encrypted under one machine name fails to decrypt under
    ''' another.
    ''' </summary>
    Private Function CryptInternal(ByVal input As String, ByVal encrypt As Boolean, salt As Byte()) As String
        If String.IsNullOrEmpty(input) Then
            Return String.Empty
        End If

        ' Rfc2898DeriveBytes itself rejects salts shorter than eight bytes; this check throws an
        ' ArgumentException before the Try, so that error reaches the caller instead of the error
        ' dialog.
        If salt Is Nothing OrElse salt.Length < 8 Then
            Throw New ArgumentException("Der Salt muss mindestens 8 Bytes enthalten.")
        End If

        Try
            Using aesAlg As Aes = Aes.Create()
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7
                ' KeySize and BlockSize must be set before they size the derived key (256 \ 8 = 32
                ' bytes) and IV (128 \ 8 = 16 bytes) below.
                aesAlg.KeySize = 256
                aesAlg.BlockSize = 128

                Using kdf As New Rfc2898DeriveBytes(System.Environment.MachineName, salt)
                    ' Key and IV are consecutive bytes from one derivation stream: the first 32
                    ' bytes form the key and the next 16 the IV. This constructor uses the library
                    ' default iteration count and SHA-1.
                    aesAlg.Key = kdf.GetBytes(aesAlg.KeySize \ 8)
                    aesAlg.IV = kdf.GetBytes(aesAlg.BlockSize \ 8)
                End Using

                If encrypt Then
                    Return EncryptString(input, aesAlg)
                End If

                Return DecryptString(input, aesAlg)
            End Using
        Catch ex As FormatException
            ShowCryptError()
            Return String.Empty
        Catch ex As CryptographicException
            ShowCryptError()
            Return String.Empty
        Catch ex As Exception
            Log("CryptInternal Fehler: " & ex.ToString())
            ShowCryptError()
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns Base64 of the AES ciphertext of the UTF-8 bytes. FlushFinalBlock appends PKCS7
    ''' padding, so 5 input bytes become one 16-byte block and 24 Base64 characters.
    ''' </summary>
    Private Function EncryptString(ByVal plainText As String, ByVal aesAlg As Aes) As String
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
        Using ms As New MemoryStream()
            Using cs As New CryptoStream(ms, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                cs.Write(data, 0, data.Length)
                cs.FlushFinalBlock()
            End Using
            ' ToArray is read after the CryptoStream is disposed, which also closes ms;
            ' MemoryStream.ToArray still works on a closed stream, and by then it holds every
            ' block.
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Mirrors EncryptString. The Base64 text is decoded first, throwing FormatException on bad
    ''' text, then the decryptor writes plaintext into ms. FlushFinalBlock checks and strips the
    ''' padding and raises CryptographicException when it is wrong.
    ''' </summary>
    Private Function DecryptString(ByVal encryptedText As String, ByVal aesAlg As Aes) As String
        Dim data As Byte() = Convert.FromBase64String(encryptedText)
        Using ms As New MemoryStream()
            Using cs As New CryptoStream(ms, aesAlg.CreateDecryptor(), CryptoStreamMode.Write)
                cs.Write(data, 0, data.Length)
                cs.FlushFinalBlock()
            End Using
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Unlike CryptInternal, each call draws a fresh random 16-byte salt and IV, so encrypting the
    ''' same password twice gives different strings. The key is 32 bytes of PBKDF2-SHA256 with
    ''' 100000 iterations over the machine name.
    ''' </summary>
    Public Function EncryptDrivePassword(ByVal password As String) As String
        If String.IsNullOrEmpty(password) Then Return String.Empty

        Dim salt(15) As Byte
        Dim iv(15) As Byte

        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
            rng.GetBytes(iv)
        End Using

        Dim keyBytes As Byte()
        Using derive As New Rfc2898DeriveBytes(System.Environment.MachineName, salt, 100000, HashAlgorithmName.SHA256)
            keyBytes = derive.GetBytes(32)
        End Using

        Dim encryptedBytes As Byte()
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = keyBytes
            aesAlg.IV = iv
            aesAlg.Mode = CipherMode.CBC
            aesAlg.Padding = PaddingMode.PKCS7

            Dim plainBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(password)
            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                    cs.Write(plainBytes, 0, plainBytes.Length)
                    cs.FlushFinalBlock()
                End Using
                encryptedBytes = ms.ToArray()
            End Using
        End Using

        Dim saltB64 As String = Convert.ToBase64String(salt)
        Dim ivB64 As String = Convert.ToBase64String(iv)
        Dim dataB64 As String = Convert.ToBase64String(encryptedBytes)
        ' Produces "AW|salt|iv|data" with each part in Base64. Since "|" is not in the Base64
        ' alphabet, Split recovers exactly four parts. For a 3-character password, three
        ' 24-character Base64 parts plus "AW" and three separators give 77 characters.
        Return String.Join("|", New String() {"AW", saltB64, ivB64, dataB64})
    End Function

    ''' <summary>
    ''' Reverses EncryptDrivePassword, so the derivation parameters (SHA-256, 100000 iterations, 32
    ''' bytes, machine name) must stay identical in both methods or stored values stop decrypting.
    ''' </summary>
    Public Function DecryptDrivePassword(ByVal encryptedValue As String) As String
        If String.IsNullOrWhiteSpace(encryptedValue) Then Return String.Empty

        Try
            ' Surrounding whitespace is removed first, then NUL characters at either end.
            encryptedValue = encryptedValue.Trim().Trim(ChrW(0))
            Dim parts As String() = encryptedValue.Split(New Char() {"|"c})
            ' A value without exactly four parts, or whose first part is not "AW" (compared
            ' case-sensitively), is logged and returns an empty string without a dialog; only
            ' exceptions show MSG_ENE.
            If parts.Length <> 4 Then
                Log("Ungültiges Verschlüsselungsformat. Teile: " & parts.Length.ToString())
                Return String.Empty
            End If

            If Not String.Equals(parts(0), "AW", StringComparison.Ordinal) Then
                Log("Unbekannte Verschlüsselungsversion: " & parts(0))
                Return String.Empty
            End If

            ' Invalid Base64 in any part throws FormatException, and a wrong key or corrupted data
            ' fails at FlushFinalBlock; both end in the Catch.
            Dim salt As Byte() = Convert.FromBase64String(parts(1))
            Dim iv As Byte() = Convert.FromBase64String(parts(2))
            Dim data As Byte() = Convert.FromBase64String(parts(3))

            Dim keyBytes As Byte()
            Using derive As New Rfc2898DeriveBytes(System.Environment.MachineName, salt, 100000, HashAlgorithmName.SHA256)
                keyBytes = derive.GetBytes(32)
            End Using

            Using aesAlg As Aes = Aes.Create()
                aesAlg.Key = keyBytes
                aesAlg.IV = iv
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, aesAlg.CreateDecryptor(), CryptoStreamMode.Write)
                        cs.Write(data, 0, data.Length)
                        cs.FlushFinalBlock()
                    End Using
                    Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
                End Using
            End Using
        Catch ex As Exception
            Log("DecryptDrivePassword Fehler: " & ex.ToString())
            MessageBox.Show(LanguageManager.T("MSG_ENE"), LanguageManager.T("MSG_FPW"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return String.Empty
        End Try
    End Function

    Private Sub ShowCryptError()
        MessageBox.Show(LanguageManager.T("MSG_ENE"), LanguageManager.T("MSG_FPW"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' Rewrites the Netz entries so that every entry whose PW value is not exactly "True" comes
    ''' first and the "True" entries follow, each group keeping its original order. Example: slots 1
    ''' "False", 2 "True", 3 "False" become slots 1, 2, 3 holding former entries 1, 3, 2.
    ''' </summary>
    Public Sub Sortieren()
        ' Serves as two flags per slot: (i, 1, 0) marks the first group and (i, 0, 1) the second,
        ' while the other cells stay zero.
        Dim hasDisconnected(20, 1, 1) As Integer
        Dim i As Integer
        Dim u As Integer
        Dim v As Integer
        Dim LW(20) As String
        Dim Pfad(20) As String
        Dim PfadName(20) As String
        Dim Benutzer(20) As String
        Dim vpn(20) As String
        Dim Passwort(20) As String
        Dim PW(20) As String
        Dim bVPN(20) As Boolean
        Dim tmpName(20) As String
        Dim lrow2(20) As Integer

        If File.Exists(setPath & "\Settings.ini") Then
            Dim pass As New System.Text.StringBuilder(1024)
            lRow = 0
            ' Reading stops at the first empty LW, so slots after a gap are neither counted nor
            ' rewritten; lRow ends as the number of consecutive filled slots from slot 1.
            For i = 1 To 20
                INI.Lesen("Netz", "LW" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
                LW(i) = pass.ToString
                If LW(i) <> "" Then
                    INI.Lesen("Netz", "PW" & i, " ", pass, pass.Capacity, setPath & "\Settings.ini")
                    PW(i) = pass.ToString
                    INI.Lesen("Netz", "Pfad" & i, " ", pass, pass.Capacity, setPath & "\Settings.ini")
                    Pfad(i) = pass.ToString
                    INI.Lesen("Netz", "PfadName" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
                    PfadName(i) = pass.ToString
                    INI.Lesen("Netz", "Benutzer" & i, "", pass, pass.Capacity, setPath & "\Settings.ini")
                    Benutzer(i) = pass.ToString
                    INI.Lesen("Netz", "VPN" & i, "False", pass, pass.Capacity, setPath & "\Settings.ini")
                    Dim boolText As String = pass.ToString.Trim.ToLower()
                    bVPN(i) = (boolText = "true" OrElse boolText = "1" OrElse boolText = "ja" OrElse boolText = "yes")
                    INI.Lesen("Netz", "Passwort" & i, " ", pass, pass.Capacity, setPath & "\Settings.ini")
                    Passwort(i) = pass.ToString
                    ' The comparison is exact and case-sensitive, so "true", or a missing key
                    ' (default " "), falls into the first group.
                    If PW(i) = "True" Then
                        hasDisconnected(i, 0, 1) = 1
                    Else
                        hasDisconnected(i, 1, 0) = 1
                    End If
                Else
                    Exit For
                End If

                lRow += 1

            Next
            For i = 1 To 20
                If hasDisconnected(i, 1, 0) = 1 Then
                    u = u + 1
                    ' u counts the first-group entries written so far, so they land in keys 1..u.
                    WritePrivateProfileString("Netz", "Passwort" & u, Passwort(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "LW" & u, LW(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "Pfad" & u, Pfad(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "PfadName" & u, PfadName(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "Benutzer" & u, Benutzer(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "VPN" & u, bVPN(i).ToString, setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "PW" & u, PW(i), setPath & "\Settings.ini")
                End If
            Next

            For i = 1 To 20
                If hasDisconnected(i, 0, 1) = 1 Then
                    v = v + 1
                    ' In VB, & has lower precedence than +, so "Passwort" & v + u builds
                    ' "Passwort" & (v + u); with u = 2, the first "True" entry goes to key
                    ' Passwort3.
                    WritePrivateProfileString("Netz", "Passwort" & v + u, Passwort(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "LW" & v + u, LW(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "Pfad" & v + u, Pfad(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "PfadName" & v + u, PfadName(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "Benutzer" & v + u, Benutzer(i), setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "VPN" & v + u, bVPN(i).ToString, setPath & "\Settings.ini")
                    WritePrivateProfileString("Netz", "PW" & v + u, PW(i), setPath & "\Settings.ini")

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns 10 when the letter already appears among the logical drives, otherwise the Win32
    ''' result of WNetAddConnection2, where 0 means success. A bare "Z" becomes "Z:" first, and the
    ''' drive roots are joined into one string such as "C:\D:\" for the substring test.
    ''' </summary>
    Public Function MapDrive(ByVal buchstabe As String, ByVal freigabename As String, ByVal Username As String, ByVal Password As String) As Integer

        Dim objNetResource As New frmNetz.NETRESOURCE
        Dim LastError As Integer
        Dim Laufwerke As String
        If buchstabe.EndsWith(":") = False Then buchstabe = buchstabe & ":"
        Laufwerke = Join(Directory.GetLogicalDrives, "")
        If Laufwerke.Contains(buchstabe) Then
            MapDrive = 10
        Else
            objNetResource.lpRemoteName = freigabename
            objNetResource.lpLocalName = buchstabe
            ' dwType 1 is RESOURCETYPE_DISK, and flags 0 pass no connect options.
            objNetResource.dwType = 1

            ' WNetAddConnection2 takes the password before the user name, which is why Password
            ' precedes Username here.
            LastError = WNetAddConnection2(objNetResource, Password, Username, 0)
            MapDrive = LastError
        End If

    End Function

    ''' <summary>
    ''' Cancels the connection for the drive letter; the default ForceDisconnect of True closes it
    ''' even when files are open. Returns True only when the result is 0.
    ''' </summary>
    Public Function UnMapDrive(ByVal buchstabe As String, Optional ByVal ForceDisconnect As Boolean = True) As Boolean

        If buchstabe.EndsWith(":") = False Then buchstabe = buchstabe & ":"

        Dim nResult As Integer

        nResult = WNetCancelConnection2(buchstabe, 0, ForceDisconnect)

        If nResult = 0 Then
            UnMapDrive = True
        Else
            UnMapDrive = False
        End If

    End Function
    ''' <summary>
    ''' Ändert den Namen eines abgebildeten Netzlaufwerks über die Shell.
    ''' </summary>
    ''' <param name="letter">Laufwerksbuchstabe inkl. Doppelpunkt (z. B. "Z:").</param>
    ''' <param name="newName">Neuer Anzeigename des Laufwerks.</param>
    ''' <returns>True, wenn die Umbenennung erfolgreich war.</returns>
    Public Function RenameMapDrive(ByVal letter As String, ByVal newName As String) As Boolean
        If String.IsNullOrWhiteSpace(letter) Then Return False
        If String.IsNullOrWhiteSpace(newName) Then Return False

        Try
            ' "z:\", " Z: " and "z" all reduce to "Z"; anything that does not reduce to a single
            ' letter returns False.
            Dim sanitized As String = letter.Trim().ToUpperInvariant().Replace(":", String.Empty).Replace("\", String.Empty)
            If sanitized.Length <> 1 Then Return False
            If Not Char.IsLetter(sanitized(0)) Then Return False

            Dim drivePath As String = sanitized & ":\"

            ' Shell32 NameSpace on "Z:\" yields a Folder2 whose Self item is the drive, and
            ' setting its Name changes the label shown by the shell. True is returned as soon as
            ' the assignment does not throw, while any COM failure is logged and reported as
            ' False.
            Dim shellApp As New Shell32.Shell()
            Dim objFolder As Object = shellApp.NameSpace(drivePath)
            If objFolder Is Nothing Then Return False

            Dim folder As Shell32.Folder2 = TryCast(objFolder, Shell32.Folder2)
            If folder Is Nothing Then Return False

            Dim folderItem As Shell32.FolderItem = folder.Self
            If folderItem Is Nothing Then Return False

            folderItem.Name = newName.Trim()
            Return True
        Catch ex As Exception
            Log("RenameMapDrive Fehler: " & ex.ToString())
            Return False
        End Try
    End Function

End Class
