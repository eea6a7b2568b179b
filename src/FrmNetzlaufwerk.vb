' Maps network drives from stored drive profiles and manages those profiles from a single form.
' Load takes a named mutex so only one instance runs, then InitializeProfilesAsync creates the
' DriveProfiles store, reads the countdown and VPN preferences and fills dgvHosts. Shown applies
' the language and may offer to set up shared management. btnVerbinden_Click walks every entry
' through password, existing-mapping, VPN and SMB checks before mapping and relabelling each
' drive. While verbindungAbbruch is non-Nothing a connect pass is running and the editing actions
' return early; grid column 9 holds the profile ID that ties each row back to its stored entry.
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading.Thread
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports IWshRuntimeLibrary
Imports Microsoft.Win32
Imports System.IO
Imports System.Media
Imports System.Security.Permissions
Imports System.Collections.Generic
Partial Public Class frmNetz
#Region "Deklarationen"
    ''' <summary>
    ''' Stays Nothing until InitializeProfilesAsync succeeds, so nearly every handler that touches
    ''' profiles checks for Nothing first and does nothing in that case.
    ''' </summary>
    Private profiles As DriveProfiles
    ''' <summary>
    ''' Keeps the Win32 INI function's name and signature but only forwards to
    ''' SettingsStore.WriteValue; IniWriteValue treats a result of 0 as a failed write.
    ''' </summary>
    Private Shared Function WritePrivateProfileString(
    ByVal section As String,
    ByVal key As String,
    ByVal value As String,
    ByVal path As String) As Integer
        Return SettingsStore.WriteValue(section, key, value, path)
    End Function
    ''' <summary>
    ''' Shared so it lives as long as the process; the first instance owns it until FormClosed
    ''' releases and disposes it.
    ''' </summary>
    Private Shared appMutex As Mutex
    ''' <summary>
    ''' True when the mutex name already existed at load time; FormClosed then skips ReleaseMutex
    ''' because this process never owned the mutex.
    ''' </summary>
    Private zweiteInstanz As Boolean = False
    Public SP(71) As String 'Texte aus Sprachen.LadeTexte, Index 1 bis 70
    Public strAktIP As String = ""
    Public strRemote As String = "" 'aktueller Name des Remote-PC
    Public strAnyDesk As String = ""
    Public strVorher As String = "" 'enthält den bearbeiteten Eintrag des GridView
    Public strLW As String = ""
    Public strPfad As String = ""
    ''' <summary>
    ''' Filled from profiles.PersonalDirectory and only written to the log in the shown code.
    ''' </summary>
    Friend setPath As String = Nothing
    ''' <summary>
    ''' Last language file chosen in the combo box, set by SaveLanguage together with the stored
    ''' "Language" preference.
    ''' </summary>
    Friend Lang As String = Nothing
    Public strPfadName As String = ""
    Public strBenutzer As String = ""
    Public strPasswort As String = ""
    Public strProgPasswort As String = ""
    Public tmpProgPasswort As String = ""
    Public bolPW As Boolean
    Public bolVPN As Boolean
    Public strPExit As String = ""
    Public tmpPExit As String = ""
    Public strVPN As String = ""
    Public tmpVPN As String = ""
    Public strID As String = ""
    Public bolAny As Boolean
    Public bolVNC As Boolean
    Public bolAend As Boolean
    Public lRow As Integer
    Public AdmInstall As String = Nothing
    Public UserInstall As String = Nothing
    Public AppId As String = "{A2DD3321-2B5C-43ED-937B-7D62B559D901}"
    Private AktRow As Integer
    Private SelRow As Integer
    ''' <summary>
    ''' Seconds left in the idle countdown; tExit_Tick lowers it by one per tick, and mouse movement
    ''' over the grid, closed dialogs and a finished connect pass reset it to ProgrammExit.
    ''' </summary>
    Private SekundenZähler As Integer
    ''' <summary>
    ''' Start value of the countdown, read from the "PExit" preference and kept within 1 to 86400,
    ''' with 600 used when the stored value is missing or out of range.
    ''' </summary>
    Private ProgrammExit As Integer
    ''' <summary>
    ''' Holds the string "true" only when /auto=true was on the command line, otherwise "false"; the
    ''' code compares it as text, sometimes after ToLower.
    ''' </summary>
    Private aut As String = ""
    Private adm As String = ""
    Private Admin As Boolean
    ''' <summary>
    ''' Only the /log=true switch turns this on; while it is False, Log returns at once and no file
    ''' is created.
    ''' </summary>
    Private logAktiv As Boolean = False
    ''' <summary>
    ''' 512000 bytes is 500 × 1024; once the log reaches this size, BegrenzeLogdatei moves it to
    ''' netzlaufwerk_alt.log before the next line is written.
    ''' </summary>
    Private Const MAX_LOG_GROESSE As Long = 512000  ' ca. 500 KB
    ''' <summary>
    ''' Points at mnuProfiles and is what btnPWSichtbar pops up and what the language routines
    ''' retranslate.
    ''' </summary>
    Private myMenu As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' Non-Nothing exactly while btnVerbinden_Click is running; it serves as the busy flag for the
    ''' other handlers, and its token cancels the VPN and SMB waits.
    ''' </summary>
    Private verbindungAbbruch As CancellationTokenSource
    ''' <summary>
    ''' Set when the user closes the form during a connect pass; the pass's Finally block then
    ''' closes the form once the cancellation has unwound.
    ''' </summary>
    Private schliessenNachAbbruch As Boolean
    ''' <summary>
    ''' While True, cmbLanguage_SelectedIndexChanged ignores selection changes, so filling or
    ''' syncing the combo from code does not save a language preference.
    ''' </summary>
    Private isInitializing As Boolean = True
#End Region

#Region "Profilverwaltung"
    ''' <summary>
    ''' Called at the end of Shown. With a shared store present, it only reasks for administration
    ''' when /adm=true was given. Without one, /adm=true or an elevated process starts setup
    ''' directly. Otherwise an interactive (non-auto) user who has not declined before is asked
    ''' once. Answering No stores SharedSetupDeclined=True so the question does not come back.
    ''' </summary>
    Private Sub OfferInitialProgramPassword()
        If profiles Is Nothing Then
            Return
        End If

        Try
            Dim requestedAdministration As Boolean =
                My.Application.CommandLineArgs.Any(Function(arg) arg.Equals("/adm=true", StringComparison.OrdinalIgnoreCase))

            If profiles.SharedExists Then
                If requestedAdministration Then
                    EnsureSharedAdministration()
                End If
                Return
            End If

            If requestedAdministration OrElse DriveProfiles.IsElevated() Then
                InitializeSharedManagement()
            ElseIf aut <> "true" AndAlso
                   profiles.ReadPreference("SharedSetupDeclined", "False") <> "True" Then
                ' A WinForms timer keeps ticking inside a modal dialog's message loop, so the
                ' countdown is paused to keep it from running out and disconnecting drives while
                ' the question is open.
                tExit.Stop()
                If MessageBox.Show(LanguageManager.T("PROFILE_FIRST_SETUP"),
                                   LanguageManager.T("PROFILE_NEW_PASSWORD"),
                                   MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Question) = DialogResult.Yes Then
                    InitializeSharedManagement()
                Else
                    profiles.WritePreference("SharedSetupDeclined", "True")
                End If
            End If
        Catch ex As Exception
            ShowProfileError(ex)
        Finally
            ' Gives the user a full countdown after the prompt; the timer restarts only when no
            ' connect pass is running, because a running pass restarts it itself when it finishes.
            SekundenZähler = ProgrammExit
            If verbindungAbbruch Is Nothing Then
                tExit.Start()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Points myMenu at the designer menu, sets the enabled and checked states, then translates the
    ''' captions.
    ''' </summary>
    Private Sub BuildProfileMenu()
        myMenu = mnuProfiles
        UpdateProfileMenu()
        LanguageManager.ApplyToolStripLanguage(mnuProfiles)
    End Sub

    Private Sub SetupShared_Click(sender As Object, e As EventArgs) Handles mnuSetupShared.Click
        InitializeSharedManagement()
    End Sub

    Private Sub AddShared_Click(sender As Object, e As EventArgs) Handles mnuAddShared.Click
        EditScopedProfile(Nothing, DriveProfileScope.SharedComputer)
    End Sub

    Private Sub AddPersonal_Click(sender As Object, e As EventArgs) Handles mnuAddPersonal.Click
        EditScopedProfile(Nothing, DriveProfileScope.Personal)
    End Sub

    Private Sub EditProfile_Click(sender As Object, e As EventArgs) Handles mnuEditProfile.Click
        EditSelectedProfile()
    End Sub

    Private Sub DeleteProfile_Click(sender As Object, e As EventArgs) Handles mnuDeleteProfile.Click
        DeleteSelectedProfile()
    End Sub

    Private Sub DisconnectProfile_Click(sender As Object, e As EventArgs) Handles mnuDisconnectProfile.Click
        DisconnectSelectedProfile()
    End Sub

    Private Sub AllowPersonal_Click(sender As Object, e As EventArgs) Handles mnuAllowPersonal.Click
        TogglePersonalPolicy()
    End Sub

    Private Sub ChangeProfilePassword_Click(sender As Object, e As EventArgs) Handles mnuChangePassword.Click
        ChangeScopedProgramPassword()
    End Sub

    Private Sub ImportProfiles_Click(sender As Object, e As EventArgs) Handles mnuImportProfiles.Click
        ImportLegacyProfiles()
    End Sub

    Private Sub ProfileMenu_Opening(sender As Object, e As CancelEventArgs) Handles mnuProfiles.Opening
        UpdateProfileMenu()
    End Sub

    ''' <summary>
    ''' Retranslates the scope column for every row from the ID in cell 9, because the grid keeps no
    ''' scope value: IDs above 100 show the personal caption, all others the shared one (101 →
    ''' personal, 100 → shared).
    ''' </summary>
    Private Sub ApplyProfileLanguage()
        LanguageManager.ApplyToolStripLanguage(mnuProfiles)
        For Each row As DataGridViewRow In dgvHosts.Rows
            Dim profileId As Integer
            If Integer.TryParse(Convert.ToString(row.Cells(9).Value), profileId) Then
                row.Cells("COL_ProfileScope").Value = LanguageManager.T(If(profileId > 100, "PROFILE_SCOPE_PERSONAL", "PROFILE_SCOPE_SHARED"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The mnuAddPersonal check lets this return safely if it is called before the menu exists.
    ''' Adding personal profiles is disabled in an elevated process, matching the
    ''' PROFILE_PERSONAL_NORMAL refusals elsewhere. Tag keeps the resource key so the caption can be
    ''' retranslated later.
    ''' </summary>
    Private Sub UpdateProfileMenu()
        If profiles Is Nothing OrElse mnuAddPersonal Is Nothing Then
            Return
        End If

        mnuAddPersonal.Enabled = profiles.PersonalAllowed AndAlso Not DriveProfiles.IsElevated()
        mnuAllowPersonal.Checked = profiles.PersonalAllowed
        mnuAllowPersonal.Enabled = profiles.SharedExists
        mnuSetupShared.Enabled = Not profiles.SharedExists
        mnuChangePassword.Tag = If(profiles.SharedExists, "PROFILE_CHANGE_PASSWORD", "PROFILE_NEW_PASSWORD")
        mnuChangePassword.Text = LanguageManager.T(CStr(mnuChangePassword.Tag))
        ' Shows only a fixed mask when a shared program password exists, never the stored hash.
        txtProgrammPW.Text = If(profiles.SharedExists, "********", "")
    End Sub

    ''' <summary>
    ''' Rebuilds every row from a fresh LoadEntries call. The value order must match the designer's
    ''' columns: cell 4 and the status cell 7 start empty, cell 8 holds the stored error text, and
    ''' cell 9 holds the ID in invariant culture. SelectedProfile, ApplyProfileLanguage and
    ''' FindeDgvRowIndexById read that ID back.
    ''' </summary>
    Private Sub RefreshProfilesGrid()
        If profiles Is Nothing Then
            Return
        End If

        Dim entries As List(Of ProfileDrive) = profiles.LoadEntries()
        dgvHosts.Rows.Clear()
        For Each item As ProfileDrive In entries
            Dim rowIndex As Integer = dgvHosts.Rows.Add(
                item.Letter,
                item.RemotePath,
                item.DisplayName,
                item.UserName,
                "",
                item.RequireProgramPassword.ToString(),
                item.WaitForVpn,
                "",
                If(item.ErrorText, ""),
                item.Id.ToString(Globalization.CultureInfo.InvariantCulture))
            dgvHosts.Rows(rowIndex).Cells("COL_ProfileScope").Value =
                LanguageManager.T(If(item.Scope = DriveProfileScope.SharedComputer, "PROFILE_SCOPE_SHARED", "PROFILE_SCOPE_PERSONAL"))
        Next
        ' Clears the remembered drive letter, since the rows it referred to were just replaced.
        strLW = ""
        UpdateProfileMenu()
    End Sub

    ''' <summary>
    ''' Flattens each stored profile into a NetzEintrag for the connect pass, including the drive
    ''' password and error text; it returns an empty list when no store exists, so the pass reports
    ''' that there are no entries.
    ''' </summary>
    Private Function ProfileConnectionEntries() As List(Of NetzEintrag)
        If profiles Is Nothing Then
            Return New List(Of NetzEintrag)()
        End If

        Return profiles.LoadEntries().
            Select(Function(item) New NetzEintrag With {
                .ID = item.Id,
                .LW = item.Letter,
                .Pfad = item.RemotePath,
                .Anzeigename = item.DisplayName,
                .Benutzer = item.UserName,
                .Passwort = item.Password,
                .PasswortFehler = item.ErrorText,
                .VPN = item.WaitForVpn,
                .PasswortGeschuetzt = item.RequireProgramPassword
            }).ToList()
    End Function

    ''' <summary>
    ''' Reads the ID from cell 9 of the current row and looks it up in a fresh load, so edits and
    ''' deletes work on stored data rather than grid text. Returns Nothing when there is no current
    ''' row, the cell does not parse, or the ID no longer exists.
    ''' </summary>
    Private Function SelectedProfile() As ProfileDrive
        If dgvHosts.CurrentRow Is Nothing Then
            Return Nothing
        End If

        Dim profileId As Integer
        If Not Integer.TryParse(Convert.ToString(dgvHosts.CurrentRow.Cells(9).Value), profileId) Then
            Return Nothing
        End If

        Return profiles.LoadEntries().FirstOrDefault(Function(item) item.Id = profileId)
    End Function

    ''' <summary>
    ''' Non-elevated: asks AdminTools to restart elevated (skipped while a connect pass runs) and
    ''' returns False. Elevated with no shared store yet: returns True, since there is no password
    ''' to check. Otherwise the user must enter the program password, and it must pass
    ''' AuthenticateShared.
    ''' </summary>
    Private Function EnsureSharedAdministration() As Boolean
        If Not DriveProfiles.IsElevated() Then
            If verbindungAbbruch Is Nothing Then
                AdminTools.StarteNeuAlsAdmin()
            End If
            Return False
        End If

        If Not profiles.SharedExists Then
            Return True
        End If

        Dim password As String = AskProgramPassword(profiles.ProgramHash)
        Return password IsNot Nothing AndAlso profiles.AuthenticateShared(password)
    End Function

    ''' <summary>
    ''' Returns the plain password typed by the user, or Nothing. The failed-attempt count and block
    ''' time are read for this hash, and the block time goes to frmMsg. Cancelling returns Nothing
    ''' without recording a failure; a correct entry records success and a wrong one records a
    ''' failure and shows a warning.
    ''' </summary>
    Private Function AskProgramPassword(hash As String) As String
        If String.IsNullOrEmpty(hash) Then
            Return Nothing
        End If

        Dim failedAttempts As Integer
        Dim blockedUntilUtc As DateTime
        profiles.ReadAuthenticationState(hash, failedAttempts, blockedUntilUtc)

        Using dlg As New frmMsg
            dlg.Text = LanguageManager.T("PROFILE_PASSWORD_TITLE")
            dlg.lblTitel.Text = LanguageManager.T("PROFILE_PASSWORD_PROMPT")
            dlg.btnOK.Text = LanguageManager.T("btnOK")
            dlg.btnAbbruch.Text = LanguageManager.T("btnABBRUCH")
            ' DateTime.MinValue is passed through unchanged so the dialog can still recognise it
            ' as the "not blocked" value; only a real block time is converted to UTC.
            dlg.GesperrtBisUtc = If(blockedUntilUtc = DateTime.MinValue,
                                    DateTime.MinValue,
                                    blockedUntilUtc.ToUniversalTime())
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If
            If PasswordSecurity.VerifyProgram(dlg.txtEingabe.Text, hash) Then
                profiles.RecordAuthenticationResult(hash, True)
                Return dlg.txtEingabe.Text
            End If
        End Using

        profiles.RecordAuthenticationResult(hash, False)
        MessageBox.Show(LanguageManager.T("PROFILE_PASSWORD_WRONG"),
                        LanguageManager.T("PROFILE_PASSWORD_TITLE"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens frmPass with an empty hash so a brand-new password is entered, and returns its program
    ''' hash, or Nothing when the dialog is cancelled.
    ''' </summary>
    Private Function NewProgramHash() As String
        Using dlg As New frmPass("")
            LanguageManager.ApplyLanguage(dlg)
            dlg.Text = LanguageManager.T("PROFILE_NEW_PASSWORD")
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If
            Return PasswordSecurity.HashProgram(dlg.NewPassword)
        End Using
    End Function

    ''' <summary>
    ''' Opens the editor for the grid's current profile in that profile's own scope; nothing happens
    ''' without a selected, known profile.
    ''' </summary>
    Private Sub EditSelectedProfile()
        Try
            Dim item As ProfileDrive = SelectedProfile()
            If item IsNot Nothing Then
                EditScopedProfile(item, item.Scope)
            End If
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits item, or creates a new profile in the given scope when item is Nothing. Shared
    ''' profiles require EnsureSharedAdministration. Personal profiles require a non-elevated
    ''' process and the personal-profile policy. The first shared profile, created before any shared
    ''' store exists, also asks for a new program password hash that Save receives with the entry.
    ''' </summary>
    Private Sub EditScopedProfile(item As ProfileDrive, scope As DriveProfileScope)
        ' This return happens before the Try, so the Finally below runs only when no connect pass
        ' is active.
        If profiles Is Nothing OrElse verbindungAbbruch IsNot Nothing Then
            Return
        End If

        ' Paused so the countdown cannot run out while the settings dialog or message boxes are
        ' open.
        tExit.Stop()
        Try
            If scope = DriveProfileScope.SharedComputer Then
                If Not EnsureSharedAdministration() Then
                    Return
                End If
            Else
                If DriveProfiles.IsElevated() Then
                    Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_NORMAL"))
                End If
                If Not profiles.PersonalAllowed Then
                    Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_DISABLED"))
                End If
            End If

            Dim newHash As String = Nothing
            If scope = DriveProfileScope.SharedComputer AndAlso Not profiles.SharedExists Then
                newHash = NewProgramHash()
                If newHash Is Nothing Then
                    Return
                End If
            End If

            ' A new profile starts with Slot 0 and an ID of 0 in the dialog.
            Dim creating As Boolean = (item Is Nothing)
            If creating Then
                item = New ProfileDrive With {.Scope = scope, .Slot = 0}
            End If

            Using dlg As New frmSettings
                LanguageManager.ApplyLanguage(dlg)
                dlg.Text = LanguageManager.T(If(scope = DriveProfileScope.SharedComputer,
                                               "PROFILE_TITLE_SHARED",
                                               "PROFILE_TITLE_PERSONAL"))
                dlg.ProfileMode = True
                dlg.BearbeiteterEintragId = If(creating, 0, item.Id)
                ' Letters the dialog must not accept. Creating reserves every stored letter;
                ' editing leaves out the edited profile's own letter. For example, editing ID 3 on
                ' Z: keeps Z selectable so the profile can keep its letter.
                dlg.ReservedDriveLetters = profiles.LoadEntries().
                    Where(Function(other) creating OrElse other.Id <> item.Id).
                    Select(Function(other) other.Letter).
                    ToList()
                dlg.TBLW = If(item.Letter, "")
                ' A new profile's path starts with the UNC prefix so the user only types server
                ' and share.
                dlg.TBPfad = If(item.RemotePath, "\\")
                dlg.TBPfadName = If(item.DisplayName, "")
                dlg.TBBenutzer = If(item.UserName, "")
                dlg.TBPasswort = If(item.Password, "")
                dlg.TBVPN_Chk = item.WaitForVpn
                ' Personal profiles are never password-protected: the checkbox is disabled for
                ' them, and the scope test is applied again when the result is read back.
                dlg.TBPW_Chk = (scope = DriveProfileScope.SharedComputer AndAlso item.RequireProgramPassword)
                dlg.chkPW.Enabled = (scope = DriveProfileScope.SharedComputer)
                dlg.chkPW.Text = LanguageManager.T("PROFILE_REQUIRE_PASSWORD")
                ' ErrorText comes from the store when the saved password has a problem; the user
                ' is told to enter it again before the dialog opens.
                If item.ErrorText IsNot Nothing Then
                    MessageBox.Show(item.ErrorText & vbCrLf & LanguageManager.T("PROFILE_REENTER_PASSWORD"),
                                    LanguageManager.T("PROFILE_CHECK_ENTRY"), MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                End If
                bolAend = False
                If dlg.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                item.Letter = dlg.TBLW
                item.RemotePath = dlg.TBPfad
                item.DisplayName = dlg.TBPfadName
                item.UserName = dlg.TBBenutzer
                item.Password = dlg.TBPasswort
                item.WaitForVpn = dlg.TBVPN_Chk
                item.RequireProgramPassword = (scope = DriveProfileScope.SharedComputer AndAlso dlg.TBPW_Chk)
                profiles.Save(item, newHash)
            End Using
            ' Save may have created the shared store with newHash, so the cached program hash is
            ' reread.
            strProgPasswort = profiles.ProgramHash
            RefreshProfilesGrid()
        Catch ex As Exception
            ShowProfileError(ex)
        Finally
            ' Unconditional restart is consistent with the early return above, because this block
            ' only runs when no connect pass was active at entry.
            bolAend = False
            SekundenZähler = ProgrammExit
            tExit.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected profile after a scope check and a confirmation. Shared entries need
    ''' administration; personal entries are refused in an elevated process.
    ''' </summary>
    Private Sub DeleteSelectedProfile()
        If verbindungAbbruch IsNot Nothing Then
            Return
        End If

        Try
            Dim item As ProfileDrive = SelectedProfile()
            If item Is Nothing Then
                Return
            End If
            If item.Scope = DriveProfileScope.SharedComputer AndAlso Not EnsureSharedAdministration() Then
                Return
            End If
            If item.Scope = DriveProfileScope.Personal AndAlso DriveProfiles.IsElevated() Then
                Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_NORMAL"))
            End If

            If MessageBox.Show(LanguageManager.TF("PROFILE_DELETE_CONFIRM", item.Letter),
                               LanguageManager.T("MSG_LOE"),
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If

            profiles.Delete(item)
            RefreshProfilesGrid()
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips the store's personal-profile policy. Only disabling asks for confirmation; enabling is
    ''' applied at once. The administration check runs after the busy check and before the
    ''' shared-store check.
    ''' </summary>
    Private Sub TogglePersonalPolicy()
        Try
            If verbindungAbbruch IsNot Nothing OrElse Not EnsureSharedAdministration() OrElse Not profiles.SharedExists Then
                Return
            End If
            Dim allowed As Boolean = Not profiles.PersonalAllowed
            If Not allowed AndAlso
               MessageBox.Show(LanguageManager.T("PROFILE_DISABLE_CONFIRM"),
                               LanguageManager.T("PROFILE_ALLOW_PERSONAL"),
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If
            profiles.SetPersonalAllowed(allowed)
            RefreshProfilesGrid()
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the shared store with a new program password. It exits when a pass is running or a
    ''' store already exists, and EnsureSharedAdministration may relaunch the program elevated
    ''' instead.
    ''' </summary>
    Private Sub InitializeSharedManagement()
        If profiles Is Nothing Then
            Return
        End If

        tExit.Stop()
        Try
            ' Checks the cheap conditions first so the elevation restart or password prompt only
            ' happens when setup can actually proceed.
            If verbindungAbbruch IsNot Nothing OrElse profiles.SharedExists OrElse Not EnsureSharedAdministration() Then
                Return
            End If
            Dim newHash As String = NewProgramHash()
            If newHash Is Nothing Then
                Return
            End If
            profiles.InitializeShared(newHash)
            strProgPasswort = profiles.ProgramHash
            RefreshProfilesGrid()
            MessageBox.Show(LanguageManager.T("PROFILE_SETUP_DONE"),
                            LanguageManager.T("PROFILE_MANAGE"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ShowProfileError(ex)
        Finally
            SekundenZähler = ProgrammExit
            If verbindungAbbruch Is Nothing Then
                tExit.Start()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Changes the shared program password. Without a shared store this turns into first-time
    ''' setup; otherwise administration is checked first, and frmPass gets the current hash.
    ''' </summary>
    Private Sub ChangeScopedProgramPassword()
        Try
            If profiles Is Nothing OrElse verbindungAbbruch IsNot Nothing Then
                Return
            End If
            If Not profiles.SharedExists Then
                InitializeSharedManagement()
                Return
            End If
            If Not EnsureSharedAdministration() Then
                Return
            End If

            Using dlg As New frmPass(profiles.ProgramHash)
                LanguageManager.ApplyLanguage(dlg)
                If dlg.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                profiles.ChangeProgramPassword(PasswordSecurity.HashProgram(dlg.NewPassword))
            End Using
            ' The cache is refreshed from the store after the change, not from the hash computed
            ' above.
            strProgPasswort = profiles.ProgramHash
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects the selected profile's drive, without force. It is refused when the profile has
    ''' a stored error or when its letter is not mapped to exactly its path. A non-zero Win32 result
    ''' becomes a Win32Exception so the system message is shown.
    ''' </summary>
    Private Sub DisconnectSelectedProfile()
        Try
            Dim item As ProfileDrive = SelectedProfile()
            If item Is Nothing Then
                Return
            End If
            If item.ErrorText IsNot Nothing Then
                Throw New InvalidOperationException(item.ErrorText)
            End If
            If NetworkDriveService.ExistingStatus(item.Letter, item.RemotePath) <> NetworkDriveService.AlreadyConnected Then
                Throw New InvalidOperationException(LanguageManager.T("PROFILE_NOT_MAPPED"))
            End If

            Dim result As Integer = NetworkDriveService.Disconnect(item.Letter, False)
            If result <> 0 Then
                Throw New Win32Exception(result)
            End If
            RefreshProfilesGrid()
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Imports profiles from an INI file. Yes means shared and No means personal, with the same
    ''' scope rules as editing. If the file holds a program password entry, the user must know that
    ''' password before it is migrated. A first shared import without one asks for a new password.
    ''' </summary>
    Private Sub ImportLegacyProfiles()
        Try
            If verbindungAbbruch IsNot Nothing Then
                Return
            End If
            Dim answer As DialogResult = MessageBox.Show(
                LanguageManager.TF("PROFILE_IMPORT_CHOICE", WindowsIdentity.GetCurrent().Name),
                LanguageManager.T("PROFILE_CHOOSE_SCOPE"),
                MessageBoxButtons.YesNoCancel,
                MessageBoxIcon.Question)
            If answer = DialogResult.Cancel Then
                Return
            End If

            Dim scope As DriveProfileScope = If(answer = DialogResult.Yes,
                                                DriveProfileScope.SharedComputer,
                                                DriveProfileScope.Personal)
            If scope = DriveProfileScope.SharedComputer AndAlso Not EnsureSharedAdministration() Then
                Return
            End If
            If scope = DriveProfileScope.Personal AndAlso DriveProfiles.IsElevated() Then
                Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_NORMAL"))
            End If
            If scope = DriveProfileScope.Personal AndAlso Not profiles.PersonalAllowed Then
                Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_DISABLED"))
            End If

            Dim dialog As New OpenFileDialog With {
                .Filter = LanguageManager.T("PROFILE_INI_FILTER"),
                .Title = LanguageManager.T("PROFILE_IMPORT_FILE")
            }
            Using dialog
                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If

                Dim program As String = DriveProfiles.Read(dialog.FileName, "Setup", "ProgPasswort", "")
                Dim importedProgramHash As String = Nothing
                If program <> "" Then
                    ' Verifies against the file's own hash, so failed attempts are recorded under
                    ' that hash, not the current shared one.
                    If AskProgramPassword(program) Is Nothing Then
                        Return
                    End If
                    importedProgramHash = PasswordSecurity.MigrateProgram(program)
                End If

                If scope = DriveProfileScope.SharedComputer AndAlso
                   Not profiles.SharedExists AndAlso importedProgramHash Is Nothing Then
                    importedProgramHash = NewProgramHash()
                    If importedProgramHash Is Nothing Then
                        Return
                    End If
                End If

                profiles.ImportLegacy(dialog.FileName, scope, importedProgramHash)
            End Using
            strProgPasswort = profiles.ProgramHash
            RefreshProfilesGrid()
            MessageBox.Show(LanguageManager.T("PROFILE_IMPORT_DONE"),
                    LanguageManager.T("PROFILE_IMPORT"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every profile error surfaces as its exception message in one error box.
    ''' </summary>
    Private Sub ShowProfileError(ex As Exception)
        MessageBox.Show(ex.Message, "Netzlaufwerk", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
#End Region

    ''' <summary>
    ''' myMenu is set here as well, so it is valid before profiles exist; BuildProfileMenu reassigns
    ''' the same menu later.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        myMenu = mnuProfiles
    End Sub

    ''' <summary>
    ''' Reads /portable, /auto=true and /log=true, creates the store and loads the preferences. A
    ''' PExit of "0", "abc" or "90000" becomes 600, while "120" stays 120. The grid is filled and
    ''' the countdown starts. In auto mode, connecting begins after 3 s unless the form was disposed
    ''' meanwhile. Any exception shows an error and closes the form.
    ''' </summary>
    Private Async Function InitializeProfilesAsync() As Task
        Try
            Dim portable As Boolean =
                My.Application.CommandLineArgs.Any(Function(arg) arg.Equals("/portable", StringComparison.OrdinalIgnoreCase))
            profiles = New DriveProfiles(portable)
            setPath = profiles.PersonalDirectory
            strProgPasswort = profiles.ProgramHash
            aut = If(My.Application.CommandLineArgs.Any(Function(arg) arg.Equals("/auto=true", StringComparison.OrdinalIgnoreCase)), "true", "false")
            logAktiv = My.Application.CommandLineArgs.Any(Function(arg) arg.Equals("/log=true", StringComparison.OrdinalIgnoreCase))
            adm = "false"

            If Not Integer.TryParse(profiles.ReadPreference("PExit", "600"), ProgrammExit) OrElse
               ProgrammExit < 1 OrElse ProgrammExit > 86400 Then
                ProgrammExit = 600
            End If
            SekundenZähler = ProgrammExit
            txtTimer.Text = ProgrammExit.ToString(Globalization.CultureInfo.InvariantCulture)
            strVPN = profiles.ReadPreference("VPN", "").Trim()
            txtVPNIP.Text = strVPN
            txtProgrammPW.Text = If(profiles.SharedExists, "********", "")

            BuildProfileMenu()
            RefreshProfilesGrid()
            UpdateStatus()
            tExit.Start()

            If aut = "true" Then
                Await Task.Delay(3000)
                If Not Me.IsDisposed Then
                    btnVerbinden.PerformClick()
                End If
            End If
        Catch ex As Exception
            ShowProfileError(ex)
            Me.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the default language, or the /language= one, first so the instance messages are
    ''' translated. Then it waits on AdminTools for a previous instance, takes the mutex, and only
    ''' the first instance goes on to load profiles.
    ''' </summary>
    Private Async Sub frmNetz_Load(sender As Object, e As EventArgs) Handles Me.Load
        LanguageManager.LoadLanguage()

        Dim commandLanguage As String =
            My.Application.CommandLineArgs.FirstOrDefault(
                Function(arg) arg.StartsWith("/language=", StringComparison.OrdinalIgnoreCase))
        If commandLanguage IsNot Nothing Then
            LanguageManager.LoadLanguage(commandLanguage.Substring("/language=".Length))
        End If

        If Not AdminTools.WarteAufVorherigeInstanz() Then
            Me.Close()
            Return
        End If

        Dim createdNew As Boolean
        ' initiallyOwned is True, so the creating process owns the mutex at once; createdNew is
        ' False when another process already holds the name.
        appMutex = New Mutex(True, "Netzlaufwerk_AW_Einmalig", createdNew)
        zweiteInstanz = Not createdNew
        If zweiteInstanz Then
            MessageBox.Show(
                LanguageManager.T("MSG_DPBG"),
                LanguageManager.T("MSG_HW"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information
            )
            Me.Close()
            Return
        End If

        Await InitializeProfilesAsync()
    End Sub

    ''' <summary>
    ''' Resolves the language again now that profiles exist: /language= wins, then the saved
    ''' "Language" preference, then the default. It then fills and syncs the combo, translates the
    ''' form, tooltips, headers and menus, and finally offers first-time setup.
    ''' </summary>
    Private Sub frmNetz_Shown(
        ByVal sender As Object,
        ByVal e As System.EventArgs
    ) Handles Me.Shown
        If zweiteInstanz Then
            MessageBox.Show(
                LanguageManager.T("MSG_DPBG"),
                LanguageManager.T("MSG_HW"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation
            )
            Me.Close()
            Return
        End If
        ' Kept True while the combo is filled and synced so those changes do not count as a user's
        ' language choice.
        isInitializing = True

        LanguageManager.LoadLanguage()

        If profiles IsNot Nothing Then
            Dim savedLanguage As String =
                profiles.ReadPreference("Language", "")
            Dim commandLanguage As String =
                My.Application.CommandLineArgs.FirstOrDefault(
                    Function(arg) arg.StartsWith("/language=", StringComparison.OrdinalIgnoreCase))
            If commandLanguage IsNot Nothing Then
                LanguageManager.LoadLanguage(commandLanguage.Substring("/language=".Length))
            ElseIf savedLanguage <> "" Then
                LanguageManager.LoadLanguage(savedLanguage)
            End If
        End If

        LoadLanguages()
        SyncLanguageComboToCurrentLanguage()

        LanguageManager.ApplyLanguage(Me)
        LanguageManager.ApplyToolTips(Me, tTip)
        LanguageManager.ApplyDataGridViewHeaders(dgvHosts)

        If myMenu IsNot Nothing Then
            LanguageManager.ApplyToolStripLanguage(myMenu)
        End If
        If dgvHosts.ContextMenuStrip IsNot Nothing Then
            LanguageManager.ApplyToolStripLanguage(dgvHosts.ContextMenuStrip)
        End If

        ApplyProfileLanguage()

        isInitializing = False
        ' Runs after translation so its dialogs appear in the chosen language.
        OfferInitialProgramPassword()
    End Sub

    ''' <summary>
    ''' Only the owning instance calls ReleaseMutex, since releasing a mutex the thread does not own
    ''' throws; all errors are swallowed so closing cannot fail here.
    ''' </summary>
    Private Sub frmNetz_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If appMutex IsNot Nothing Then
                If Not zweiteInstanz Then
                    appMutex.ReleaseMutex()
                End If
                appMutex.Dispose()
                appMutex = Nothing
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the language list. The lowercased key picks the flag image, with any unknown code
    ''' getting the world image. The uppercased key becomes Code, which
    ''' SyncLanguageComboToCurrentLanguage matches. FileName is what SetLanguage later loads.
    ''' </summary>
    Private Sub LoadLanguages()

        ' Items cannot be changed while a DataSource is bound, so the binding is cleared before
        ' Items.Clear.
        cmbLanguage.DataSource = Nothing
        cmbLanguage.Items.Clear()

        Dim languages As Dictionary(Of String, String) =
            LanguageManager.GetAvailableLanguages()

        For Each kvp In languages
            Dim code = kvp.Key.Trim().ToLowerInvariant()
            Dim flag As Image = Nothing

            Select Case code
                Case "de" : flag = My.Resources.de
                Case "en" : flag = My.Resources.en
                Case "fr" : flag = My.Resources.fr
                Case "es" : flag = My.Resources.es
                Case Else : flag = My.Resources.world
            End Select

            Dim item As New LanguageItem With {
            .Code = kvp.Key.Trim().ToUpperInvariant(),
            .DisplayName = LanguageManager.LanguageDisplayName(kvp.Value, kvp.Key),
            .Flag = flag,
            .FileName = kvp.Value
        }

            cmbLanguage.Items.Add(item)
        Next

        cmbLanguage.Invalidate()
        cmbLanguage.Refresh()

    End Sub

    ''' <summary>
    ''' Owner-draws each entry: the flag is drawn 20×16 at 2 px from the left, the name at 26 px. An
    ''' index outside the list, such as -1 for an empty edit area, draws only the background.
    ''' </summary>
    Private Sub cmbLanguage_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cmbLanguage.DrawItem

        e.DrawBackground()

        If e.Index < 0 OrElse e.Index >= cmbLanguage.Items.Count Then Return

        Dim item = TryCast(cmbLanguage.Items(e.Index), LanguageItem)
        If item Is Nothing Then Return

        If item.Flag IsNot Nothing Then
            e.Graphics.DrawImage(item.Flag, e.Bounds.Left + 2, e.Bounds.Top + 4, 20, 16)
        End If

        Using brush = New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(item.DisplayName, e.Font, brush, e.Bounds.Left + 26, e.Bounds.Top + 4)
        End Using

        e.DrawFocusRectangle()
    End Sub
    Private Sub cmbLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLanguage.SelectedIndexChanged

        If isInitializing Then Return
        If cmbLanguage.SelectedItem Is Nothing Then Return

        Dim item = CType(cmbLanguage.SelectedItem, LanguageItem)

        SetLanguage(item.FileName)

    End Sub

    ''' <summary>
    ''' Saves the choice first, then loads it and reapplies the texts to the title, controls,
    ''' tooltips, headers, menus and scope column. A blank file name is ignored.
    ''' </summary>
    Private Sub SetLanguage(fileName As String)

        If String.IsNullOrWhiteSpace(fileName) Then Return

        SaveLanguage(fileName)

        LanguageManager.LoadLanguage(fileName)

        ' Tag holds the window title's resource key, so the caption can be retranslated.
        If Me.Tag IsNot Nothing Then
            Me.Text = LanguageManager.T(Me.Tag.ToString())
        End If

        LanguageManager.ApplyLanguage(Me)
        LanguageManager.ApplyToolTips(Me, tTip)
        LanguageManager.ApplyDataGridViewHeaders(dgvHosts)

        If myMenu IsNot Nothing Then
            LanguageManager.ApplyToolStripLanguage(myMenu)
        End If
        If dgvHosts.ContextMenuStrip IsNot Nothing Then
            LanguageManager.ApplyToolStripLanguage(dgvHosts.ContextMenuStrip)
        End If

        ApplyProfileLanguage()

        cmbLanguage.Invalidate()
        cmbLanguage.Refresh()

    End Sub

    Private Sub SaveLanguage(langFile As String)
        If profiles IsNot Nothing Then
            profiles.WritePreference("Language", langFile)
        End If

        Lang = langFile
    End Sub

    ''' <summary>
    ''' Selects the combo entry whose Code matches the current language, ignoring case.
    ''' SelectedIndex is cleared first so nothing stays selected when there is no match, and
    ''' isInitializing stops the change from calling SetLanguage and rewriting the preference.
    ''' </summary>
    Private Sub SyncLanguageComboToCurrentLanguage()

        Dim targetCode As String = LanguageManager.CurrentLanguageCode
        If String.IsNullOrWhiteSpace(targetCode) Then Return

        targetCode = targetCode.Trim().ToUpperInvariant()

        Dim matchedItem As LanguageItem =
        cmbLanguage.Items.Cast(Of LanguageItem)().
        FirstOrDefault(Function(x) x.Code.Equals(targetCode, StringComparison.OrdinalIgnoreCase))

        isInitializing = True

        cmbLanguage.SelectedIndex = -1
        If matchedItem IsNot Nothing Then
            cmbLanguage.SelectedItem = matchedItem
        End If

        cmbLanguage.Invalidate()
        cmbLanguage.Update()
        cmbLanguage.Refresh()

        isInitializing = False

    End Sub


    ''' <summary>
    ''' The connect pass reads its entries from the profile store through this.
    ''' </summary>
    Private Function LadeEintraege() As List(Of NetzEintrag)
        Return ProfileConnectionEntries()
    End Function

    ''' <summary>
    ''' Used once per protected entry, so each protected entry in a pass asks for the program
    ''' password again.
    ''' </summary>
    Private Function FrageProgrammPasswort() As Boolean
        Return PruefeHauptpasswortMitSperre()
    End Function

    ''' <summary>
    ''' Safe to call from any thread: off the UI thread it re-invokes itself through Invoke. The
    ''' colour is chosen by comparing the status with the current translations. MSG_VBUN is green,
    ''' COL_Fehler red and MSG_VBI orange; any other text, including MSG_VBU, is black.
    ''' </summary>
    Private Sub DGV_SetStatus(row As Integer, status As String, Optional fehler As String = "")
        If dgvHosts.InvokeRequired Then
            dgvHosts.Invoke(New Action(Sub() DGV_SetStatus(row, status, fehler)))
            Return
        End If

        ' A bad index is only logged, so a row lookup that went wrong cannot stop the pass.
        If row < 0 OrElse row >= dgvHosts.Rows.Count Then
            Log($"WARN: Ungültiger Zeilenindex {row} für DGV_SetStatus (Count={dgvHosts.Rows.Count})")
            Return
        End If

        If dgvHosts.Columns.Contains("COL_Status") AndAlso dgvHosts.Columns.Contains("COL_Fehler") Then
            dgvHosts.Rows(row).Cells("COL_Fehler").Value = fehler
            dgvHosts.Rows(row).Cells("COL_Status").Value = status

            Select Case status
                Case LanguageManager.T("MSG_VBUN")
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkGreen
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkGreen

                Case LanguageManager.T("COL_Fehler") ' Fehler
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkRed
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkRed

                Case LanguageManager.T("MSG_VBI") ' in Arbeit
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.DarkOrange
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.DarkOrange

                Case Else
                    dgvHosts.Rows(row).DefaultCellStyle.ForeColor = Color.Black
                    dgvHosts.Rows(row).DefaultCellStyle.SelectionForeColor = Color.Black
            End Select

            dgvHosts.InvalidateRow(row)
            dgvHosts.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Reads the token of verbindungAbbruch, so it must only be called while a connect pass is
    ''' running.
    ''' </summary>
    Private Function IstSmbErreichbarAsync(host As String, Optional timeoutMs As Integer = 1200) As Task(Of Boolean)
        Return NetworkDriveService.CanReachSmbAsync(host, timeoutMs, verbindungAbbruch.Token)
    End Function

    ''' <summary>
    ''' Returns the server part of a UNC path, or "" when the path has no share. "\\srv01\daten\x"
    ''' gives "srv01"; "\\srv01", "\\srv01\" and "C:\daten" give "".
    ''' </summary>
    Private Function HoleServerAusUncPfad(pfad As String) As String
        If String.IsNullOrWhiteSpace(pfad) Then Return ""

        Dim s As String = pfad.Trim()
        If Not s.StartsWith("\\") Then Return ""

        s = s.Substring(2)
        Dim teile() As String = s.Split("\"c)

        If teile.Length < 2 OrElse String.IsNullOrWhiteSpace(teile(1)) Then
            Return ""
        End If

        Return teile(0).Trim()
    End Function

    Private Sub dgvHosts_DoubleClick(sender As Object, e As EventArgs) Handles dgvHosts.DoubleClick
        btnVerbinden.PerformClick()
    End Sub

    ''' <summary>
    ''' A click while a pass is running only cancels it. Otherwise the entries are sorted and each
    ''' one goes through the steps: row lookup, stored error, program password, existing mapping,
    ''' optional VPN wait, SMB probe, map, relabel. Each outcome goes into the success or error list
    ''' for the final summary.
    ''' </summary>
    Private Async Sub btnVerbinden_Click(sender As Object, e As EventArgs) Handles btnVerbinden.Click
        If verbindungAbbruch IsNot Nothing Then
            verbindungAbbruch.Cancel()
            Return
        End If

        ' Creating the source marks the pass as running. Controls that could start edits,
        ' disconnects or language changes are disabled, and the countdown is paused until the
        ' Finally block.
        verbindungAbbruch = New CancellationTokenSource()
        Dim alterText As String = btnVerbinden.Text
        btnVerbinden.Text = LanguageManager.T("btnABBRUCH")
        dgvHosts.Enabled = False
        cmbLanguage.Enabled = False
        btnTrennen.Enabled = False
        btnPWSichtbar.Enabled = False
        tExit.Stop()

        Dim wsh As WshShell = Nothing
        Dim erfolg As New List(Of String)()
        Dim fehlerListe As New List(Of String)()
        Dim passwortAbfrage As Boolean = False

        Try
            wsh = New WshShell()
            Log("--------------------------------------------------")
            Log("btnVerbinden_Click gestartet")
            Log("aut=" & aut)
            Log("setPath=" & setPath)
            Log("strVPN=" & strVPN)

            ' False sorts before True, so unprotected drives connect first and the password
            ' prompts come last; within each group the order is by letter.
            Dim eintraege As List(Of NetzEintrag) = SortiereEintraege(LadeEintraege())
            Log("Einträge geladen: " & eintraege.Count.ToString())
            Log("DGV-Zeilen aktuell: " & dgvHosts.Rows.Count.ToString())

            If eintraege.Count = 0 Then
                Log("Abbruch: Keine Einträge vorhanden")
                If aut.ToLower() <> "true" Then
                    MessageBox.Show(LanguageManager.T("MSG_KNZVG"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return
            End If

            ' Rows are found by ID, so an empty grid is refilled first; if that fails, every entry
            ' later reports a missing row.
            If dgvHosts.Rows.Count = 0 Then
                Log("DGV ist leer -> HostLaden wird nachgeholt")
                Try
                    HostLaden()
                    Log("HostLaden abgeschlossen. DGV-Zeilen danach: " & dgvHosts.Rows.Count.ToString())
                Catch ex As Exception
                    Log("FEHLER bei HostLaden: " & ex.ToString())
                End Try
            End If

            pbStatus.Value = 0
            ' One progress step per entry; every path through the loop body calls ProgressPlus
            ' exactly once.
            pbStatus.Maximum = eintraege.Count

            For index As Integer = 0 To eintraege.Count - 1
                ' Cancellation is checked at the start of each entry and after the awaited
                ' background calls, and it lands in the OperationCanceledException handler.
                verbindungAbbruch.Token.ThrowIfCancellationRequested()
                Dim eintrag As NetzEintrag = eintraege(index)
                Dim rowIndex As Integer = FindeDgvRowIndexById(eintrag.ID)

                Log("--------------------------------------------------")
                Log("Bearbeite Eintrag " & (index + 1).ToString() & "/" & eintraege.Count.ToString())
                Log("ID=" & eintrag.ID.ToString() &
                    " LW=" & eintrag.LW &
                    " Pfad=" & eintrag.Pfad &
                    " VPN=" & eintrag.VPN.ToString() &
                    " PWgeschützt=" & eintrag.PasswortGeschuetzt.ToString())
                Log("rowIndex=" & rowIndex.ToString())

                If rowIndex < 0 Then
                    Log("WARNUNG: Keine DGV-Zeile für ID " & eintrag.ID.ToString() & " gefunden")
                    fehlerListe.Add(String.Format("{0}: {1}", eintrag.LW, LanguageManager.T("MSG_IFNG")))
                    ProgressPlus()
                    Continue For
                End If

                DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBI"), "")
                Log("Status gesetzt: Verbinde")

                ' A profile whose stored password could not be used is reported and skipped
                ' without any network access.
                If eintrag.PasswortFehler IsNot Nothing Then
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), eintrag.PasswortFehler)
                    fehlerListe.Add(eintrag.LW & ": " & eintrag.PasswortFehler)
                    ProgressPlus()
                    Continue For
                End If

                ' In auto mode there is no one to ask, so protected entries are skipped. Setting
                ' passwortAbfrage keeps the program running after the pass instead of exiting.
                If eintrag.PasswortGeschuetzt Then
                    Log("Eintrag ist passwortgeschützt")
                    passwortAbfrage = True

                    If aut.ToLower() = "true" Then
                        Log("WARNUNG: Passwortgeschützter Eintrag im Auto-Modus wird übersprungen")
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_UEBER"), LanguageManager.T("MSG_PWF"))
                        fehlerListe.Add(String.Format("{0}: {1}", eintrag.LW, LanguageManager.T("MSG_PUM")))
                        ProgressPlus()
                        Continue For
                    End If

                    If Not FrageProgrammPasswort() Then
                        Log("Programm-Passwort falsch oder abgebrochen")
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), LanguageManager.T("MSG_PWF"))
                        fehlerListe.Add(String.Format("{0}: {1}", eintrag.LW, LanguageManager.T("MSG_PWF")))
                        ProgressPlus()
                        Continue For
                    End If

                    Log("Programm-Passwort erfolgreich")
                End If

                ' Runs on the thread pool to keep the UI responsive. AlreadyConnected counts as
                ' success without mapping again, and any other non-zero code is reported through
                ' MapDriveFehlerText.
                Dim vorhanden As Integer = Await Task.Run(Function() NetworkDriveService.ExistingStatus(eintrag.LW, eintrag.Pfad))
                verbindungAbbruch.Token.ThrowIfCancellationRequested()

                If vorhanden = NetworkDriveService.AlreadyConnected Then
                    DGV_SetStatus(rowIndex, LanguageManager.T("PROFILE_CONNECTED"), "")
                    erfolg.Add(eintrag.LW & ": " & LanguageManager.T("PROFILE_CONNECTED"))
                    ProgressPlus()
                    Continue For
                End If

                If vorhanden <> 0 Then
                    Dim vorhandenText As String = MapDriveFehlerText(vorhanden)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), vorhandenText)
                    fehlerListe.Add(eintrag.LW & ": " & vorhandenText)
                    ProgressPlus()
                    Continue For
                End If

                ' The VPN wait has two stages, each given 90 s with 3000 ms pauses. First the
                ' configured VPN address must appear (skipped when strVPN is blank), then the
                ' share's server must answer on SMB. If either fails, the entry is skipped.
                If eintrag.VPN Then
                    Dim vpnServer As String = HoleServerAusUncPfad(eintrag.Pfad)
                    If String.IsNullOrWhiteSpace(vpnServer) Then
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), LanguageManager.T("MSG_UNC_INVALID"))
                        fehlerListe.Add(eintrag.LW & ": " & LanguageManager.T("MSG_UNC_INVALID"))
                        ProgressPlus()
                        Continue For
                    End If

                    DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBI"), LanguageManager.T("MSG_WAV"))

                    Dim vpnBereit As Boolean = True
                    If Not String.IsNullOrWhiteSpace(strVPN) Then
                        vpnBereit = Await NetworkDriveService.WaitForVpnAddressAsync(strVPN, 90, 3000, verbindungAbbruch.Token)
                    End If
                    If vpnBereit Then
                        vpnBereit = Await WarteAufVpnAsync(vpnServer, 90, 3000)
                    End If

                    If Not vpnBereit Then
                        Log("VPN nicht erreichbar. Eintrag wird übersprungen.")
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_UEBER"), LanguageManager.T("COL_VPNNE"))
                        fehlerListe.Add(String.Format("{0}: {1} ({2})", eintrag.LW, LanguageManager.T("COL_VPNNE"), vpnServer))
                        ProgressPlus()
                        Continue For
                    End If
                End If

                Log("MapDrive startet: " & eintrag.LW & " -> " & eintrag.Pfad)

                ' Repeated for every entry, because non-VPN entries have not extracted the server
                ' yet.
                Dim server As String = HoleServerAusUncPfad(eintrag.Pfad)
                If String.IsNullOrWhiteSpace(server) Then
                    Dim ungueltig As String = LanguageManager.T("MSG_UNC_INVALID")
                    Log(ungueltig & ": " & eintrag.Pfad)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), ungueltig)
                    fehlerListe.Add(String.Format("{0}: {1}", eintrag.LW, ungueltig))
                    ProgressPlus()
                    Continue For
                End If

                Log(String.Format(LanguageManager.T("MSG_SMB_CHECK"), server))
                ' A short probe with a 1200 ms limit, so an unreachable server is reported before
                ' any mapping attempt.
                If Not Await IstSmbErreichbarAsync(server, 1200) Then
                    Dim nichtErreichbar As String = String.Format(LanguageManager.T("MSG_SERVER_UNREACHABLE"), server)
                    Log(nichtErreichbar)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), nichtErreichbar)
                    fehlerListe.Add(String.Format("{0}: {1}", eintrag.LW, nichtErreichbar))
                    ProgressPlus()
                    Continue For
                End If

                ' The map runs on the thread pool. Both 0 and AlreadyConnected count as mapped.
                Dim ergebnis As Integer = Await Task.Run(Function() MapDrive(eintrag.LW, eintrag.Pfad, eintrag.Benutzer, eintrag.Passwort))
                Log("MapDrive Ergebnis für " & eintrag.LW & ": " & ergebnis.ToString())

                If ergebnis = 0 OrElse ergebnis = NetworkDriveService.AlreadyConnected Then
                    Try
                        Log("Laufwerk verbunden. RenameMapDrive startet.")
                        ' Relabelling is extra: if it returns False or throws, the drive is still
                        ' listed as connected, with a note in the error column.
                        Dim umbenannt As Boolean = RenameMapDrive(eintrag.LW, eintrag.Anzeigename)
                        Log("RenameMapDrive Ergebnis: " & umbenannt.ToString())

                        If umbenannt Then
                            DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBU"), "")
                            erfolg.Add(String.Format("{0}: {1}", eintrag.LW, LanguageManager.T("MSG_VBU")))
                        Else
                            DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBUN"), LanguageManager.T("MSG_UBF"))
                            erfolg.Add(String.Format("{0}: {1}", eintrag.LW, LanguageManager.T("MSG_VUF")))
                        End If
                    Catch ex As Exception
                        Log("FEHLER bei RenameMapDrive: " & ex.ToString())
                        DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBUN"), LanguageManager.T("MSG_UBF") & ex.Message)
                        erfolg.Add(String.Format("{0}: {1}", eintrag.LW, LanguageManager.T("MSG_VUF")))
                    End Try
                Else
                    Dim fehlerText As String = MapDriveFehlerText(ergebnis)
                    Log("MapDrive fehlgeschlagen: " & fehlerText)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), fehlerText)
                    fehlerListe.Add(String.Format("{0}: {1}", eintrag.LW, fehlerText))
                End If

                ProgressPlus()
            Next

            ' A cancel that arrives during the last entry skips the summary.
            verbindungAbbruch.Token.ThrowIfCancellationRequested()

            ' Successes come first, then errors; with neither, a single "no drives" line is used.
            ' A separator and the version follow.
            Dim zusammenfassung As New StringBuilder()
            If erfolg.Count > 0 Then
                zusammenfassung.AppendLine(LanguageManager.T("MSG_EV"))
                zusammenfassung.AppendLine(String.Join(vbCrLf, erfolg))
                zusammenfassung.AppendLine()
            End If
            If fehlerListe.Count > 0 Then
                zusammenfassung.AppendLine(LanguageManager.T("MSG_FEH"))
                zusammenfassung.AppendLine(String.Join(vbCrLf, fehlerListe))
            End If
            If zusammenfassung.Length = 0 Then
                zusammenfassung.AppendLine(LanguageManager.T("MSG_KLWV"))
            End If
            zusammenfassung.AppendLine("──────────────────────────────")
            zusammenfassung.AppendLine("© M. Beispiel")
            zusammenfassung.AppendLine("Version: " & Application.ProductVersion)

            Log("Zusammenfassung:")
            Log(zusammenfassung.ToString())

            ' In auto mode the WSH popup closes itself after 2 seconds (type 64 shows the
            ' information icon), so the run can end unattended.
            If aut.ToLower() = "true" Then
                Try
                    wsh.Popup(zusammenfassung.ToString(), 2, LanguageManager.T("MSG_NDS"), 64)
                Catch ex As Exception
                    Log("Popup konnte nicht angezeigt werden: " & ex.ToString())
                End Try
            Else
                MessageBox.Show(zusammenfassung.ToString(), LanguageManager.T("MSG_NDS"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' After password prompts the program stays open for the countdown; an auto run without
            ' prompts exits after a 500 ms pause.
            If passwortAbfrage Then
                Log("Passwortabfrage war nötig. tExit wird gestartet.")
                tExit.Start()
            ElseIf aut.ToLower() = "true" Then
                Log("Auto-Modus fertig. Anwendung wird beendet.")
                Await Task.Delay(500)
                Application.Exit()
            End If

        Catch ex As OperationCanceledException
            ' Drives mapped before the cancel stay mapped; only rows still marked "in progress"
            ' are switched to the cancelled status.
            Log("Verbindungsvorgang abgebrochen. Bereits verbundene Laufwerke bleiben verbunden.")
            For Each row As DataGridViewRow In dgvHosts.Rows
                If String.Equals(Convert.ToString(row.Cells("COL_Status").Value), LanguageManager.T("MSG_VBI"), StringComparison.Ordinal) Then
                    DGV_SetStatus(row.Index, LanguageManager.T("PROFILE_CANCELLED"), "")
                End If
            Next

        Catch ex As Exception
            ' In auto mode the error only goes to the log and the program exits; interactive users
            ' get a message box.
            Log("FEHLER in btnVerbinden_Click: " & ex.ToString())
            If aut.ToLower() = "true" Then
                Try
                    Application.Exit()
                Catch
                End Try
            Else
                MessageBox.Show(LanguageManager.T("MSG_FBV") & ex.Message, LanguageManager.T("MSG_FEH"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Finally
            ' Disposing and clearing the source ends the busy state for the other handlers.
            ' Controls and timer are restored only if the form still exists, and a close requested
            ' during the pass is carried out now.
            Try
                verbindungAbbruch.Dispose()
                verbindungAbbruch = Nothing
                If Not Me.IsDisposed Then
                    btnVerbinden.Text = alterText
                    dgvHosts.Enabled = True
                    cmbLanguage.Enabled = True
                    btnTrennen.Enabled = True
                    btnPWSichtbar.Enabled = True
                    SekundenZähler = ProgrammExit
                    tExit.Start()
                    If schliessenNachAbbruch Then
                        Me.Close()
                    End If
                End If
            Catch
            End Try
            Log("btnVerbinden_Click beendet")
        End Try
    End Sub

    'Fehler code mit Text versehen
    Private Function MapDriveFehlerText(code As Integer) As String
        ' Turns mapping result codes into user text; AlreadyConnected is tested ahead of the fixed
        ' codes, and any unlisted code gets the generic text with the number appended, for example
        ' 5 gives the MSG_UNBF text followed by "5".
        Select Case code
            Case 0 : Return LanguageManager.T("MSG_ERFOLG")
            Case NetworkDriveService.AlreadyConnected : Return LanguageManager.T("PROFILE_CONNECTED")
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
    ''' Example: protected Y:, unprotected Z:, unprotected H: sort to H:, Z:, Y:.
    ''' </summary>
    Private Function SortiereEintraege(eintraege As List(Of NetzEintrag)) As List(Of NetzEintrag)
        Return eintraege.OrderBy(Function(x) x.PasswortGeschuetzt).ThenBy(Function(x) x.LW).ToList()
    End Function

    ''' <summary>
    ''' Creates the folder under the user's local application data on each call if it is missing, so
    ''' callers can write without checking.
    ''' </summary>
    Private Function GetLogPfad() As String
        Dim logPfad = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "Netzlaufwerk"
    )

        If Not Directory.Exists(logPfad) Then
            Directory.CreateDirectory(logPfad)
        End If

        Return Path.Combine(logPfad, "netzlaufwerk.log")
    End Function

    ''' <summary>
    ''' Keeps one archive: at 512000 bytes or more the old archive is deleted and the current log
    ''' moved into its place. Errors are ignored so logging cannot interrupt the program.
    ''' </summary>
    Private Sub BegrenzeLogdatei()
        Try
            Dim pfad = GetLogPfad()

            If IO.File.Exists(pfad) Then
                Dim info As New IO.FileInfo(pfad)

                If info.Length >= MAX_LOG_GROESSE Then
                    Dim archiv = Path.Combine(
                    Path.GetDirectoryName(pfad),
                    "netzlaufwerk_alt.log"
                )

                    If IO.File.Exists(archiv) Then
                        IO.File.Delete(archiv)
                    End If

                    IO.File.Move(pfad, archiv)
                End If
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Checks the size before every line and appends one line stamped yyyy-MM-dd HH:mm:ss in UTF-8;
    ''' any write error is ignored.
    ''' </summary>
    Private Sub Log(text As String)
        If Not logAktiv Then Exit Sub

        Try
            BegrenzeLogdatei()

            IO.File.AppendAllText(
            GetLogPfad(),
            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & text & Environment.NewLine,
            System.Text.Encoding.UTF8
        )
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the current log and the archive, whichever exist, in Notepad; the starts run on a
    ''' background task so the form stays responsive.
    ''' </summary>
    Private Async Sub btnLog_Click(sender As Object, e As EventArgs) Handles btnLog.Click
        Dim logPfad As String = GetLogPfad()
        Dim archivPfad As String = Path.Combine(Path.GetDirectoryName(logPfad), "netzlaufwerk_alt.log")

        If Not IO.File.Exists(logPfad) AndAlso Not IO.File.Exists(archivPfad) Then
            MessageBox.Show(LanguageManager.T("LOG_NOT_CREATED"), "Logdatei", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Await Task.Run(Sub()
                           If IO.File.Exists(logPfad) Then
                               Process.Start("notepad.exe", logPfad)
                           End If
                           If IO.File.Exists(archivPfad) Then
                               Process.Start("notepad.exe", archivPfad)
                           End If
                       End Sub)
    End Sub

    'Beim editieren die vorherige Eingabe sichern in strVorher
    Private Sub dgv_Hosts_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvHosts.CellBeginEdit
        ' Remembers the cell's text before editing begins.
        strVorher = CStr(Me.dgvHosts.CurrentRow.Cells(e.ColumnIndex).Value)
    End Sub
    Private Sub dgv_Hosts_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvHosts.CellContentClick

    End Sub

    ''' <summary>
    ''' Moving over the grid counts as activity. Only columns 1 to 3 (path, display name, user, in
    ''' the refresh order) get the path tooltip; the others have theirs cleared.
    ''' </summary>
    Private Sub dgv_Hosts_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvHosts.CellMouseMove
        ' Timer Counter auf die eingabe Zeit zurücksetzen
        SekundenZähler = ProgrammExit

        If e.RowIndex < 0 OrElse
           e.ColumnIndex < 0 OrElse
           dgvHosts.Rows(e.RowIndex).IsNewRow Then Exit Sub

        Dim tooltipText = LanguageManager.T("DGV_Pfad_TT")
        If e.ColumnIndex >= 1 AndAlso e.ColumnIndex <= 3 Then
            dgvHosts.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = tooltipText
        Else
            dgvHosts.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = ""
        End If
    End Sub

    Private Sub dgv_Hosts_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvHosts.MouseDown
        ' A right click makes the row under the cursor current, so the context-menu commands,
        ' which use CurrentRow, act on that row.
        If e.Button = MouseButtons.Right Then
            Dim hit = dgvHosts.HitTest(e.X, e.Y)
            If hit.RowIndex >= 0 Then
                dgvHosts.ClearSelection()
                dgvHosts.CurrentCell = dgvHosts.Rows(hit.RowIndex).Cells(0)
                dgvHosts.Rows(hit.RowIndex).Selected = True
            End If
        End If
    End Sub

    Private Sub dgv_Ergebnis_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Timer Counter auf die eingabe Zeit zurücksetzen
        SekundenZähler = ProgrammExit

    End Sub

    Private Sub TrenneAusgewaehltesLaufwerk()
        DisconnectSelectedProfile()
    End Sub

    ''' <summary>
    ''' Disconnects only password-protected profiles without stored errors that are currently mapped
    ''' to their own path; failures are logged, not shown. The countdown also calls this when it
    ''' reaches zero, and an auto run closes afterwards.
    ''' </summary>
    Private Sub btnTrennen_Click(sender As Object, e As EventArgs) Handles btnTrennen.Click
        If profiles Is Nothing OrElse verbindungAbbruch IsNot Nothing Then
            Return
        End If

        Try
            For Each profileEntry As ProfileDrive In profiles.LoadEntries().
                Where(Function(entry) entry.RequireProgramPassword AndAlso entry.ErrorText Is Nothing)

                If NetworkDriveService.ExistingStatus(profileEntry.Letter, profileEntry.RemotePath) = NetworkDriveService.AlreadyConnected Then
                    Dim result As Integer = NetworkDriveService.Disconnect(profileEntry.Letter, False)
                    If result <> 0 Then
                        Log("Trennen fehlgeschlagen: " & profileEntry.Letter & "; " & New Win32Exception(result).Message)
                    End If
                End If
            Next
            RefreshProfilesGrid()
            If aut = "true" Then Me.Close()
        Catch ex As Exception
            ShowProfileError(ex)
        End Try
    End Sub

    Private Sub CancelOnClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing during a pass is postponed: the pass is cancelled, and its Finally block closes
        ' the form once it has unwound.
        If verbindungAbbruch IsNot Nothing Then
            e.Cancel = True
            schliessenNachAbbruch = True
            verbindungAbbruch.Cancel()
        End If
    End Sub
    Private Sub btnBeenden_Click(sender As Object, e As EventArgs) Handles btnBeenden.Click
        Me.Close()

    End Sub


    Private Sub tExit_Tick(sender As Object, e As EventArgs) Handles tExit.Tick
        ' The label shows the remaining seconds; at zero the timer stops, so the protected drives
        ' are disconnected only once.
        SekundenZähler -= 1
        Me.lblTime.Text = SekundenZähler
        If SekundenZähler <= 0 Then
            tExit.Stop()
            btnTrennen_Click(btnTrennen, EventArgs.Empty)
        End If
    End Sub
    Public Sub CreateKontextMenu()
        If profiles IsNot Nothing Then
            BuildProfileMenu()
        End If
    End Sub

    'Kontext Menü ausgelöst
    Private Sub ContextMenu_Click(sender As Object, e As EventArgs)
        ' Picks the action by the clicked item's caption, so captions must equal the current
        ' translations of these keys to trigger anything.
        Dim txt As String = CType(sender, ToolStripMenuItem).Text
        If txt = LanguageManager.T("MSG_BEA") Then
            EAendern()
        ElseIf txt = LanguageManager.T("MSG_LOE") Then
            ELoeschen()
        ElseIf txt = LanguageManager.T("MSG_NEU") Then
            NeuEintrag()
        ElseIf txt = LanguageManager.T("MSG_TRENNEN") Then
            TrenneAusgewaehltesLaufwerk()
        End If
    End Sub

    Public Sub EAendern()
        ' Aktuell selektierte Zeile
        EditSelectedProfile()
    End Sub

    Public Sub NeuEintrag()
        ' New entries from this path are always personal, so EditScopedProfile's personal checks
        ' apply.
        EditScopedProfile(Nothing, DriveProfileScope.Personal)
    End Sub

    Public Sub ELoeschen()
        DeleteSelectedProfile()
    End Sub

    Public Sub HostLaden()
        RefreshProfilesGrid()
    End Sub
    Private Sub txt_ProgrammPW_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles txtProgrammPW.MouseMove

    End Sub
    ' Timer Countdown anhalten
    Private Sub txt_Timer_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtTimer.GotFocus
        ' The countdown pauses while the field is edited; LostFocus restarts it.
        tmpPExit = txtTimer.Text
        tExit.Stop()
    End Sub

    'textBox Timer nur Zahlen zulassen
    Private Sub txt_Timer_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtTimer.KeyPress
        Select Case Asc(e.KeyChar)
            Case 48 To 57, 8, 1, 3, 22, 24
                ' Normal verarbeiten (Zahlen, BACKSPACE, Strg+A, Strg+C, Strg+V, Strg+X)
            Case Else
                ' Alles andere unterdrücken
                e.Handled = True
        End Select
    End Sub

    'Wenn der Wert der TextBox geändert wurde, wird er gespeichert
    Private Sub txt_Timer_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtTimer.LostFocus
        ' Keys are filtered but pasted text is not, so the value is checked again here. A whole
        ' number from 1 to 86400 is saved and restarts the countdown with it; anything else, such
        ' as "0" or pasted "1a", restores the previous value.
        If profiles Is Nothing Then Return

        Dim seconds As Integer
        If Integer.TryParse(txtTimer.Text, seconds) AndAlso seconds >= 1 AndAlso seconds <= 86400 Then
            Try
                profiles.WritePreference("PExit",
                                       seconds.ToString(Globalization.CultureInfo.InvariantCulture))
                ProgrammExit = seconds
                SekundenZähler = seconds
                lblTime.Text = seconds.ToString(Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                txtTimer.Text = ProgrammExit.ToString(Globalization.CultureInfo.InvariantCulture)
                ShowProfileError(ex)
            Finally
                If verbindungAbbruch Is Nothing Then tExit.Start()
            End Try
        Else
            txtTimer.Text = ProgrammExit.ToString(Globalization.CultureInfo.InvariantCulture)
            If verbindungAbbruch Is Nothing Then tExit.Start()
        End If
    End Sub

    Private Sub txtVPNIP_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtVPNIP.GotFocus
        tmpVPN = txtVPNIP.Text
        tExit.Stop()
    End Sub

    Private Sub txtVPNIP_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtVPNIP.KeyPress
        Select Case Asc(e.KeyChar)
            Case 48 To 57, 8, 1, 3, 22, 24, 46
                ' Normal verarbeiten (Zahlen, Punkt, BACKSPACE, Strg+A, Strg+C, Strg+V, Strg+X)
            Case Else
                ' Alles andere unterdrücken
                e.Handled = True
        End Select
    End Sub

    Private Sub txtVPNIP_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtVPNIP.LostFocus
        ' An empty field is stored and clears the VPN address, so the address stage of the VPN
        ' wait is skipped; any other text must pass IstStrengeIPv4, or the previous value is
        ' restored.
        If profiles Is Nothing Then Return

        Try
            Dim ipText As String = txtVPNIP.Text.Trim()
            If ipText <> "" AndAlso Not IstStrengeIPv4(ipText) Then
                MessageBox.Show(LanguageManager.T("MSG_VPNIP"),
                                LanguageManager.T("COL_Fehler"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtVPNIP.Text = strVPN
                Return
            End If
            profiles.WritePreference("VPN", ipText)
            strVPN = ipText
            txtVPNIP.Text = ipText
        Catch ex As Exception
            txtVPNIP.Text = strVPN
            ShowProfileError(ex)
        Finally
            SekundenZähler = ProgrammExit
            If verbindungAbbruch Is Nothing Then tExit.Start()
        End Try
    End Sub

    Private Sub btnPWSichtbar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPWSichtbar.Click
        If profiles Is Nothing OrElse verbindungAbbruch IsNot Nothing Then
            Return
        End If

        ' Opens the profile menu directly below the button.
        myMenu.Show(btnPWSichtbar, New Point(0, btnPWSichtbar.Height))
    End Sub

    Public Function EncryptDrivePassword(
    password As String
) As String

        Return PasswordSecurity.ProtectDrive(password, False)

    End Function

    Public Function DecryptDrivePassword(
    value As String
) As String

        Return PasswordSecurity.UnprotectDrive(value)

    End Function

    ''' <summary>
    ''' Returns the service's result code, 0 on success, which the connect pass passes to
    ''' MapDriveFehlerText.
    ''' </summary>
    Public Function MapDrive(
        ByVal buchstabe As String,
        ByVal freigabename As String,
        ByVal Username As String,
        ByVal Password As String) As Integer

        Return NetworkDriveService.Map(buchstabe, freigabename, Username, Password)
    End Function
    ''' <summary>
    ''' Logs the system text for a non-zero result and reports only success or failure to the
    ''' caller.
    ''' </summary>
    Public Function UnMapDrive(ByVal buchstabe As String, Optional ByVal ForceDisconnect As Boolean = False) As Boolean
        Dim result As Integer = NetworkDriveService.Disconnect(buchstabe, ForceDisconnect)
        If result <> 0 Then
            Log("Laufwerk konnte nicht getrennt werden: " & buchstabe & "; " & New Win32Exception(result).Message)
        End If
        Return result = 0
    End Function

    ''' <summary>
    ''' Normalises input such as "z:\" or " Z: " to "Z" and rejects anything that is not one letter.
    ''' It then sets the Shell item's name for "Z:\", which is the label Explorer shows for the
    ''' drive. Any Shell failure is logged and gives False.
    ''' </summary>
    Public Function RenameMapDrive(letter As String, newName As String) As Boolean

        If String.IsNullOrWhiteSpace(letter) Then Return False
        If String.IsNullOrWhiteSpace(newName) Then Return False

        Try
            Dim cleanLetter As String =
            letter.Trim().
            ToUpperInvariant().
            Replace(":", String.Empty).
            Replace("\", String.Empty)

            If cleanLetter.Length <> 1 Then Return False
            If Not Char.IsLetter(cleanLetter(0)) Then Return False

            Dim laufwerkPfad As String = cleanLetter & ":\"

            Dim shellApp As New Shell32.Shell()
            Dim folder As Object = shellApp.NameSpace(laufwerkPfad)

            If folder Is Nothing Then Return False

            Dim folder2 As Shell32.Folder2 = TryCast(folder, Shell32.Folder2)
            If folder2 Is Nothing Then Return False

            Dim folderItem As Shell32.FolderItem = folder2.Self
            If folderItem Is Nothing Then Return False

            folderItem.Name = newName.Trim()

            Return True

        Catch ex As Exception
            Log("RenameMapDrive Fehler: " & ex.ToString())
            Return False
        End Try

    End Function

    Public Function Trans(tmp As String) As String
        ' Unrecognised names fall back to deutsch.lng, like "german".
        Select Case tmp
            Case "german"
                Return "deutsch.lng"
            Case "english"
                Return "english.lng"
            Case "french"
                Return "french.lng"
            Case "spanish"
                Return "spanish.lng"
            Case "russian"
                Return "russian.lng"
            Case Else
                Return "deutsch.lng"
        End Select
    End Function

    Public Function RueckMap(tmp As Integer) As String
        ' Codes without a text here are returned as "Code -> " plus the number.
        Select Case tmp
            Case 0
                RueckMap = LanguageManager.T("MSG_EV")
            Case 10
                RueckMap = LanguageManager.T("MSG_LSV")
            Case 53
                RueckMap = LanguageManager.T("MSG_FNV")
            Case 86
                RueckMap = LanguageManager.T("MSG_PBF")
            Case Else
                RueckMap = "Code -> " & tmp
        End Select
    End Function

    Private Sub lblAW_Click(sender As Object, e As EventArgs) Handles lblAW.Click
        frmAbout.Show()
    End Sub

    ''' <summary>
    ''' These shortcuts are handled before the focused control sees them, so a text box does not
    ''' take Ctrl+A for select-all. Returning True ends their handling here.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Control + Keys.A, Keys.Control + Keys.L, Keys.Control + Keys.M
                Dim e As New KeyEventArgs(keyData)
                KeyAktion(Me, e)
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Escape closes the form, and F1 opens netzlaufwerk.chm from the program folder through
    ''' HH.EXE. Ctrl+A asks for the shared program password when elevated, or restarts elevated
    ''' otherwise, but never while a pass is running. Ctrl+L shows or hides the log button, and
    ''' Ctrl+M lists missing translation keys.
    ''' </summary>
    Private Sub KeyAktion(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Handled OrElse e.SuppressKeyPress Then Exit Sub

        Dim Pfad As String = Application.StartupPath

        If e.KeyData = Keys.Escape Then
            Call Sound_Destroy()
            Me.Close()
        End If

        If e.KeyData = Keys.F1 Then
            Call Shell("HH.EXE ""ms-its:" & Pfad & "\netzlaufwerk.chm""", 1)
        End If

        If e.Control AndAlso e.KeyCode = Keys.A Then
            e.Handled = True
            e.SuppressKeyPress = True

            If verbindungAbbruch IsNot Nothing Then
                MessageBox.Show(LanguageManager.T("ADMIN_BUSY"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim istAdmin As Boolean = AdminTools.IstAlsAdminGestartet()

            If istAdmin Then
                EnsureSharedAdministration()
            Else
                AdminTools.StarteNeuAlsAdmin()
            End If
        End If

        If e.Control AndAlso e.KeyCode = Keys.L Then
            btnLog.Visible = Not btnLog.Visible
            e.Handled = True
        End If

        If e.Control AndAlso e.KeyCode = Keys.M Then
            Call LanguageManager.ShowMissingKeys(Me)
            e.Handled = True
        End If
    End Sub

    Private Sub DoAdmin()
        ' Closes this instance only when the elevated process was actually started.
        If Not IsAdministrator() Then
            If RunElevated(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase) Then
                Me.Close()
            End If
        End If
    End Sub

    Private Shared Function IsAdministrator() As Boolean
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As WindowsPrincipal = New WindowsPrincipal(identity)
        ' A non-elevated token under UAC does not report the Administrators role, so this is True
        ' only in an elevated process.
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ' Funktion zum Starten als Admin
    Private Shared Function RunElevated(ByVal fileName As String) As Boolean
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
        ' The runas verb shows the elevation prompt; declining it raises a Win32Exception, which
        ' returns False.
        startInfo.Verb = "runas"
        startInfo.FileName = fileName

        Try
            Process.Start(startInfo)
            Return True
        Catch ex As Win32Exception
            Return False
        End Try
    End Function

    ' Klick auf Programmpasswort zum Ändern des Programmpassworts
    Private Sub txtProgrammPW_MouseClick(ByVal sender As Object, ByVal e As EventArgs) Handles txtProgrammPW.MouseClick
        ChangeScopedProgramPassword()
    End Sub

    Private Sub AdminVisible()
        ' Toggles all the administrative fields together, using txtVPNIP's visibility as the
        ' current state.
        If txtVPNIP.Visible = True Then
            txtVPNIP.Visible = False
            lblVPNIP.Visible = False
            Me.txtTimer.Visible = False
            Me.lblTimer.Visible = False
            Me.txtProgrammPW.Visible = False
            Me.lblProgrammpasswort.Visible = False
        Else
            txtVPNIP.Visible = True
            lblVPNIP.Visible = True
            Me.txtTimer.Visible = True
            Me.lblTimer.Visible = True
            Me.txtProgrammPW.Visible = True
            Me.lblProgrammpasswort.Visible = True
        End If
    End Sub

    ' IP auf reine IP-Adresse prüfung
    Public Function IstStrengeIPv4(ipText As String) As Boolean
        If String.IsNullOrWhiteSpace(ipText) Then Return False
        Dim teile As String() = ipText.Split("."c)
        If teile.Length <> 4 Then Return False
        For Each teil In teile
            If teil = "" Then Return False
            Dim zahl As Integer
            If Not Integer.TryParse(teil, zahl) Then Return False
            If zahl < 0 OrElse zahl > 255 Then Return False
            ' keine Führungsnullen
            If teil.Length > 1 AndAlso teil.StartsWith("0") Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Safe from any thread and stops at Maximum, so extra calls cannot push Value past the bar's
    ''' range.
    ''' </summary>
    Private Sub ProgressPlus()
        If pbStatus.InvokeRequired Then
            pbStatus.Invoke(New Action(AddressOf ProgressPlus))
        Else
            If pbStatus.Value < pbStatus.Maximum Then pbStatus.Value += 1
        End If
    End Sub

    ''' <summary>
    ''' Compares the cell text with the ID's string form and skips the new-row placeholder; -1 means
    ''' no row has that ID.
    ''' </summary>
    Private Function FindeDgvRowIndexById(eintragId As Integer) As Integer
        For Each row As DataGridViewRow In dgvHosts.Rows
            If row.IsNewRow Then Continue For
            Dim idValue = row.Cells(9).Value
            If idValue IsNot Nothing AndAlso idValue.ToString() = eintragId.ToString() Then
                Return row.Index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Waits for the host's SMB service using the pass's token, so, like IstSmbErreichbarAsync, it
    ''' is only valid during a connect pass.
    ''' </summary>
    Private Function WarteAufVpnAsync(
        host As String,
        maximaleSekunden As Integer,
        pauseMs As Integer
    ) As Task(Of Boolean)

        Return NetworkDriveService.WaitForSmbAsync(
        host,
        maximaleSekunden,
        pauseMs,
        verbindungAbbruch.Token
    )

    End Function

    ''' <summary>
    ''' Returns the message for the first rule that fails, or "" when all pass; for example
    ''' "abcdefg1" fails the uppercase rule before the special-character one.
    ''' </summary>
    Public Function CheckPasswordRules(pwd As String) As String
        If pwd.Length < 8 Then Return "Mindestens 8 Zeichen."
        If Not pwd.Any(AddressOf Char.IsUpper) Then Return "Mindestens 1 Großbuchstabe."
        If Not pwd.Any(AddressOf Char.IsLower) Then Return "Mindestens 1 Kleinbuchstabe."
        If Not pwd.Any(AddressOf Char.IsDigit) Then Return "Mindestens 1 Zahl."
        If Not pwd.Any(Function(c As Char) "!§$%&/()=?*+#-_.:,;@<>".Contains(c)) Then Return "Mindestens 1 Sonderzeichen."
        Return "" ' Erfolg!
    End Function

#Region "INI IO"

    ''' <summary>
    ''' Returns True when the write reports non-zero. On 0 it reads the last Win32 error and shows a
    ''' specific message for 3 or 5, or a generic message with the code for anything else, then
    ''' returns False.
    ''' </summary>
    Public Function IniWriteValue(
    section As String,
    key As String,
    value As String,
    filePath As String
) As Boolean

        Dim result As Integer = WritePrivateProfileString(section, key, value, filePath)

        If result = 0 Then
            Dim err As Integer = Marshal.GetLastWin32Error()

            Select Case err
                Case 3
                    MessageBox.Show(
                    LanguageManager.T("MSG_PINI") & Environment.NewLine & filePath,
                    LanguageManager.T("MSG_INIS"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error
                )

                Case 5
                    MessageBox.Show(
                    LanguageManager.T("MSG_DIDK") & Environment.NewLine &
                    LanguageManager.T("MSG_VFSA") & Environment.NewLine & filePath,
                    LanguageManager.T("MSG_INIS"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error
                )

                Case Else
                    MessageBox.Show(
                    LanguageManager.T("MSG_FINI") & Environment.NewLine &
                    LanguageManager.T("MSG_DATE") & filePath & Environment.NewLine &
                    LanguageManager.T("MSG_W32") & err.ToString(),
                    LanguageManager.T("MSG_INIS"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error
                )
            End Select

            Return False
        End If

        Return True

    End Function

    Public Function IsVpnServerReachable(ip As String) As Boolean
        ' Blocks the calling thread for up to the 1200 ms probe, with no way to cancel it.
        Return NetworkDriveService.CanReachSmbAsync(ip, 1200, Threading.CancellationToken.None).GetAwaiter().GetResult()
    End Function

    Private Function PruefeHauptpasswortMitSperre() As Boolean
        ' False when no store exists or the prompt was cancelled or wrong; AskProgramPassword
        ' records the attempt against the current hash.
        Return profiles IsNot Nothing AndAlso AskProgramPassword(profiles.ProgramHash) IsNot Nothing
    End Function

#End Region

#Region "Statusbereich"
    Private Sub UpdateStatus()
        ' One line shows Administrators group membership, the other whether this process is
        ' elevated; a user can be in the group while the process is not elevated.
        lblUserAdmin.Text = LanguageManager.T("MSG_BIA") & " " & If(AdminTools.UserIstInAdminGruppe(), "✅", "⛔")
        lblAppElevated.Text = LanguageManager.T("MSG_PLE") & " " & If(AdminTools.IstAlsAdminGestartet(), "✅", "⛔")
    End Sub

    ''' <summary>
    ''' Both labels appear together while the pointer is over either one.
    ''' </summary>
    Private Sub lblUserAdmin_MouseEnter(sender As Object, e As EventArgs) Handles lblUserAdmin.MouseEnter, lblAppElevated.MouseEnter
        lblUserAdmin.Visible = True
        lblAppElevated.Visible = True
    End Sub

    Private Sub lblUserAdmin_MouseLeave(sender As Object, e As EventArgs) Handles lblUserAdmin.MouseLeave, lblAppElevated.MouseLeave
        lblAppElevated.Visible = False
        lblUserAdmin.Visible = False
    End Sub

    Private Sub PictureBox1_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox1.MouseEnter
        ' Recomputes both texts before showing them, so the language and state are current when
        ' the icon is hovered.
        lblUserAdmin.Text = LanguageManager.T("MSG_BIA") & " " & If(AdminTools.UserIstInAdminGruppe(), "✅", "⛔")
        lblAppElevated.Text = LanguageManager.T("MSG_PLE") & " " & If(AdminTools.IstAlsAdminGestartet(), "✅", "⛔")
        lblUserAdmin.Visible = True
        lblAppElevated.Visible = True
    End Sub

    Private Sub PictureBox1_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox1.MouseLeave
        lblAppElevated.Visible = False
        lblUserAdmin.Visible = False
    End Sub
#End Region

    ''' <summary>
    ''' Flat copy of one stored profile for a single connect pass. PasswortFehler is non-Nothing
    ''' when the stored password could not be used, and such an entry is skipped. PasswortGeschuetzt
    ''' requires the program password and controls the sort order.
    ''' </summary>
    Public Class NetzEintrag
        Public Property ID As Integer
        Public Property LW As String
        Public Property Pfad As String
        Public Property Anzeigename As String
        Public Property Benutzer As String
        Public Property Passwort As String
        Public Property PasswortFehler As String
        Public Property VPN As Boolean
        Public Property PasswortGeschuetzt As Boolean
    End Class

End Class
