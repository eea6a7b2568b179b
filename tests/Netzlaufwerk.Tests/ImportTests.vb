' Import of an old Settings.ini (8-bit, with its checksum PChk) as shared or personal entries.
<Collection("Profiles")>
Public Class ImportTests

    ''' <summary>
    ''' The initializer runs once per test instance, so each test writes its Settings.ini into its
    ''' own fresh folder.
    ''' </summary>
    Private ReadOnly scratch As String = TestWorld.Fresh()

    ''' <summary>An old-format file with two entries; its checksum is made as the old program made it.</summary>
    Private Function LegacyFile(Optional tamper As Boolean = False) As String
        ' The first entry's letter is lower-case with a trailing backslash and is expected back as
        ' Y:; the ü checks that the 8-bit text is read correctly.
        Dim values As New Dictionary(Of String, String) From {
            {"LW1", "y:\"}, {"Pfad1", "\\srv\büro"}, {"PfadName1", "Büro"}, {"Benutzer1", "anna"}, {"PW1", "ja"},
            {"LW2", "Z:"}, {"Pfad2", "\\srv\lager"}, {"VPN2", "1"}}
        ' The checksum text joins, for slots 1 to 20, the values of LW, Pfad, PfadName, Benutzer,
        ' Passwort and PW in that order, using "" for absent keys; slot 1 gives "y:\" &
        ' "\\srv\büro" & "Büro" & "anna" & "" & "ja". VPN2 is not part of the sum.
        Dim checked As New Text.StringBuilder()
        For slot = 1 To 20
            For Each key In {"LW", "Pfad", "PfadName", "Benutzer", "Passwort", "PW"}
                Dim value As String = Nothing
                checked.Append(If(values.TryGetValue(key & slot, value), value, ""))
            Next
        Next
        ' "300" is the PExit value written under [Setup], so it is part of the checksum as well.
        checked.Append("300")
        Dim lines As New List(Of String) From {"[Setup]", "PExit=300", "PChk=" & CRC32_AW.ComputeHexFromString(checked.ToString() & "Geheim"), "[Netz]"}
        ' Tampering rewrites only Pfad2, after PChk has been computed from the true values, so the
        ' stored checksum no longer fits the file.
        lines.AddRange(values.Select(Function(pair) pair.Key & "=" & If(tamper AndAlso pair.Key = "Pfad2", "\\evil\lager", pair.Value)))
        Dim file = Path.Combine(scratch, "Settings.ini")
        IO.File.WriteAllLines(file, lines, Text.Encoding.GetEncoding(1252))
        ' ACCESSPERMS (0777) lets the unprivileged user under AsNormalUser read the same file.
        Mono.Unix.Native.Syscall.chmod(file, Mono.Unix.Native.FilePermissions.ACCESSPERMS)
        Return file
    End Function

    <Fact>
    Public Sub ImportAsSharedCreatesTheSharedFile()
        Dim profiles As New DriveProfiles(True)
        profiles.ImportLegacy(LegacyFile(), DriveProfileScope.SharedComputer, PasswordSecurity.HashProgram("Start#123"))
        Dim entries = New DriveProfiles(True).LoadEntries()
        Assert.Equal({"Y:", "Z:"}, entries.Select(Function(item) item.Letter))
        Assert.Equal("\\srv\büro", entries(0).RemotePath)
        ' PW1=ja comes back as an entry that asks for the program password.
        Assert.True(entries(0).RequireProgramPassword)
        Assert.True(entries(1).WaitForVpn)
        ' The hash given to the import becomes the shared password, so the plain password it was
        ' made from unlocks the new file.
        Assert.True(profiles.AuthenticateShared("Start#123"))
    End Sub

    <Fact>
    Public Sub ImportAsPersonalWorksForANormalUserOnly()
        Dim file = LegacyFile()
        ' Run as root, a personal import is refused; only the unprivileged user may make one.
        Assert.Throws(Of UnauthorizedAccessException)(Sub() Call New DriveProfiles(True).ImportLegacy(file, DriveProfileScope.Personal, Nothing))
        AsNormalUser(scratch, Sub()
                                  Dim own As New DriveProfiles(True)
                                  own.ImportLegacy(file, DriveProfileScope.Personal, Nothing)
                                  Dim entries = own.LoadEntries()
                                  Assert.Equal(2, entries.Count)
                                  Assert.All(entries, Sub(item) Assert.False(item.RequireProgramPassword))
                                  ' The same letters again: nothing is imported.
                                  Assert.Throws(Of InvalidOperationException)(Sub() own.ImportLegacy(file, DriveProfileScope.Personal, Nothing))
                              End Sub)
    End Sub

    <Fact>
    Public Sub LegacyFileWithAWrongChecksumIsRefused()
        Assert.Throws(Of InvalidDataException)(Sub() Call New DriveProfiles(True).ImportLegacy(LegacyFile(tamper:=True), DriveProfileScope.SharedComputer, PasswordSecurity.HashProgram("Start#123")))
    End Sub

End Class
