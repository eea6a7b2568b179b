' Test helper: a fresh portable data folder and personal folder per test, and a normal user.
Imports Mono.Unix.Native

Public Module TestWorld

    Public Const NormalUser As Integer = 65534

    ''' <summary>Installs the host's patches and clears all program data; returns the scratch folder.</summary>
    Public Function Fresh() As String
        WindowsHost.Patches.Install()
        Dim portable = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PortableData")
        If Directory.Exists(portable) Then Directory.Delete(portable, True)
        Dim scratch = Path.Combine(Path.GetTempPath(), "nlw-test-" & Guid.NewGuid().ToString("N"))
        For Each folder In {scratch, Path.Combine(scratch, "user")}
            Directory.CreateDirectory(folder)
        Next
        Syscall.chown(Path.Combine(scratch, "user"), NormalUser, NormalUser)
        Syscall.chmod(scratch, FilePermissions.ACCESSPERMS)
        UseHome(Path.Combine(scratch, "root"))
        Return scratch
    End Function

    Private Sub UseHome(home As String)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, "config"))
    End Sub

    ''' <summary>Runs as the unprivileged user with its own data folders, then as root again.</summary>
    Public Sub AsNormalUser(scratch As String, action As Action)
        UseHome(Path.Combine(scratch, "user"))
        Syscall.seteuid(NormalUser)
        Try
            action()
        Finally
            Syscall.seteuid(0)
            UseHome(Path.Combine(scratch, "root"))
        End Try
    End Sub

    Public Function Entry(letter As String, remote As String, scope As DriveProfileScope, Optional password As String = "") As ProfileDrive
        Return New ProfileDrive With {.Letter = letter, .RemotePath = remote, .Scope = scope, .DisplayName = "Daten " & letter, .UserName = "anna", .Password = password}
    End Function

    ''' <summary>Shared management set up and unlocked, as root.</summary>
    Public Function SharedSetUp(password As String) As DriveProfiles
        Dim profiles As New DriveProfiles(True)
        profiles.InitializeShared(PasswordSecurity.HashProgram(password))
        Return profiles
    End Function

End Module
