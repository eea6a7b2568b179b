' Rules the jobs rest on, through the program's own classes.
Public Class PasswordSecurityTests

    ''' <summary>
    ''' Hashing then verifying must accept only the exact original password.
    ''' </summary>
    <Fact>
    Public Sub HashThenVerifyAcceptsOnlyTheSamePassword()
        Dim hash = PasswordSecurity.HashProgram("Geheim#2024")
        Assert.True(PasswordSecurity.IsProgramHash(hash))
        Assert.True(PasswordSecurity.VerifyProgram("Geheim#2024", hash))
        ' The password differs from the original only in the case of its first letter, and that
        ' alone must fail verification.
        Assert.False(PasswordSecurity.VerifyProgram("geheim#2024", hash))
        ' An empty password must not match a real hash.
        Assert.False(PasswordSecurity.VerifyProgram("", hash))
    End Sub

    <Fact>
    Public Sub MalformedOrWeakStoredHashIsRefused()
        ' A program hash splits into four "|"-separated fields, and each case below spoils one of
        ' them.
        Dim parts = PasswordSecurity.HashProgram("Geheim#2024").Split("|"c)
        ' A hash with its last field dropped has only three fields and must be refused.
        Assert.False(PasswordSecurity.VerifyProgram("Geheim#2024", String.Join("|", parts(0), parts(1), parts(2))))
        ' A hash whose second field is replaced by 1000 must be refused even though the password
        ' is right.
        Assert.False(PasswordSecurity.VerifyProgram("Geheim#2024", String.Join("|", parts(0), "1000", parts(2), parts(3))))
        ' A third field that is not valid Base64 must lead to a refusal, not an exception.
        Assert.False(PasswordSecurity.VerifyProgram("Geheim#2024", String.Join("|", parts(0), parts(1), "kein-base64", parts(3))))
    End Sub

    <Fact>
    Public Sub DrivePasswordRoundTripsAndKeepsItsScope()
        ' False gives the "DPAPI1|" prefix and True gives "DPAPI-M1|", so the prefix records which
        ' scope protected the value.
        Dim personal = PasswordSecurity.ProtectDrive("s3cret", False)
        Assert.StartsWith("DPAPI1|", personal)
        Assert.Equal("s3cret", PasswordSecurity.UnprotectDrive(personal))
        Assert.StartsWith("DPAPI-M1|", PasswordSecurity.ProtectDrive("s3cret", True))
        ' An empty password comes back empty instead of being wrapped in a prefix.
        Assert.Equal("", PasswordSecurity.ProtectDrive("", False))
    End Sub

End Class

Public Class ChecksumAndPathTests

    <Fact>
    Public Sub Crc32MatchesTheStandardCheckValue()
        ' "123456789" is the standard CRC-32 check input, and "CBF43926" is its known result.
        Assert.Equal("CBF43926", CRC32_AW.ComputeHexFromString("123456789"))
        ' An empty input leaves the checksum at zero.
        Assert.Equal(0UI, CRC32_AW.Compute(New Byte() {}))
        Using stream As New MemoryStream(Text.Encoding.ASCII.GetBytes("123456789"))
            ' The stream overload must give the same value as the string path.
            Assert.Equal(&HCBF43926UI, CRC32_AW.Compute(stream))
        End Using
    End Sub

    ''' <summary>
    ''' A UNC path needs a non-empty server and a share, so "\\\share" fails because its server part
    ''' is empty.
    ''' </summary>
    <Theory>
    <InlineData("\\server\share", True)>
    <InlineData("\\server\share\folder", True)>
    <InlineData("\\server", False)>
    <InlineData("\\\share", False)>
    <InlineData("C:\share", False)>
    <InlineData("", False)>
    Public Sub UncPathsNeedServerAndShare(value As String, expected As Boolean)
        Assert.Equal(expected, DriveProfiles.IsValidUnc(value))
    End Sub

    <Fact>
    Public Sub SameRemoteIgnoresCaseAndTrailingBackslash()
        Assert.True(NetworkDriveService.SameRemote("\\srv\share\", "\\SRV\Share"))
        ' Nothing and an empty string count as the same remote.
        Assert.True(NetworkDriveService.SameRemote(Nothing, ""))
        Assert.False(NetworkDriveService.SameRemote("\\srv\share", "\\srv\other"))
    End Sub

    <Fact>
    Public Sub MissingLanguageKeyShowsMarked()
        ' A missing key comes back wrapped in exclamation marks, so gaps in a language file show
        ' on screen.
        Assert.Equal("!KEIN_SOLCHER_SCHLUESSEL!", LanguageManager.T("KEIN_SOLCHER_SCHLUESSEL"))
    End Sub

End Class
