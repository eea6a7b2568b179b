' Computes the MD5 digest of a file and returns it as uppercase hex. The file is opened read-only
' with shared read access, hashed, and closed even if hashing throws.
Imports System.IO
Imports System.Security.Cryptography

Public Class MD5Hash
    Public Shared Function MD5FileHash(ByVal sFile As String) As String
        Dim md5Provider As New MD5CryptoServiceProvider
        Dim sfStream As FileStream
        Dim bsHash As Byte()
        Dim sHash = ""
        Dim bsSingleHash As String
        Dim lLoop As Integer

        'Get a file for which to generate a MD5 hash.
        sfStream = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)

        '
        'Generate MD5 hash bytes for a given file.
        Try
            md5Provider.ComputeHash(sfStream)
        Finally
            sfStream.Close()
        End Try

        bsHash = md5Provider.Hash
        For lLoop = 0 To bsHash.Length - 1
            bsSingleHash = Hex(bsHash(lLoop))
            ' Hex drops leading zeros, so a byte of 10 gives "A", which is padded to "0A" to keep
            ' the result at 32 characters.
            If Len(bsSingleHash) = 1 Then
                bsSingleHash = "0" & bsSingleHash
            End If
            sHash = sHash & bsSingleHash
        Next
        Return sHash
    End Function
End Class
