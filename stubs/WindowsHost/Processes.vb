' Stand-in for what Windows does with processes and that Mono lacks: a named Mutex seen by every
' process of the machine (a lock file per name, held while the process lives or until the
' handle that created it is closed); the verb runas
' (the UAC prompt: start through the host where the user can elevate, else decline as Windows
' does with error 1223); a program name found on PATH as ShellExecute finds it; copies running
' under the host found by the program's process name.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Threading
Imports Mono.Unix.Native

Public NotInheritable Class Processes

    Private Shared ReadOnly LockFolder As String = Path.Combine(Path.GetTempPath(), "WindowsHost-mutex")
    Private Shared ReadOnly Held As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private Shared ReadOnly Owners As New Runtime.CompilerServices.ConditionalWeakTable(Of Mutex, String)

    ''' <summary>After Mutex(initiallyOwned, name, createdNew): createdNew is False while another process holds the name.</summary>
    Public Shared Sub MutexPostfix(__instance As Mutex, <HarmonyLib.HarmonyArgument(1)> name As String, <HarmonyLib.HarmonyArgument(2)> ByRef createdNew As Boolean)
        If String.IsNullOrEmpty(name) Then Return
        SyncLock Held
            If Held.ContainsKey(name) Then
                createdNew = False
                Return
            End If
            If Not Directory.Exists(LockFolder) Then
                Directory.CreateDirectory(LockFolder)
                Syscall.chmod(LockFolder, FilePermissions.ACCESSPERMS Or FilePermissions.S_ISVTX)
            End If
            Dim file = Path.Combine(LockFolder, String.Concat(name.Select(Function(c) If(Char.IsLetterOrDigit(c), c, "_"c))) & ".lock")
            Dim fd = Syscall.open(file, OpenFlags.O_RDWR Or OpenFlags.O_CREAT, FilePermissions.DEFFILEMODE)
            If fd < 0 Then Return
            Syscall.fchmod(fd, FilePermissions.DEFFILEMODE)
            Dim lock As New Flock With {.l_type = LockType.F_WRLCK, .l_whence = SeekFlags.SEEK_SET}
            If Syscall.fcntl(fd, FcntlCommand.F_SETLK, lock) <> 0 Then
                Syscall.close(fd)
                createdNew = False
                Return
            End If
            Held(name) = fd
            Owners.Add(__instance, name)
            createdNew = True
        End SyncLock
    End Sub

    ''' <summary>Closing the handle that created the name ends it, as closing the last handle does on Windows.</summary>
    Public Shared Sub DisposePrefix(__instance As WaitHandle)
        Dim mutex = TryCast(__instance, Mutex)
        Dim name As String = Nothing
        If mutex Is Nothing OrElse Not Owners.TryGetValue(mutex, name) Then Return
        SyncLock Held
            Owners.Remove(mutex)
            Syscall.close(Held(name))
            Held.Remove(name)
        End SyncLock
    End Sub

    ''' <summary>True where this user may elevate: root, or sudo without a password.</summary>
    Public Shared Function CanElevate() As Boolean
        If Syscall.getuid() = 0 Then Return True
        Try
            Using sudo = Process.Start(New ProcessStartInfo("sudo", "-n true") With {.UseShellExecute = False, .RedirectStandardError = True})
                sudo.WaitForExit()
                Return sudo.ExitCode = 0
            End Using
        Catch ex As Win32Exception
            Return False
        End Try
    End Function

    Public Shared Function StartPrefix(<HarmonyLib.HarmonyArgument(0)> startInfo As ProcessStartInfo, ByRef __result As Process) As Boolean
        If Not String.Equals(startInfo.Verb, "runas", StringComparison.OrdinalIgnoreCase) Then
            ' ShellExecute finds a bare program name on PATH; Mono would start it by the bare name.
            If startInfo.UseShellExecute AndAlso startInfo.FileName <> "" AndAlso Path.GetFileName(startInfo.FileName) = startInfo.FileName Then
                Dim found = Environment.GetEnvironmentVariable("PATH").Split(":"c).Where(Function(folder) folder <> "").
                    Select(Function(folder) Path.Combine(folder, startInfo.FileName)).FirstOrDefault(AddressOf File.Exists)
                If found IsNot Nothing Then startInfo.FileName = found
            End If
            Return True
        End If
        If Not CanElevate() Then Throw New Win32Exception(1223)
        ' The elevated copy runs the same exe (the host) under Mono, as root.
        Dim command = """" & startInfo.FileName & """ " & startInfo.Arguments
        Dim root = Syscall.getuid() = 0
        Dim elevated As New ProcessStartInfo(If(root, "mono", "sudo"), If(root, "", "-n -E mono ") & command) With {
            .UseShellExecute = False, .WorkingDirectory = startInfo.WorkingDirectory}
        __result = Process.Start(elevated)
        Return False
    End Function

    ''' <summary>Adds the Mono processes that run NAME.exe (as the host runs the program) to GetProcessesByName.</summary>
    Public Shared Sub ByNamePostfix(<HarmonyLib.HarmonyArgument(0)> processName As String, ByRef __result As Process())
        Dim found = __result.ToList()
        For Each folder In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(folder), pid) OrElse found.Any(Function(p) p.Id = pid) Then Continue For
            Try
                Dim arguments = File.ReadAllText(Path.Combine(folder, "cmdline")).Split(ChrW(0))
                If arguments.Skip(1).Take(3).Any(Function(argument) String.Equals(Path.GetFileName(argument), processName & ".exe", StringComparison.OrdinalIgnoreCase)) Then
                    found.Add(Process.GetProcessById(pid))
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            End Try
        Next
        __result = found.ToArray()
    End Sub

End Class
