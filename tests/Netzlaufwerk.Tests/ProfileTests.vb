' The profile jobs through DriveProfiles, with the Windows host's patches installed, as root
' (elevated) and as an unprivileged user.
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' The Profiles collection keeps these tests apart from the others that use the scratch world, the
''' shared file and the host's stores.
''' </summary>
<Collection("Profiles")>
Public Class ProfileTests

    ''' <summary>
    ''' Evaluated once per test instance, so every test begins with a fresh scratch world and no
    ''' shared file.
    ''' </summary>
    Private ReadOnly scratch As String = TestWorld.Fresh()

    <Fact>
    Public Sub PortableStartKeepsSharedDataBesideTheExeAndLoadsNoEntries()
        Dim profiles As New DriveProfiles(True)
        ' A portable start puts the shared file under PortableData in the test's base folder, and
        ' before any set-up there are no entries and no shared file.
        Assert.StartsWith(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PortableData"), profiles.SharedFile)
        Assert.Empty(profiles.LoadEntries())
        Assert.False(profiles.SharedExists)
    End Sub

    <Fact>
    Public Sub SetUpSharedManagementStoresTheProgramPasswordForAdministratorsOnly()
        Dim profiles = SharedSetUp("Start#123")
        Assert.True(profiles.SharedExists)
        Assert.True(PasswordSecurity.VerifyProgram("Start#123", profiles.ProgramHash))
        ' Once shared management is set up, personal entries stay disallowed until an
        ' administrator allows them.
        Assert.False(profiles.PersonalAllowed)
        ' On this host the descriptor comes from the file's user.ntsd attribute, or is built from
        ' the Unix owner and mode when there is none; root as owner shows as Administrators either
        ' way.
        Dim security = File.GetAccessControl(profiles.SharedFile)
        Assert.Equal(New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing), security.GetOwner(GetType(SecurityIdentifier)))
        ' Shared management can be set up only once; a second set-up with another hash is refused.
        Assert.Throws(Of InvalidOperationException)(Sub() profiles.InitializeShared(PasswordSecurity.HashProgram("Zweites#1")))
    End Sub

    <Fact>
    Public Sub AddEditAndDeleteSharedEntries()
        SharedSetUp("Start#123")
        Dim profiles As New DriveProfiles(True)
        ' Even as root, shared entries cannot be saved until the program password has been given.
        Assert.Throws(Of UnauthorizedAccessException)(Sub() profiles.Save(Entry("X:", "\\srv\daten", DriveProfileScope.SharedComputer)))
        Assert.False(profiles.AuthenticateShared("falsch"))
        Assert.True(profiles.AuthenticateShared("Start#123"))

        profiles.Save(Entry("X:", "\\srv\daten", DriveProfileScope.SharedComputer, "geheim"))
        Dim saved = New DriveProfiles(True).LoadEntries().Single()
        Assert.Equal("\\srv\daten", saved.RemotePath)
        Assert.Equal("geheim", saved.Password)
        ' The first shared entry is numbered 1, and its password comes back in clear from a new
        ' instance.
        Assert.Equal(1, saved.Id)

        saved.RemotePath = "\\srv\archiv"
        saved.RequireProgramPassword = True
        ' Saving an entry that already has an Id updates it, so a single entry remains.
        profiles.Save(saved)
        Dim edited = profiles.LoadEntries().Single()
        Assert.Equal("\\srv\archiv", edited.RemotePath)
        Assert.True(edited.RequireProgramPassword)

        profiles.Delete(edited)
        Assert.Empty(profiles.LoadEntries())
    End Sub

    <Fact>
    Public Sub SaveRefusesBadLettersPathsAndTakenLetters()
        Dim profiles = SharedSetUp("Start#123")
        profiles.Save(Entry("X:", "\\srv\daten", DriveProfileScope.SharedComputer))
        ' The lower-case "x:" fails the letter check with an ArgumentException; only the exact
        ' form "X:" reaches the taken-letter check, which throws InvalidOperationException.
        Assert.Throws(Of ArgumentException)(Sub() profiles.Save(Entry("x:", "\\srv\a", DriveProfileScope.SharedComputer)))
        ' B: is refused as a letter, as is a remote of only a server name without a share.
        Assert.Throws(Of ArgumentException)(Sub() profiles.Save(Entry("B:", "\\srv\a", DriveProfileScope.SharedComputer)))
        Assert.Throws(Of ArgumentException)(Sub() profiles.Save(Entry("Y:", "\\srv", DriveProfileScope.SharedComputer)))
        Assert.Throws(Of InvalidOperationException)(Sub() profiles.Save(Entry("X:", "\\srv\b", DriveProfileScope.SharedComputer)))
    End Sub

    <Fact>
    Public Sub NormalUserAddsPersonalEntriesOnlyWhileAllowed()
        Dim scratchFolder = scratch
        AsNormalUser(scratchFolder, Sub()
                                        Dim own As New DriveProfiles(True)
                                        ' Under AsNormalUser the process is not elevated, which is
                                        ' what lets it save personal entries.
                                        Assert.False(DriveProfiles.IsElevated())
                                        own.Save(Entry("P:", "\\nas\privat", DriveProfileScope.Personal, "meins"))
                                        Dim item = own.LoadEntries().Single()
                                        Assert.Equal(DriveProfileScope.Personal, item.Scope)
                                        ' Personal entries are numbered from 101 while shared ones
                                        ' start at 1, so the two kinds of Ids stay apart.
                                        Assert.Equal(101, item.Id)
                                        Assert.Equal("meins", item.Password)
                                    End Sub)
        ' Shared management is set up only after the personal P: exists, so that entry is then
        ' hidden rather than lost.
        Dim admin = SharedSetUp("Start#123")
        ' Elevated, personal entries are refused.
        Assert.Throws(Of UnauthorizedAccessException)(Sub() admin.Save(Entry("Q:", "\\nas\q", DriveProfileScope.Personal)))
        AsNormalUser(scratchFolder, Sub()
                                        Dim own As New DriveProfiles(True)
                                        Assert.False(own.PersonalAllowed)
                                        ' The personal P: still exists, but while personal entries
                                        ' are disallowed nothing is loaded for the user.
                                        Assert.Empty(own.LoadEntries())
                                        Assert.Throws(Of UnauthorizedAccessException)(Sub() own.Save(Entry("Q:", "\\nas\q", DriveProfileScope.Personal)))
                                    End Sub)
        ' Allowing personal entries makes the earlier P: visible again without saving it anew.
        admin.SetPersonalAllowed(True)
        AsNormalUser(scratchFolder, Sub()
                                        Dim own As New DriveProfiles(True)
                                        Assert.True(own.PersonalAllowed)
                                        Assert.Equal("P:", own.LoadEntries().Single().Letter)
                                        ' A normal user can neither unlock nor change the shared entries.
                                        Assert.False(own.AuthenticateShared("Start#123"))
                                        Assert.Throws(Of UnauthorizedAccessException)(Sub() own.Save(Entry("S:", "\\srv\s", DriveProfileScope.SharedComputer)))
                                    End Sub)
    End Sub

    <Fact>
    Public Sub SharedAndPersonalEntryWithOneLetterAreBothFlagged()
        Dim scratchFolder = scratch
        ' The personal X: is saved first and the shared X: afterwards, so neither save meets the
        ' other's letter.
        AsNormalUser(scratchFolder, Sub() Call New DriveProfiles(True).Save(Entry("X:", "\\nas\privat", DriveProfileScope.Personal)))
        Dim admin = SharedSetUp("Start#123")
        admin.SetPersonalAllowed(True)
        admin.Save(Entry("X:", "\\srv\daten", DriveProfileScope.SharedComputer))
        AsNormalUser(scratchFolder, Sub()
                                        Dim entries = New DriveProfiles(True).LoadEntries()
                                        Assert.Equal(2, entries.Count)
                                        ' Both entries carry the conflict text in the current
                                        ' language rather than one being dropped.
                                        Assert.All(entries, Sub(item) Assert.Equal(LanguageManager.T("PROFILE_CONFLICT"), item.ErrorText))
                                    End Sub)
    End Sub

    <Fact>
    Public Sub FileChangedBehindTheProgramsBackFailsItsChecksum()
        Dim profiles = SharedSetUp("Start#123")
        profiles.Save(Entry("X:", "\\srv\daten", DriveProfileScope.SharedComputer))
        ' The shared file is rewritten in UTF-16 with only the path changed, so its checksum no
        ' longer fits and opening it throws.
        File.WriteAllText(profiles.SharedFile, File.ReadAllText(profiles.SharedFile).Replace("\\srv\daten", "\\evil\daten"), Text.Encoding.Unicode)
        Assert.Throws(Of InvalidDataException)(Function() New DriveProfiles(True))
    End Sub

    <Fact>
    Public Sub SharedFileThatOthersMayWriteIsRefused()
        Dim profiles = SharedSetUp("Start#123")
        Dim security = File.GetAccessControl(profiles.SharedFile)
        ' Adding Modify for Authenticated Users stores a new descriptor through SetAccessControl,
        ' which as root is allowed; a shared file that others may write is then refused when it is
        ' opened.
        security.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing), FileSystemRights.Modify, AccessControlType.Allow))
        File.SetAccessControl(profiles.SharedFile, security)
        Assert.Throws(Of UnauthorizedAccessException)(Function() New DriveProfiles(True))
    End Sub

    <Fact>
    Public Sub ChangeProgramPasswordReplacesTheOldOne()
        Dim profiles = SharedSetUp("Start#123")
        profiles.ChangeProgramPassword(PasswordSecurity.HashProgram("Neu#4567"))
        Dim reloaded As New DriveProfiles(True)
        Assert.False(reloaded.AuthenticateShared("Start#123"))
        Assert.True(reloaded.AuthenticateShared("Neu#4567"))
        ' A plain password in place of a hash is refused with an ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() profiles.ChangeProgramPassword("klartext"))
    End Sub

    <Fact>
    Public Sub WrongPasswordsLockForOneThenThreeMinutesAndSuccessResets()
        Dim profiles = SharedSetUp("Start#123")
        Dim hash = profiles.ProgramHash
        Dim failures As Integer, lockedUntil As DateTime
        For attempt = 1 To 2
            ' Two failures count but do not lock, so the lock time stays at MinValue.
            profiles.RecordAuthenticationResult(hash, False)
        Next
        profiles.ReadAuthenticationState(hash, failures, lockedUntil)
        Assert.Equal(2, failures)
        Assert.Equal(DateTime.MinValue, lockedUntil)

        profiles.RecordAuthenticationResult(hash, False)
        profiles.ReadAuthenticationState(hash, failures, lockedUntil)
        Assert.Equal(3, failures)
        ' The third failure locks for about a minute; the 50 to 61 s range leaves room for the
        ' time the test itself takes.
        Assert.InRange((lockedUntil - DateTime.UtcNow).TotalSeconds, 50, 61)
        ' While locked, no result is taken.
        Assert.Throws(Of InvalidOperationException)(Sub() profiles.RecordAuthenticationResult(hash, True))

        Dim securityFile = Path.Combine(Path.GetDirectoryName(profiles.SharedFile), "AdminSecurity.ini")
        ' The counters are kept per hash, in keys suffixed with the CRC32 hex of that hash, inside
        ' AdminSecurity.ini beside the shared file.
        Dim key = CRC32_AW.ComputeHexFromString(hash)
        WindowsHost.IniFiles.WritePrivateProfileString("Setup", "AuthFailures-" & key, "5", securityFile)
        ' Setting five failures and an empty lock time lifts the lock, so the next failure is
        ' taken and counts as the sixth.
        WindowsHost.IniFiles.WritePrivateProfileString("Setup", "AuthUntil-" & key, "", securityFile)
        profiles.RecordAuthenticationResult(hash, False)
        profiles.ReadAuthenticationState(hash, failures, lockedUntil)
        Assert.Equal(6, failures)
        ' From the sixth failure on, the lock lasts about three minutes.
        Assert.InRange((lockedUntil - DateTime.UtcNow).TotalSeconds, 170, 181)

        ' The lock is cleared again first, because a result given while locked throws instead of
        ' being recorded.
        WindowsHost.IniFiles.WritePrivateProfileString("Setup", "AuthUntil-" & key, "", securityFile)
        profiles.RecordAuthenticationResult(hash, True)
        profiles.ReadAuthenticationState(hash, failures, lockedUntil)
        Assert.Equal(0, failures)
    End Sub

    <Fact>
    Public Sub PreferencesAreKeptForTheNextStart()
        Dim profiles As New DriveProfiles(True)
        profiles.WritePreference("PExit", "120")
        profiles.WritePreference("VPN", "127.0.0.1")
        Dim next_ As New DriveProfiles(True)
        ' A new instance reads back what the earlier one wrote, while an unknown key gives the
        ' default passed in.
        Assert.Equal("120", next_.ReadPreference("PExit", "600"))
        Assert.Equal("127.0.0.1", next_.ReadPreference("VPN", ""))
        Assert.Equal("600", next_.ReadPreference("Unbekannt", "600"))
    End Sub

    <Fact>
    Public Sub AdminLabelsFollowTheUser()
        ' The test process runs as root, so both checks are True outside AsNormalUser and False
        ' inside it.
        Assert.True(AdminTools.IstAlsAdminGestartet())
        Assert.True(AdminTools.UserIstInAdminGruppe())
        AsNormalUser(scratch, Sub()
                                  Assert.False(AdminTools.IstAlsAdminGestartet())
                                  Assert.False(AdminTools.UserIstInAdminGruppe())
                              End Sub)
    End Sub

End Class
