' Computes the MD5 digest of a file's contents and returns it as an uppercase hexadecimal string
' with two characters per byte.
Imports System.Security.Cryptography
Imports System.IO

Public Class MD5Hash

    Public Shared Function MD5FileHash(ByVal sFile As String) As String

        Dim oMD5 As New MD5CryptoServiceProvider
        Dim bytHash() As Byte, i As Integer
        Dim sHex As String, sResult As String = ""
        Using fs As System.IO.FileStream = New System.IO.FileStream(sFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192)
            oMD5.ComputeHash(fs)
        End Using
        bytHash = oMD5.Hash
        For i = 0 To bytHash.Length - 1
            sHex = Hex(bytHash(i))
            ' Hex drops leading zeros, so a byte of 10 gives "A", which is padded here to "0A".
            If Len(sHex) = 1 Then sHex = "0" & sHex
            sResult = sResult & sHex
        Next i
        Return sResult
    End Function

End Class
