' The profile jobs through DriveProfiles, with the Windows host's patches installed.
Public Class ProfileTests

    Shared Sub New()
        WindowsHost.Patches.Install()
    End Sub

    <Fact>
    Public Sub StartLoadsEmptyProfiles()
        Dim profiles As New DriveProfiles(True)
        Assert.Empty(profiles.LoadEntries())
    End Sub

End Class
