' Maps and unmaps network shares to drive letters through native mpr calls, and probes whether
' hosts answer. Map first asks ExistingStatus whether the letter is free and stops early if the
' slot is taken or already points at the wanted share; only then does it call AddConnection.
' NormalizeLetter turns input such as " z:\ " into "Z:" before any native call. Results are Win32
' error codes as integers, plus the AlreadyConnected marker. The two wait helpers repeat a single
' probe (ICMP or TCP 445) until it succeeds, the overall time budget runs out, or the token is
' cancelled.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' Thin wrapper around the Windows Multiple Provider Router (mpr.dll).
''' Mapping, disconnecting and status checks go through native WNet* calls
''' (WNetGetConnection / WNetAddConnection2 / WNetCancelConnection2),
''' no Shell, no "net use", no hidden windows.
''' </summary>
Public NotInheritable Class NetworkDriveService

    ''' <summary>
    ''' Returned by ExistingStatus, and so by Map, when the letter already points at the requested
    ''' remote. Callers must tell it apart from 0 and from real error codes.
    ''' </summary>
    Public Const AlreadyConnected As Integer = 10001

#Region "Native declarations"

    ''' <summary>
    ''' Field order and the Unicode charset must match the native NETRESOURCEW layout, or
    ''' marshalling sends the wrong strings. Map sets only ResourceType, LocalName and RemoteName
    ''' and leaves the rest zero or Nothing.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure NetResource
        Public Scope As Integer
        Public ResourceType As Integer
        Public DisplayType As Integer
        Public Usage As Integer
        Public LocalName As String
        Public RemoteName As String
        Public Comment As String
        Public Provider As String
    End Structure

    ''' <summary>
    ''' length is in/out. On ERROR_MORE_DATA the native call writes the required size into it, and
    ''' ExistingStatus uses that size for its retry.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetGetConnectionW", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
    Private Shared Function GetConnection(local As String, remote As StringBuilder,
                                          ByRef length As Integer) As Integer
    End Function

    <DllImport("mpr.dll", EntryPoint:="WNetAddConnection2W", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
    Private Shared Function AddConnection(ByRef resource As NetResource, password As String,
                                          user As String, flags As Integer) As Integer
    End Function

    ''' <summary>
    ''' force is marshalled as a 32-bit Win32 BOOL rather than a one-byte value.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetCancelConnection2W", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
    Private Shared Function CancelConnection(local As String, flags As Integer,
                                             <MarshalAs(UnmanagedType.Bool)> force As Boolean) As Integer
    End Function

#End Region

#Region "Public API"

    ''' <summary>
    ''' Returns 0 when the letter is free, AlreadyConnected when it is already
    ''' pointed at the wanted remote, or any other nonzero mpr error code.
    ''' </summary>
    Public Shared Function ExistingStatus(letter As String, remote As String) As Integer
        ' Anything that is not a single letter A-Z, with an optional colon or backslash, becomes
        ' Nothing and is rejected with 87.
        letter = NormalizeLetter(letter)
        If letter Is Nothing Then Return 87 'ERROR_INVALID_PARAMETER

        Dim length As Integer = 512
        Dim buffer As New StringBuilder(length)
        Dim code As Integer = GetConnection(letter, buffer, length)

        ' Only one retry is made, with the size the first call reported. Any second failure falls
        ' through to the code checks below.
        If code = 234 Then 'ERROR_MORE_DATA - UNC paths can exceed the initial buffer
            buffer = New StringBuilder(length)
            code = GetConnection(letter, buffer, length)
        End If

        If code = 0 Then
            ' 85 means the letter is mapped to a different share. For example, if Z: points at
            ' \\srv\a and remote is \\srv\a\, SameRemote matches and AlreadyConnected is returned.
            Return If(SameRemote(buffer.ToString(), remote), AlreadyConnected, 85)
        End If
        'ERROR_NOT_CONNECTED: a net-use mapping is gone, but a subst/UAC drive on the
        'same drive letter also blocks the slot for WNetAddConnection2.
        If code = 2250 Then
            ' GetLogicalDrives yields entries such as "Z:\". Trimming the backslash gives "Z:",
            ' which can then match the normalized letter.
            For Each LogicalDrive In Directory.GetLogicalDrives()
                If String.Equals(LogicalDrive.TrimEnd("\"c), letter, StringComparison.OrdinalIgnoreCase) Then Return 85
            Next
            Return 0
        End If
        ' Any other code from GetConnection is passed through unchanged.
        Return code
    End Function

    Public Shared Function SameRemote(left As String, right As String) As Boolean
        ' Nothing is treated as "", and trailing backslashes and letter case are ignored. So
        ' "\\SRV\a\" equals "\\srv\a".
        Return String.Equals(If(left, "").TrimEnd("\"c), If(right, "").TrimEnd("\"c),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Maps a network share to a drive letter.</summary>
    Public Shared Function Map(letter As String, remote As String, user As String, password As String) As Integer
        ' The slot check comes before the remote is validated. A bad letter already returns 87
        ' here, so NormalizeLetter below never yields Nothing.
        Dim existCheck As Integer = ExistingStatus(letter, remote)
        If existCheck <> 0 Then Return existCheck

        ' Only UNC paths starting with a double backslash are accepted.
        If String.IsNullOrWhiteSpace(remote) OrElse Not remote.StartsWith("\\", StringComparison.Ordinal) Then
            Return 87 'ERROR_INVALID_PARAMETER
        End If

        Dim resource As New NetResource
        resource.ResourceType = 1 'RESOURCETYPE_DISK
        resource.LocalName = NormalizeLetter(letter)
        resource.RemoteName = remote
        ' An empty password and a blank user are passed as null, so the provider falls back to its
        ' default credentials. Flags 0 asks for no persistent mapping.
        Return AddConnection(resource, If(String.IsNullOrEmpty(password), Nothing, password),
                             If(String.IsNullOrWhiteSpace(user), Nothing, user), 0)
    End Function

    ''' <summary>Disconnects a drive letter without any Shell-out.</summary>
    Public Shared Function Disconnect(letter As String, Optional force As Boolean = False) As Integer
        letter = NormalizeLetter(letter)
        If letter Is Nothing Then Return 87
        ' Flags 0 leaves the stored profile untouched. force decides whether open files block the
        ' disconnect.
        Return CancelConnection(letter, 0, force)
    End Function

#End Region

#Region "Reachability checks"

    Private Shared Function NormalizeLetter(letter As String) As String
        ' Example: " z:\ " trims to "z:", then to "z", then uppercases to "Z".
        Dim value As String = If(letter, "").Trim().TrimEnd("\"c, ":"c).ToUpperInvariant()
        If value.Length <> 1 OrElse value(0) < "A"c OrElse value(0) > "Z"c Then Return Nothing
        Return value & ":"
    End Function

    ''' <summary>Raw TCP probe against the SMB port 445, with a hard timeout.</summary>
    Public Shared Async Function CanReachSmbAsync(host As String, timeoutMs As Integer,
                                                  token As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of Boolean)
        token.ThrowIfCancellationRequested()
        If String.IsNullOrWhiteSpace(host) Then Return False
        Using client As New TcpClient()
            Try
                Dim connection = client.ConnectAsync(host, 445)
                ' This continuation reads the exception, so a connect that faults after the
                ' timeout has won the race is still observed.
                connection.ContinueWith(Sub(t)
                                            Dim observed = t.Exception
                                        End Sub, System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted)
                Dim timeout = System.Threading.Tasks.Task.Delay(timeoutMs, token)
                ' The connect races the delay. If the token is cancelled, the delay ends first and
                ' the next line throws.
                Dim finished = Await System.Threading.Tasks.Task.WhenAny(connection, timeout)
                token.ThrowIfCancellationRequested()
                ' When the timeout wins, Using disposes the client, which ends the pending
                ' connect.
                If Not ReferenceEquals(finished, connection) Then Return False
                ' Awaiting a faulted connect rethrows its SocketException, which the handler below
                ' turns into False.
                Await connection
                Return client.Connected
            Catch ex As SocketException
                Return False
            Catch ex As IOException
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Waits until a VPN gateway answers ICMP, bounded by an overall timeout.</summary>
    Public Shared Async Function WaitForVpnAddressAsync(address As String, seconds As Integer,
                                                        pauseMs As Integer,
                                                        token As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of Boolean)
        Dim watch = System.Diagnostics.Stopwatch.StartNew()
        Using ping As New Ping()
            Do
                token.ThrowIfCancellationRequested()
                ' Multiplying by 1000L avoids Integer overflow. For example, seconds=30 with 29500
                ' ms elapsed leaves 500, so that ping waits at most 500 ms.
                Dim remaining As Integer = CInt(Math.Max(0L, seconds * 1000L - watch.ElapsedMilliseconds))
                If remaining = 0 Then Return False

                ' A PingException, for example from an unresolvable name, is swallowed so the loop
                ' simply tries again.
                Try
                    Dim reply As PingReply = Await ping.SendPingAsync(address, Math.Min(1200, remaining))
                    token.ThrowIfCancellationRequested()
                    If reply.Status = IPStatus.Success Then Return True
                Catch ex As PingException
                End Try

                ' The remaining time is recomputed after the ping, so the pause never pushes past
                ' the overall budget.
                remaining = CInt(Math.Max(0L, seconds * 1000L - watch.ElapsedMilliseconds))
                If remaining = 0 Then Return False
                ' Passing the token makes cancellation during the pause throw instead of returning
                ' False.
                Await System.Threading.Tasks.Task.Delay(Math.Min(pauseMs, remaining), token)
            Loop
        End Using
    End Function

    ''' <summary>Waits until a host is reachable via SMB on the moderate 'seconds' timeout.</summary>
    Public Shared Async Function WaitForSmbAsync(host As String, seconds As Integer,
                                                 pauseMs As Integer,
                                                 token As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of Boolean)
        Dim watch = System.Diagnostics.Stopwatch.StartNew()
        Do
            token.ThrowIfCancellationRequested()
            Dim remaining As Integer = CInt(Math.Max(0L, seconds * 1000L - watch.ElapsedMilliseconds))
            If remaining = 0 Then Return False

            ' Each probe is capped at 1200 ms or at whatever time is left, whichever is smaller.
            If Await CanReachSmbAsync(host, Math.Min(1200, remaining), token) Then Return True

            remaining = CInt(Math.Max(0L, seconds * 1000L - watch.ElapsedMilliseconds))
            If remaining = 0 Then Return False
            Await System.Threading.Tasks.Task.Delay(Math.Min(pauseMs, remaining), token)
        Loop
    End Function

#End Region

End Class
