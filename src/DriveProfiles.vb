' Keeps network-drive profiles in two INI files, a machine-wide shared one under an
' administrator-owned folder and a per-user personal one, and guards every read and write with
' ACL, reparse-point and checksum checks. The constructor fixes all paths, locks down the personal
' folder and rejects a shared file whose permissions or seal do not hold. Reads go through
' LoadEntries and ReadEntries over slots 1 to 20 in the Netz section. Each profile write opens a
' transaction through BeginProfileUpdate, re-validates, writes, then calls Seal to store a fresh
' PChk so the next Validate passes. Shared changes need an elevated process plus an authorizedHash
' that still equals the stored ProgPasswort, and failed password attempts are counted per hash by
' ReadAuthenticationState and RecordAuthenticationResult.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class DriveProfiles
    ''' <summary>
    ''' Per-slot key stems; a slot's key is the stem plus the slot number, e.g. "Pfad7". Checksum
    ''' covers these seven stems for slots 1 to 20 and Delete writes all of them, so a new stored
    ''' field that is not added here escapes the seal.
    ''' </summary>
    Private Shared ReadOnly EntryKeys As String() = {"LW", "Pfad", "PfadName", "Benutzer", "Passwort", "VPN", "PW"}
    Private ReadOnly sharedDirectory As String
    ''' <summary>
    ''' Program password hash this instance was unlocked with, held only in memory;
    ''' RequireSharedAuthorization accepts it only while it still equals the ProgPasswort in the
    ''' shared file, so a password change by another process relocks this one.
    ''' </summary>
    Private authorizedHash As String

    Public ReadOnly Property PersonalDirectory As String
    Public ReadOnly Property SharedFile As String
    Public ReadOnly Property PersonalFile As String

    Sub New(portable As Boolean)
        Dim owner = WindowsIdentity.GetCurrent().User.Value
        ' Portable mode keeps the shared file next to the executable; otherwise it lives under the
        ' common application data folder, whose Shared subfolder ConfigureSharedDirectory gives to
        ' Administrators and SYSTEM.
        sharedDirectory = If(portable, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PortableData", "Shared"), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Netzlaufwerk", "Shared"))
        ' In portable mode each program location gets its own personal folder, named by a hex
        ' string computed from the upper-cased base directory, so copies in different folders do
        ' not share Personal.ini.
        PersonalDirectory = If(portable, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Netzlaufwerk", "Portable", CRC32_AW.ComputeHexFromString(AppDomain.CurrentDomain.BaseDirectory.ToUpperInvariant(), Nothing)), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Netzlaufwerk"))
        SharedFile = Path.Combine(sharedDirectory, "Shared.ini")
        PersonalFile = Path.Combine(Me.PersonalDirectory, "Personal.ini")
        ' The personal folder is created and locked before any read, and shared permissions are
        ' checked before the shared file's content is trusted; a missing file passes both checks,
        ' so construction on a fresh machine succeeds.
        PreparePersonalDirectory()
        ValidateSharedPermissions()
        Validate(SharedFile)
        Validate(PersonalFile)
    End Sub

    Public Shared Function IsElevated() As Boolean
        Return AdminTools.IstAlsAdminGestartet()
    End Function

    Public ReadOnly Property SharedExists As Boolean
        Get
            Return File.Exists(SharedFile)
        End Get
    End Property

    Public ReadOnly Property ProgramHash As String
        Get
            ' Permissions and seal are re-checked on every access, so a tampered shared file
            ' throws here instead of yielding a hash.
            ValidateSharedPermissions()
            Validate(SharedFile)
            Return Read(SharedFile, "Setup", "ProgPasswort")
        End Get
    End Property

    Public ReadOnly Property PersonalAllowed As Boolean
        Get
            ValidateSharedPermissions()
            Validate(SharedFile)
            ' With no shared file personal profiles are allowed; once one exists AllowPersonal
            ' must be exactly "True", and the first shared write sets it to "False".
            Return Not SharedExists OrElse Read(SharedFile, "Setup", "AllowPersonal", "False") = "True"
        End Get
    End Property

    Public Function AuthenticateShared(password As String) As Boolean
        ' Only elevated processes can unlock; a wrong password returns False without clearing an
        ' earlier unlock.
        If Not IsElevated() Then Return False
        Dim hash = ProgramHash
        If Not PasswordSecurity.VerifyProgram(password, hash) Then Return False
        authorizedHash = hash
        Return True
    End Function

    ''' <summary>
    ''' With a shared file, the caller must have unlocked with the currently stored hash; without
    ''' one, setup is allowed only if initialHash passes IsProgramHash. Callers run this once before
    ''' taking the transaction and again inside it, since the file may have been created or re-keyed
    ''' in between.
    ''' </summary>
    Private Sub RequireSharedAuthorization(Optional initialHash As String = Nothing)
        If Not IsElevated() Then Throw New UnauthorizedAccessException(LanguageManager.T("ADMIN_REQUIRED"))
        If SharedExists Then
            If String.IsNullOrEmpty(authorizedHash) OrElse Not String.Equals(authorizedHash, ProgramHash, StringComparison.Ordinal) Then
                Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_UNLOCK_REQUIRED"))
            End If
        ElseIf Not PasswordSecurity.IsProgramHash(initialHash) Then
            Throw New InvalidOperationException(LanguageManager.T("PROFILE_SETUP_PASSWORD_REQUIRED"))
        End If
    End Sub

    ''' <summary>
    ''' Shared entries come first, personal ones only when allowed. Every entry whose letter appears
    ''' more than once across both files gets the conflict text, replacing any password error text;
    ''' e.g. Z: in shared slot 2 and personal slot 5 are both marked.
    ''' </summary>
    Public Function LoadEntries() As List(Of ProfileDrive)
        ValidateSharedPermissions()
        Validate(SharedFile)
        Validate(PersonalFile)
        Dim list = ReadEntries(SharedFile, DriveProfileScope.SharedComputer)
        If PersonalAllowed Then list.AddRange(ReadEntries(PersonalFile, DriveProfileScope.Personal))
        For Each group In list.GroupBy(Function(item) item.Letter, StringComparer.OrdinalIgnoreCase)
            If group.Count >= 2 Then
                For Each item In group
                    item.ErrorText = LanguageManager.T("PROFILE_CONFLICT")
                Next
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' A slot counts only if its LW value is non-empty, so gaps are allowed and each entry keeps
    ''' its file slot number.
    ''' </summary>
    Private Shared Function ReadEntries(filePath As String, scope As DriveProfileScope) As List(Of ProfileDrive)
        Dim list As New List(Of ProfileDrive)
        For slot = 1 To 20
            Dim letter = Read(filePath, "Netz", "LW" & slot)
            If letter = "" Then Continue For
            ' VPN and PW must be exactly "True", the form Boolean.ToString writes; the
            ' program-password flag is honored only for shared entries.
            Dim item As New ProfileDrive With {
                .Slot = slot,
                .Scope = scope,
                .Letter = letter,
                .RemotePath = Read(filePath, "Netz", "Pfad" & slot),
                .DisplayName = Read(filePath, "Netz", "PfadName" & slot),
                .UserName = Read(filePath, "Netz", "Benutzer" & slot),
                .WaitForVpn = Read(filePath, "Netz", "VPN" & slot) = "True",
                .RequireProgramPassword = scope = DriveProfileScope.SharedComputer AndAlso Read(filePath, "Netz", "PW" & slot) = "True"
            }
            Try
                Dim protectedPassword = Read(filePath, "Netz", "Passwort" & slot)
                ' Shared passwords must carry the machine prefix and personal ones the user
                ' prefix, so a value copied from one file to the other is refused instead of being
                ' unprotected under the wrong scope; an empty value skips the check.
                Dim expectedPrefix = If(scope = DriveProfileScope.SharedComputer, "DPAPI-M1|", "DPAPI1|")
                If protectedPassword <> "" AndAlso Not protectedPassword.StartsWith(expectedPrefix, StringComparison.Ordinal) Then
                    Throw New CryptographicException(LanguageManager.T("PROFILE_PASSWORD_SCOPE"))
                End If
                item.Password = PasswordSecurity.UnprotectDrive(protectedPassword)
            Catch ex As Exception When TypeOf ex Is CryptographicException OrElse
                                       TypeOf ex Is FormatException OrElse
                                       TypeOf ex Is ArgumentException
                ' An unreadable password does not drop the entry: it is listed with
                ' PasswordUnreadable set, and Save refuses it until a new password is supplied;
                ' other exception types propagate.
                item.PasswordUnreadable = True
                item.ErrorText = LanguageManager.T("PROFILE_PASSWORD_UNREADABLE")
            End Try
            list.Add(item)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Slot 0 means a new entry placed in the first free slot; a positive slot overwrites that
    ''' slot. Rights, slot, password, letter and UNC are checked first, then rights and letter
    ''' conflicts again inside the transaction.
    ''' </summary>
    Public Sub Save(item As ProfileDrive, Optional initialHash As String = Nothing)
        If item.Scope = DriveProfileScope.SharedComputer Then
            RequireSharedAuthorization(initialHash)
            PrepareSharedDirectory()
        ElseIf IsElevated() OrElse Not PersonalAllowed Then
            Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_DISABLED"))
        End If
        If item.Slot < 0 OrElse item.Slot > 20 Then Throw New ArgumentException(LanguageManager.T("PROFILE_INVALID_SLOT"))
        If item.PasswordUnreadable AndAlso String.IsNullOrEmpty(item.Password) Then
            Throw New InvalidOperationException(LanguageManager.T("PROFILE_PASSWORD_REPLACE"))
        End If
        ' The letter must be exactly an upper-case C: to Z:; e.g. "z:" or "Z:\" fail here, whereas
        ' ImportLegacy normalizes such input first.
        If item.Letter Is Nothing OrElse Not Regex.IsMatch(item.Letter, "^[C-Z]:$") Then Throw New ArgumentException(LanguageManager.T("PROFILE_INVALID_LETTER"))
        If Not IsValidUnc(item.RemotePath) Then Throw New ArgumentException(LanguageManager.T("PROFILE_INVALID_UNC"))
        Dim filePath = If(item.Scope = DriveProfileScope.SharedComputer, SharedFile, PersonalFile)
        Using transaction = BeginProfileUpdate(filePath)
            Validate(filePath)
            If item.Scope = DriveProfileScope.SharedComputer Then RequireSharedAuthorization(initialHash)
            Dim entries = LoadEntries()
            ' LoadEntries skips personal entries while they are disabled, so they are added here
            ' to keep their letters reserved anyway.
            If Not PersonalAllowed Then entries.AddRange(ReadEntries(PersonalFile, DriveProfileScope.Personal))
            ' A new entry (Slot 0) clashes with any existing letter; an edited one only with
            ' entries of a different Id, so re-saving it with its own letter passes.
            If entries.Any(Function(e) e.Letter.Equals(item.Letter, StringComparison.OrdinalIgnoreCase) AndAlso
                                       (item.Slot <= 0 OrElse e.Id <> item.Id)) Then
                Throw New InvalidOperationException(LanguageManager.T("PROFILE_LETTER_RESERVED"))
            End If
            If item.Slot = 0 Then
                ' FirstOrDefault yields 0 when all 20 LW values are set, which the next line turns
                ' into the limit error.
                item.Slot = Enumerable.Range(1, 20).FirstOrDefault(Function(i) Read(filePath, "Netz", "LW" & i) = "")
                If item.Slot = 0 Then Throw New InvalidOperationException(LanguageManager.T("PROFILE_LIMIT"))
            End If
            Write(filePath, "Setup", "Schema", "2")
            ' The first shared save on a missing file also stores the setup hash already checked
            ' by RequireSharedAuthorization and disables personal entries.
            If item.Scope = DriveProfileScope.SharedComputer AndAlso Read(filePath, "Setup", "ProgPasswort", "") = "" Then
                Write(filePath, "Setup", "ProgPasswort", initialHash)
                Write(filePath, "Setup", "AllowPersonal", "False")
            End If
            WriteEntry(filePath, item)
            ' Seal must follow the last write and precede Complete; otherwise the stored PChk no
            ' longer matches and every later Validate throws.
            Seal(filePath)
            transaction.Complete()
        End Using
        ' The session stays unlocked with the hash it just stored, so later shared calls pass
        ' RequireSharedAuthorization; a hash given while another was already stored is not kept.
        If item.Scope = DriveProfileScope.SharedComputer AndAlso initialHash IsNot Nothing AndAlso initialHash = ProgramHash Then authorizedHash = initialHash
    End Sub

    Private Shared Sub WriteEntry(filePath As String, item As ProfileDrive)
        ' The slot number is formatted invariantly so the keys match the "LW" & slot keys
        ' ReadEntries builds.
        Dim key = item.Slot.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Write(filePath, "Netz", "LW" & key, item.Letter)
        Write(filePath, "Netz", "Pfad" & key, item.RemotePath)
        Write(filePath, "Netz", "PfadName" & key, item.DisplayName)
        Write(filePath, "Netz", "Benutzer" & key, item.UserName)
        ' The password is protected with a flag marking the shared scope, matching the prefix
        ' check ReadEntries applies per file.
        Write(filePath, "Netz", "Passwort" & key, PasswordSecurity.ProtectDrive(item.Password, item.Scope = DriveProfileScope.SharedComputer))
        Write(filePath, "Netz", "VPN" & key, item.WaitForVpn.ToString())
        ' PW is always written as False for personal entries.
        Write(filePath, "Netz", "PW" & key, (item.Scope = DriveProfileScope.SharedComputer AndAlso item.RequireProgramPassword).ToString())
    End Sub

    ''' <summary>
    ''' Writes Nothing to every key stem of the entry's slot and reseals; Slot is used as stored,
    ''' with no range check here.
    ''' </summary>
    Public Sub Delete(item As ProfileDrive)
        If item.Scope = DriveProfileScope.SharedComputer Then
            RequireSharedAuthorization()
        ElseIf IsElevated() OrElse Not PersonalAllowed Then
            Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_PERSONAL_DISABLED"))
        End If
        Dim filePath = If(item.Scope = DriveProfileScope.SharedComputer, SharedFile, PersonalFile)
        Using transaction = BeginProfileUpdate(filePath)
            Validate(filePath)
            If item.Scope = DriveProfileScope.SharedComputer Then RequireSharedAuthorization()
            For Each key In EntryKeys
                Write(filePath, "Netz", key & item.Slot, Nothing)
            Next
            Seal(filePath)
            transaction.Complete()
        End Using
    End Sub

    ''' <summary>
    ''' Needs elevation and a valid initial hash while no shared file exists; the second
    ''' SharedExists check inside the transaction catches a file created by another process after
    ''' the first one. Afterwards this instance is unlocked with the new hash.
    ''' </summary>
    Public Sub InitializeShared(initialHash As String)
        RequireSharedAuthorization(initialHash)
        If SharedExists Then Throw New InvalidOperationException(LanguageManager.T("PROFILE_SETUP_EXISTS"))
        PrepareSharedDirectory()
        Using transaction = BeginProfileUpdate(SharedFile)
            If SharedExists Then Throw New IOException(LanguageManager.T("PROFILE_SETUP_CHANGED"))
            Write(SharedFile, "Setup", "Schema", "2")
            Write(SharedFile, "Setup", "ProgPasswort", initialHash)
            Write(SharedFile, "Setup", "AllowPersonal", "False")
            Seal(SharedFile)
            transaction.Complete()
        End Using
        authorizedHash = initialHash
    End Sub

    Public Sub SetPersonalAllowed(allowed As Boolean)
        RequireSharedAuthorization()
        Using transaction = BeginProfileUpdate(SharedFile)
            Validate(SharedFile)
            RequireSharedAuthorization()
            ' Boolean.ToString writes "True" or "False", matching the exact comparison in
            ' PersonalAllowed.
            Write(SharedFile, "Setup", "AllowPersonal", allowed.ToString())
            Seal(SharedFile)
            transaction.Complete()
        End Using
    End Sub

    ''' <summary>
    ''' Converts every entry of an older-format INI to the target scope and writes them to free
    ''' slots in one transaction; every validation, slot and conflict check runs before the first
    ''' write.
    ''' </summary>
    Public Sub ImportLegacy(source As String, scope As DriveProfileScope, initialHash As String)
        ' Importing one of this class's own files is refused, comparing full paths
        ' case-insensitively.
        If Path.GetFullPath(source).Equals(SharedFile, StringComparison.OrdinalIgnoreCase) _
            OrElse Path.GetFullPath(source).Equals(PersonalFile, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException(LanguageManager.T("PROFILE_IMPORT_SAME_FILE"))
        ValidateLegacyChecksum(source)

        If scope = DriveProfileScope.SharedComputer Then
            RequireSharedAuthorization(initialHash)
            PrepareSharedDirectory()
        ElseIf IsElevated() OrElse Not PersonalAllowed Then
            Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_IMPORT_PERSONAL_RIGHTS"))
        End If

        Dim imported = New List(Of ProfileDrive)
        For slot = 1 To 20
            ' Legacy letters are trimmed, stripped of trailing backslashes and upper-cased, so "
            ' z:\ " becomes "Z:".
            Dim letter = Read(source, "Netz", "LW" & slot).Trim().TrimEnd("\"c).ToUpperInvariant()
            If letter = "" Then Continue For
            Dim remotePath = Read(source, "Netz", "Pfad" & slot)
            ' One bad slot fails the whole import, naming its slot number.
            If Not Regex.IsMatch(letter, "^[C-Z]:$") OrElse Not IsValidUnc(remotePath) Then
                Throw New InvalidDataException(LanguageManager.TF("PROFILE_IMPORT_INVALID_ENTRY", slot))
            End If
            ' Unlike ReadEntries, a password that cannot be unprotected is not caught here and
            ' aborts the import.
            Dim password = PasswordSecurity.UnprotectDrive(Read(source, "Netz", "Passwort" & slot).Trim())
            imported.Add(New ProfileDrive With {
                .Scope = scope,
                .Letter = letter,
                .RemotePath = remotePath,
                .DisplayName = Read(source, "Netz", "PfadName" & slot),
                .UserName = Read(source, "Netz", "Benutzer" & slot),
                .Password = password,
                .WaitForVpn = LegacyBoolean(Read(source, "Netz", "VPN" & slot)),
                .RequireProgramPassword = scope = DriveProfileScope.SharedComputer AndAlso LegacyBoolean(Read(source, "Netz", "PW" & slot))
            })
        Next
        If imported.Count = 0 Then Throw New InvalidDataException(LanguageManager.T("PROFILE_IMPORT_EMPTY"))

        Dim filePath = If(scope = DriveProfileScope.SharedComputer, SharedFile, PersonalFile)
        ' Captured before the transaction, so the setup keys are written only when this import
        ' creates the shared file.
        Dim createShared = scope = DriveProfileScope.SharedComputer AndAlso Not SharedExists
        Using transaction = BeginProfileUpdate(filePath)
            Validate(filePath)
            If scope = DriveProfileScope.SharedComputer Then RequireSharedAuthorization(initialHash)
            Dim entries = LoadEntries()
            If Not PersonalAllowed Then entries.AddRange(ReadEntries(PersonalFile, DriveProfileScope.Personal))
            ' Letters from both files, personal ones even when disabled, are reserved; Add
            ' returning False also catches duplicates inside the imported file.
            Dim usedLetters = New HashSet(Of String)(entries.Select(Function(item) item.Letter), StringComparer.OrdinalIgnoreCase)
            ' Free slots are taken in ascending order; e.g. with slots 1 and 3 used, three
            ' imported entries land in 2, 4 and 5.
            Dim availableSlots = New Queue(Of Integer)(Enumerable.Range(1, 20).Where(Function(slot) Read(filePath, "Netz", "LW" & slot) = ""))
            ' Slot capacity is checked before letters, so a full file reports PROFILE_IMPORT_FULL
            ' even if letters also clash.
            If availableSlots.Count < imported.Count Then Throw New InvalidOperationException(LanguageManager.T("PROFILE_IMPORT_FULL"))
            For Each item In imported
                If Not usedLetters.Add(item.Letter) Then Throw New InvalidOperationException(LanguageManager.TF("PROFILE_IMPORT_CONFLICT", item.Letter))
                item.Slot = availableSlots.Dequeue()
            Next
            Write(filePath, "Setup", "Schema", "2")
            If createShared Then
                Write(filePath, "Setup", "ProgPasswort", initialHash)
                Write(filePath, "Setup", "AllowPersonal", "False")
            End If
            For Each item In imported
                WriteEntry(filePath, item)
            Next
            Seal(filePath)
            transaction.Complete()
        End Using
        ' Only a newly created shared file unlocks the session; importing into an existing one
        ' leaves authorizedHash unchanged.
        If createShared Then authorizedHash = initialHash
    End Sub

    Private Shared Function LegacyBoolean(value As String) As Boolean
        ' Accepts true, 1, ja and yes in any case with surrounding spaces; anything else,
        ' including an empty value, is False.
        Return {"true", "1", "ja", "yes"}.Contains(value.Trim().ToLowerInvariant())
    End Function

    ''' <summary>
    ''' Only files without a Schema value count as legacy. The checksum input is rebuilt from the
    ''' six slot keys for slots 1 to 20, where Pfad, Passwort and PW default to a single space, then
    ''' the wait seconds, the VPN address and ProgPasswort with its built-in default.
    ''' </summary>
    Private Shared Sub ValidateLegacyChecksum(source As String)
        If Read(source, "Setup", "Schema", "") <> "" Then Throw New InvalidDataException(LanguageManager.T("PROFILE_IMPORT_OLD_ONLY"))
        Dim builder As New StringBuilder()
        For slot = 1 To 20
            For Each key In {"LW", "Pfad", "PfadName", "Benutzer", "Passwort", "PW"}
                builder.Append(Read(source, "Netz", key & slot, If(key = "Pfad" OrElse key = "Passwort" OrElse key = "PW", " ", "")))
            Next
        Next
        Dim waitSeconds As Integer
        ' A missing, non-numeric or non-positive PExit counts as 600; e.g. "0" and "abc" both
        ' contribute "600".
        If Not Integer.TryParse(Read(source, "Setup", "PExit", "600"), waitSeconds) OrElse waitSeconds < 1 Then waitSeconds = 600
        builder.Append(waitSeconds.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Dim vpnAddress = Read(source, "Setup", "vpnIP", "0").Trim().ToLower()
        ' The address is trimmed and lower-cased and left out when it is "0", its default.
        If vpnAddress <> "0" Then builder.Append(vpnAddress)
        builder.Append(Read(source, "Setup", "ProgPasswort", "Geheim"))
        Dim expectedLegacyChecksum = CRC32_AW.ComputeHexFromString(builder.ToString(), Nothing)

        ' The builder is reused, so the second accepted digest covers the first string plus these
        ' six trimmed lockout values with their defaults.
        Dim fields = {"PWSperrVersuche", "PWSperre1", "PWSperre2", "PWFehlversuche", "PWSperrstufe", "PWGesperrtBisUtc"}
        Dim defaults = {"3", "60", "180", "0", "0", ""}
        For index = 0 To fields.Length - 1
            Dim value = Read(source, "Setup", fields(index), defaults(index))
            builder.Append(value.Trim())
        Next
        Dim hash = Read(source, "Setup", "PChk")
        ' The file passes if PChk matches either digest, ignoring hex case.
        If Not hash.Equals(expectedLegacyChecksum, StringComparison.OrdinalIgnoreCase) _
            AndAlso Not hash.Equals(CRC32_AW.ComputeHexFromString(builder.ToString(), Nothing), StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidDataException(LanguageManager.T("PROFILE_IMPORT_CHECKSUM"))
    End Sub

    Public Sub ChangeProgramPassword(newHash As String)
        ' After the write this instance stays unlocked with the new hash, while other instances
        ' holding the old one are rejected by RequireSharedAuthorization.
        RequireSharedAuthorization()
        If Not PasswordSecurity.IsProgramHash(newHash) Then Throw New ArgumentException(LanguageManager.T("PASSWORD_INVALID_FORMAT"))
        Using transaction = BeginProfileUpdate(SharedFile)
            Validate(SharedFile)
            RequireSharedAuthorization()
            Write(SharedFile, "Setup", "ProgPasswort", newHash)
            Seal(SharedFile)
            transaction.Complete()
        End Using
        authorizedHash = newHash
    End Sub

    Public Function ReadPreference(key As String, fallback As String) As String
        ' Preferences live in the personal folder and are not sealed, so Validate never checks
        ' them.
        Return Read(Path.Combine(PersonalDirectory, "Preferences.ini"), "Setup", key, fallback)
    End Function

    Public Sub WritePreference(key As String, value As String)
        Write(Path.Combine(PersonalDirectory, "Preferences.ini"), "Setup", key, value)
    End Sub

    Private Function AuthenticationFile() As String
        ' Non-elevated users keep attempt counters in their own Preferences.ini; elevated ones use
        ' AdminSecurity.ini in the prepared shared folder, which, if present, must not be a
        ' reparse point and must pass the same owner and rights checks as the shared file.
        If Not IsElevated() Then Return Path.Combine(PersonalDirectory, "Preferences.ini")
        PrepareSharedDirectory()
        Dim securityFile = Path.Combine(sharedDirectory, "AdminSecurity.ini")
        If File.Exists(securityFile) Then
            RejectReparsePoint(securityFile)
            CheckSharedRules(File.GetAccessControl(securityFile))
        End If
        Return securityFile
    End Function

    Public Sub ReadAuthenticationState(hash As String, ByRef failures As Integer, ByRef untilUtc As DateTime)
        Dim filePath = AuthenticationFile()
        ' State is keyed by a hex string computed from the hash, so counters for one program
        ' password do not carry over to another.
        Dim key = CRC32_AW.ComputeHexFromString(hash, Nothing)
        Dim failureText = Read(filePath, "Setup", "AuthFailures-" & key, "0")
        Dim untilText = Read(filePath, "Setup", "AuthUntil-" & key, "")
        ' A count outside 0 to 1000 or an until value not in round-trip "o" format throws; an
        ' empty until leaves DateTime.MinValue, meaning no lock.
        If Not Integer.TryParse(failureText, failures) OrElse failures < 0 OrElse failures > 1000 Then _
            Throw New InvalidDataException(LanguageManager.T("AUTH_STATE_INVALID"))
        untilUtc = DateTime.MinValue
        If untilText <> "" AndAlso
            Not DateTime.TryParseExact(untilText, "o", Globalization.CultureInfo.InvariantCulture,
                                       Globalization.DateTimeStyles.RoundtripKind, untilUtc) Then _
            Throw New InvalidDataException(LanguageManager.T("AUTH_STATE_INVALID"))
        ' Values parsed with an offset come back as local time and are turned into UTC for the
        ' comparison with UtcNow.
        If untilUtc <> DateTime.MinValue Then untilUtc = untilUtc.ToUniversalTime()
    End Sub

    Public Sub RecordAuthenticationResult(hash As String, succeeded As Boolean)
        Dim failures As Integer, untilUtc As DateTime
        ReadAuthenticationState(hash, failures, untilUtc)
        ' No result is recorded while a lock is active.
        If untilUtc > DateTime.UtcNow Then Throw New InvalidOperationException(LanguageManager.T("AUTH_STATE_LOCKED"))
        Dim filePath = AuthenticationFile()
        Dim key = CRC32_AW.ComputeHexFromString(hash, Nothing)
        ' Success resets to 0; a failure adds one, capped at 1000. From the third failure a lock
        ' is written: 60 seconds for failures 3 to 5, 180 from 6 on; e.g. the 4th miss locks for
        ' 60 s, the 6th for 180 s.
        failures = If(succeeded, 0, Math.Min(failures + 1, 1000))
        Dim untilText As String
        If succeeded OrElse failures < 3 Then
            untilText = ""
        Else
            Dim waitUntil = DateTime.UtcNow
            waitUntil = waitUntil.AddSeconds(If(failures >= 6, 180, 60))
            untilText = waitUntil.ToString("o", Globalization.CultureInfo.InvariantCulture)
        End If
        Using transaction = SettingsStore.BeginUpdate(filePath)
            ' Elevated writes target the shared AdminSecurity.ini, so they get the same
            ' RestrictSharedWrites that BeginProfileUpdate applies to the shared file.
            If IsElevated() Then transaction.RestrictSharedWrites()
            Write(filePath, "Setup", "AuthFailures-" & key, failures.ToString(Globalization.CultureInfo.InvariantCulture))
            Write(filePath, "Setup", "AuthUntil-" & key, untilText)
            transaction.Complete()
        End Using
    End Sub

    ''' <summary>
    ''' Requires a leading \\, a non-blank server and share part and no NUL, LF or CR; e.g.
    ''' \\srv\share passes, while \\srv and \\\share fail.
    ''' </summary>
    Public Shared Function IsValidUnc(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse Not value.StartsWith("\\", StringComparison.Ordinal) Then _
            Return False
        Dim parts = value.Substring(2).Split("\"c)
        Return parts.Length >= 2 AndAlso Not String.IsNullOrWhiteSpace(parts(0)) AndAlso
            Not String.IsNullOrWhiteSpace(parts(1)) AndAlso value.IndexOfAny({ChrW(0), ChrW(10), ChrW(13)}) < 0
    End Function

    Public Shared Function Read(filePath As String, section As String, key As String, Optional fallback As String = "") As String
        Dim output As New StringBuilder()
        SettingsStore.ReadValue(section, key, fallback, output, filePath)
        Return output.ToString()
    End Function

    Private Shared Sub Write(filePath As String, section As String, key As String, value As String)
        SettingsStore.WriteValue(section, key, value, filePath)
    End Sub

    Private Shared Function Checksum(filePath As String) As String
        Dim values As New List(Of String) From {Read(filePath, "Setup", "Schema", ""), Read(filePath, "Setup", "ProgPasswort", ""), Read(filePath, "Setup", "AllowPersonal", "")}
        For slot = 1 To 20
            For Each key In EntryKeys
                values.Add(Read(filePath, "Netz", key & slot))
            Next
        Next
        ' Covers the three Setup values and all 140 slot values, each prefixed by its length and a
        ' colon so moving text between neighbours changes the input; e.g. "ab","c" gives "2:ab1:c"
        ' but "a","bc" gives "1:a2:bc". PChk itself is excluded.
        Return CRC32_AW.ComputeHexFromString(String.Concat(values.Select(Function(v) v.Length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" & v)), Nothing)
    End Function

    Private Shared Sub Seal(filePath As String)
        Write(filePath, "Setup", "PChk", Checksum(filePath))
    End Sub

    Private Shared Sub Validate(filePath As String)
        Dim schema = Read(filePath, "Setup", "Schema")
        ' A file that does not exist and has no schema counts as empty and valid.
        If schema = "" AndAlso Not File.Exists(filePath) Then Return
        ' Any existing file must be schema 2 with a PChk equal to the recomputed checksum,
        ' ignoring case.
        If schema <> "2" OrElse Not String.Equals(Read(filePath, "Setup", "PChk"), Checksum(filePath), StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException(LanguageManager.TF("PROFILE_INVALID_CHECKSUM", filePath))
        End If
    End Sub

    ''' <summary>
    ''' The reparse check runs after creation, so a pre-placed link is refused before the ACL is
    ''' applied. The new ACL drops inherited rules and gives full control only to the current user,
    ''' SYSTEM and Administrators, with the user as owner.
    ''' </summary>
    Private Sub PreparePersonalDirectory()
        Directory.CreateDirectory(PersonalDirectory)
        RejectReparsePoint(PersonalDirectory)
        Dim security As New DirectorySecurity()
        security.SetAccessRuleProtection(True, False)
        Dim owner = WindowsIdentity.GetCurrent().User
        security.SetOwner(owner)
        AddDirectoryRule(security, owner, FileSystemRights.FullControl)
        AddDirectoryRule(security, New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing), FileSystemRights.FullControl)
        AddDirectoryRule(security, New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing), FileSystemRights.FullControl)
        Directory.SetAccessControl(PersonalDirectory, security)
    End Sub

    Private Sub PrepareSharedDirectory()
        If Not IsElevated() Then Throw New UnauthorizedAccessException(LanguageManager.T("ADMIN_REQUIRED"))
        ' The parent folder is configured as well as Shared, because ValidateSharedPermissions
        ' also checks the parent's owner and rules.
        ConfigureSharedDirectory(Directory.GetParent(sharedDirectory).FullName)
        ConfigureSharedDirectory(sharedDirectory)
        ValidateSharedPermissions()
    End Sub

    ''' <summary>
    ''' Protected ACL owned by Administrators: full control for SYSTEM and Administrators and read
    ''' and execute for authenticated users, inherited by subfolders and files, leaving no rule that
    ''' CheckSharedRules rejects.
    ''' </summary>
    Private Shared Sub ConfigureSharedDirectory(folder As String)
        Directory.CreateDirectory(folder)
        RejectReparsePoint(folder)
        Dim security As New DirectorySecurity()
        security.SetAccessRuleProtection(True, False)
        security.SetOwner(New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing))
        AddDirectoryRule(security, New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing), FileSystemRights.FullControl)
        AddDirectoryRule(security, New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing), FileSystemRights.FullControl)
        AddDirectoryRule(security, New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing), FileSystemRights.ReadAndExecute)
        Directory.SetAccessControl(folder, security)
    End Sub

    Private Shared Sub AddDirectoryRule(security As DirectorySecurity, sid As SecurityIdentifier, rights As FileSystemRights)
        security.AddAccessRule(New FileSystemAccessRule(sid, rights, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
    End Sub

    Private Shared Sub RejectReparsePoint(folder As String)
        ' File.GetAttributes works for files and folders alike, so this is used on both.
        If (File.GetAttributes(folder) And FileAttributes.ReparsePoint) <> 0 Then
            Throw New IOException(LanguageManager.TF("PROFILE_LINKED_FOLDER", folder))
        End If
    End Sub

    Private Sub ValidateSharedPermissions()
        ' Skipped while no shared file exists; otherwise the parent folder, Shared and the file
        ' must not be reparse points and each must pass CheckSharedRules.
        If Not File.Exists(SharedFile) Then Return
        RejectReparsePoint(sharedDirectory)
        RejectReparsePoint(SharedFile)
        Dim programData = Directory.GetParent(sharedDirectory).FullName
        RejectReparsePoint(programData)
        CheckSharedRules(Directory.GetAccessControl(programData))
        CheckSharedRules(Directory.GetAccessControl(sharedDirectory))
        CheckSharedRules(File.GetAccessControl(SharedFile))
    End Sub

    ''' <summary>
    ''' The owner must be Administrators or SYSTEM, and no allow rule, explicit or inherited, may
    ''' grant another account any write, delete, permission or ownership right; deny rules are
    ''' ignored. E.g. an inherited Users Modify rule fails because it includes WriteData.
    ''' </summary>
    Private Shared Sub CheckSharedRules(security As FileSystemSecurity)
        Dim administrators = New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
        Dim systemAccount = New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
        Dim owner = security.GetOwner(GetType(SecurityIdentifier))
        If Not owner.Equals(administrators) AndAlso Not owner.Equals(systemAccount) Then Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_OWNER_REQUIRED"))
        Dim dangerous = FileSystemRights.WriteData Or FileSystemRights.AppendData Or
                        FileSystemRights.WriteExtendedAttributes Or FileSystemRights.DeleteSubdirectoriesAndFiles Or
                        FileSystemRights.WriteAttributes Or FileSystemRights.Delete Or
                        FileSystemRights.ChangePermissions Or FileSystemRights.TakeOwnership
        For Each rule As FileSystemAccessRule In security.GetAccessRules(True, True, GetType(SecurityIdentifier))
            If rule.AccessControlType = AccessControlType.Allow AndAlso (rule.FileSystemRights And dangerous) <> 0 AndAlso
               Not rule.IdentityReference.Equals(administrators) AndAlso Not rule.IdentityReference.Equals(systemAccount) Then
                Throw New UnauthorizedAccessException(LanguageManager.T("PROFILE_UNSAFE_RIGHTS"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' If RestrictSharedWrites throws, the transaction is disposed before the exception propagates,
    ''' so no open transaction is left with the caller.
    ''' </summary>
    Private Function BeginProfileUpdate(filePath As String) As SettingsStore.Transaction
        Dim transaction = SettingsStore.BeginUpdate(filePath)
        Try
            If filePath.Equals(SharedFile, StringComparison.OrdinalIgnoreCase) Then
                transaction.RestrictSharedWrites()
            End If
            Return transaction
        Catch
            transaction.Dispose()
            Throw
        End Try
    End Function
End Class
