' Jobs of the whole program, started as the README starts it (the host beside Netzlaufwerk.exe,
' here the test folder): auto mode with the log, single instance, the restart that waits for the
' old copy, and the log and help viewers.
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

<Collection("Profiles")>
Public Class ProgramTests

    Private Const SingleInstance As String = "Netzlaufwerk_AW_Einmalig"
    Private ReadOnly scratch As String = TestWorld.Fresh()

    Private Function StartCopy(home As String, ParamArray switches As String()) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsHost.exe") & """ " & String.Join(" ", switches)) With {.UseShellExecute = False}
        info.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(home, "data")
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(home, "config")
        Return Process.Start(info)
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim watch = Stopwatch.StartNew()
        While watch.Elapsed.TotalSeconds < seconds
            If condition() Then Return True
            Thread.Sleep(200)
        End While
        Return condition()
    End Function

    ''' <summary>A copy has passed the single-instance check and loads its entries once its personal folder exists.</summary>
    Private Shared Function Loaded(home As String) As Func(Of Boolean)
        Return Function() Directory.Exists(Path.Combine(home, "data", "Netzlaufwerk"))
    End Function

    Private Shared Function NameIsFree() As Boolean
        Dim createdNew As Boolean
        Using probe As New Mutex(True, SingleInstance, createdNew)
            Return createdNew
        End Using
    End Function

    Private Shared Function Running(program As String, argument As String) As Process
        For Each folder In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(folder), pid) Then Continue For
            Try
                Dim commandLine = File.ReadAllText(Path.Combine(folder, "cmdline"))
                If commandLine.Contains(program) AndAlso commandLine.Contains(argument) Then Return Process.GetProcessById(pid)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>The Preferences.ini of a portable copy run as root, in its own personal folder (its base folder ends with a separator).</summary>
    Private Function Preferences() As String
        Dim personal = Path.Combine(scratch, "root", "data", "Netzlaufwerk", "Portable",
                                    CRC32_AW.ComputeHexFromString((AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/").ToUpperInvariant()))
        Directory.CreateDirectory(personal)
        Return Path.Combine(personal, "Preferences.ini")
    End Function

    ''' <summary>A shared entry P: that asks the program password, mapped as by an earlier run; returns the copies' table of mapped drives.</summary>
    Private Function MappedProtectedDrive(admin As DriveProfiles) As String
        Dim secret = Entry("P:", "\\127.0.0.1\geheim", DriveProfileScope.SharedComputer)
        secret.RequireProgramPassword = True
        admin.Save(secret)
        WindowsStubs.NetworkDrives.StoreFile = Path.Combine(scratch, "root", "data", "WindowsHost", "network-drives.txt")
        Assert.Equal(0, NetworkDriveService.Map("P:", "\\127.0.0.1\geheim", Nothing, Nothing))
        Return WindowsStubs.NetworkDrives.StoreFile
    End Function

    <Fact>
    Public Sub AutoModeWaitsForTheVpnConnectsSkipsProtectedEntriesAndTheCountdownDisconnectsThem()
        Dim admin = SharedSetUp("Start#123")
        Dim vpnEntry = Entry("Q:", "\\127.0.0.1\share", DriveProfileScope.SharedComputer)
        vpnEntry.WaitForVpn = True
        admin.Save(vpnEntry)
        ' The countdown's end disconnects the protected drive.
        MappedProtectedDrive(admin)
        ' The countdown that ends the run after a skipped entry; it runs from the start too, so it
        ' must outlast auto mode's 3 s wait before connecting.
        WindowsHost.IniFiles.WritePrivateProfileString("Setup", "PExit", "10", Preferences())
        WindowsHost.IniFiles.WritePrivateProfileString("Setup", "VPN", "127.0.0.1", Preferences())
        Dim listener As New TcpListener(IPAddress.Loopback, 445)
        listener.Start()
        Try
            Using copy = StartCopy(Path.Combine(scratch, "root"), "/portable", "/log=true", "/auto=true")
                Dim ended = copy.WaitForExit(60000)
                If Not ended Then copy.Kill()
                Assert.True(ended, "auto mode did not end")
            End Using
        Finally
            listener.Stop()
        End Try
        Dim data = Path.Combine(scratch, "root", "data")
        Dim log = File.ReadAllText(Path.Combine(data, "Netzlaufwerk", "netzlaufwerk.log"))
        Assert.Contains("MapDrive Ergebnis für Q:: 0", log)
        Assert.Contains("Passwortgeschützter Eintrag im Auto-Modus wird übersprungen", log)
        Dim mappings = File.ReadAllText(Path.Combine(data, "WindowsHost", "network-drives.txt"))
        Assert.Contains("Q:" & vbTab & "\\127.0.0.1\share" & vbTab & "anna" & vbTab & "Daten Q:", mappings)
        Assert.DoesNotContain("P:", mappings)
    End Sub

    <Fact>
    Public Sub CountdownEndDisconnectsTheProtectedDrivesOnceAndStops()
        Dim mappings = MappedProtectedDrive(SharedSetUp("Start#123"))
        WindowsHost.IniFiles.WritePrivateProfileString("Setup", "PExit", "2", Preferences())
        Using copy = StartCopy(Path.Combine(scratch, "root"), "/portable")
            Try
                Assert.True(WaitFor(Function() Not File.ReadAllText(mappings).Contains("P:"), 30), "the countdown did not disconnect")
                ' Mapped again after the countdown's end, the drive stays.
                Assert.Equal(0, NetworkDriveService.Map("P:", "\\127.0.0.1\geheim", Nothing, Nothing))
                Thread.Sleep(3000)
                Assert.Contains("P:", File.ReadAllText(mappings))
            Finally
                copy.Kill()
                copy.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SecondCopyIsRefusedWhileTheFirstRuns()
        Dim firstHome = Path.Combine(scratch, "first"), secondHome = Path.Combine(scratch, "second")
        Using first = StartCopy(firstHome, "/portable")
            Assert.True(WaitFor(Loaded(firstHome), 30), "first copy did not start")
            Using second = StartCopy(secondHome, "/portable")
                Try
                    ' The second copy stops at its refusal message and never reaches its entries.
                    Assert.False(WaitFor(Loaded(secondHome), 8))
                    Assert.False(second.HasExited)
                Finally
                    second.Kill()
                    first.Kill()
                    first.WaitForExit()
                End Try
            End Using
        End Using
        Assert.True(NameIsFree())
    End Sub

    <Fact>
    Public Sub RestartedCopyWaitsUntilTheOldCopyHasEnded()
        Dim oldHome = Path.Combine(scratch, "old"), newHome = Path.Combine(scratch, "new")
        Using old = StartCopy(oldHome, "/portable")
            Assert.True(WaitFor(Loaded(oldHome), 30), "old copy did not start")
            Using restarted = StartCopy(newHome, "/portable", "/restart-parent=" & old.Id)
                Try
                    Assert.False(WaitFor(Loaded(newHome), 5))
                    old.Kill()
                    Assert.True(WaitFor(Loaded(newHome), 15), "restarted copy did not go on")
                    Assert.False(NameIsFree())
                Finally
                    restarted.Kill()
                    restarted.WaitForExit()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogButtonOpensTheLogAndF1TheHelpInTheirViewers()
        Dim log = Path.Combine(scratch, "root", "data", "Netzlaufwerk", "netzlaufwerk.log")
        Directory.CreateDirectory(Path.GetDirectoryName(log))
        File.WriteAllText(log, "Eintrag")
        Using form As New frmNetz()
            GetType(frmNetz).GetMethod("btnLog_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, EventArgs.Empty})
            GetType(frmNetz).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {New KeyEventArgs(Keys.F1)})
        End Using
        ' The help file's path, which holds a space here, arrives as one argument.
        For Each viewer In {Tuple.Create("notepad.exe", log), Tuple.Create("HH.EXE", "ms-its:" & Application.StartupPath & "\netzlaufwerk.chm")}
            Dim shown As Process = Nothing
            Dim started = WaitFor(Function()
                                      shown = Running(viewer.Item1, viewer.Item2)
                                      Return shown IsNot Nothing
                                  End Function, 10)
            ' A viewer given other arguments is closed as well, so that it keeps no output open.
            If Not started Then shown = Running(viewer.Item1, "")
            shown?.Kill()
            Assert.True(started, viewer.Item1 & " was not started as asked")
        Next
    End Sub

End Class
