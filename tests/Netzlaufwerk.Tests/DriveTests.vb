' Mapping, naming and disconnecting drives through NetworkDriveService and frmNetz, with the
' host's redirector stand-in; the SMB probe against a listener on this machine.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The Profiles collection is shared with the import, profile and program tests, so these tests
''' never run alongside those that also use the scratch world and the host's stores.
''' </summary>
<Collection("Profiles")>
Public Class DriveTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with a fresh scratch folder
    ''' and its own empty store of mapped drives.
    ''' </summary>
    Public Sub New()
        Dim scratch = TestWorld.Fresh()
        WindowsStubs.NetworkDrives.StoreFile = Path.Combine(scratch, "network-drives.txt")
    End Sub

    <Fact>
    Public Sub ConnectNamesTheDriveAndDisconnectRemovesIt()
        Using form As New frmNetz()
            Assert.Equal(0, NetworkDriveService.ExistingStatus("Q:", "\\127.0.0.1\share"))
            Assert.Equal(0, form.MapDrive("Q:", "\\127.0.0.1\share", "anna", "geheim"))
            Assert.True(form.RenameMapDrive("Q:", "Daten"))
            Assert.Equal("Daten", WindowsStubs.NetworkDrives.Find("Q:").Name)
            ' A letter without its colon and a path in other case with a trailing separator still
            ' count as the same connection.
            Assert.Equal(NetworkDriveService.AlreadyConnected, NetworkDriveService.ExistingStatus("q", "\\127.0.0.1\SHARE\"))
            ' A letter that is mapped elsewhere is taken.
            Assert.Equal(85, NetworkDriveService.ExistingStatus("Q:", "\\127.0.0.1\other"))
            ' Mapping is refused with the same 85 that the status reports, so the existing mapping
            ' to the other path is never replaced.
            Assert.Equal(85, NetworkDriveService.Map("Q:", "\\127.0.0.1\other", Nothing, Nothing))

            Assert.True(form.UnMapDrive("Q:"))
            Assert.Equal(0, NetworkDriveService.ExistingStatus("Q:", "\\127.0.0.1\share"))
            Assert.False(form.RenameMapDrive("Q:", "Daten"))
            ' Disconnecting a letter that is no longer mapped answers 2250 and does not return 0.
            Assert.Equal(2250, NetworkDriveService.Disconnect("Q:"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoteLongerThanTheFirstBufferIsStillRecognised()
        ' The remote is 606 characters long: 6 for \\srv\ and 600 more.
        Dim remote = "\\srv\" & New String("a"c, 600)
        Assert.Equal(0, NetworkDriveService.Map("R:", remote, Nothing, Nothing))
        Assert.Equal(NetworkDriveService.AlreadyConnected, NetworkDriveService.ExistingStatus("R:", remote))
    End Sub

    <Theory>
    <InlineData("1:", "\\srv\share")>
    <InlineData("QQ", "\\srv\share")>
    <InlineData("Q:", "srv\share")>
    <InlineData("Q:", "")>
    Public Sub BadLetterOrPathIsRefusedBeforeAnyMapping(letter As String, remote As String)
        ' Each case gives 87: a digit as the letter, two letters without a colon, a path without
        ' its leading \\, and an empty path; the emptied store proves nothing was written.
        Assert.Equal(87, NetworkDriveService.Map(letter, remote, Nothing, Nothing))
        Assert.Empty(WindowsStubs.NetworkDrives.Load())
    End Sub

    <Fact>
    Public Sub SmbProbeAnswersForAnOpenPortAndNotForAClosedOne()
        ' On Linux, binding port 445 needs root because it is below 1024.
        Dim listener As New TcpListener(IPAddress.Loopback, 445)
        listener.Start()
        Try
            Assert.True(NetworkDriveService.CanReachSmbAsync("127.0.0.1", 1200, CancellationToken.None).Result)
        Finally
            listener.Stop()
        End Try
        ' After Stop the same probe answers False, and so does waiting, while nothing listens.
        Assert.False(NetworkDriveService.CanReachSmbAsync("127.0.0.1", 1200, CancellationToken.None).Result)
        Assert.False(NetworkDriveService.WaitForSmbAsync("127.0.0.1", 1, 300, CancellationToken.None).Result)
    End Sub

    <Fact>
    Public Sub CancelledWaitThrowsInsteadOfAnswering()
        Using cancel As New CancellationTokenSource()
            ' The token is cancelled before the call, so the wait must throw; ThrowsAny also
            ' accepts subclasses such as TaskCanceledException.
            cancel.Cancel()
            Assert.ThrowsAny(Of OperationCanceledException)(Sub() NetworkDriveService.WaitForSmbAsync("127.0.0.1", 5, 300, cancel.Token).GetAwaiter().GetResult())
        End Using
    End Sub

End Class
