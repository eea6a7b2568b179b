Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Stores drive passwords so they can be read back (DPAPI with a prefix, or older AES formats) and
''' program passwords as salted PBKDF2 hashes, while older stored values stay readable so they can
''' be migrated.
''' </summary>
Public NotInheritable Class PasswordSecurity
    ''' <summary>
    ''' Used only for new hashes; VerifyProgram reads the count stored in each hash, so changing
    ''' this leaves existing hashes valid as long as it stays within 100000 to 1000000.
    ''' </summary>
    Private Const Iterations As Integer = 210000
    ''' <summary>
    ''' Fixed salts used only by ReadLegacy; changing either one makes existing legacy values
    ''' impossible to decrypt.
    ''' </summary>
    Private Shared ReadOnly ProgramSalt() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private Shared ReadOnly DriveSalt() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Empty input gives an empty string; otherwise the result is "DPAPI1|" plus Base64 for the
    ''' current user, or "DPAPI-M1|" when any account on this machine must be able to read it.
    ''' </summary>
    Public Shared Function ProtectDrive(password As String, Optional sharedForMachine As Boolean = False) As String
        If String.IsNullOrEmpty(password) Then Return String.Empty

        Dim plain() As Byte = Encoding.UTF8.GetBytes(password)
        Try
            Dim scope = If(sharedForMachine, DataProtectionScope.LocalMachine,
                           DataProtectionScope.CurrentUser)
            Return If(sharedForMachine, "DPAPI-M1|", "DPAPI1|") &
                   Convert.ToBase64String(ProtectedData.Protect(plain, Nothing, scope))
        Finally
            ' Clears the plaintext bytes even if Protect throws.
            Array.Clear(plain, 0, plain.Length)
        End Try
    End Function

    ''' <summary>
    ''' Picks the format by prefix: DPAPI, then the four-part "AW|" form, and anything else as
    ''' legacy Base64 ciphertext; errors are not caught here.
    ''' </summary>
    Public Shared Function UnprotectDrive(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        If value.StartsWith("DPAPI1|", StringComparison.Ordinal) OrElse value.StartsWith("DPAPI-M1|", StringComparison.Ordinal) Then
            Dim machineScope = value.StartsWith("DPAPI-M1|", StringComparison.Ordinal)
            ' 9 and 7 are the lengths of "DPAPI-M1|" and "DPAPI1|".
            Dim payload = Convert.FromBase64String(value.Substring(If(machineScope, 9, 7)))
            ' Throws CryptographicException when the value was protected for another user or
            ' machine.
            Dim plain = ProtectedData.Unprotect(payload, Nothing, If(machineScope, DataProtectionScope.LocalMachine, DataProtectionScope.CurrentUser))
            Try
                Return Encoding.UTF8.GetString(plain)
            Finally
                Array.Clear(plain, 0, plain.Length)
            End Try
        End If

        If value.StartsWith("AW|", StringComparison.Ordinal) Then
            ' Expected layout is AW|salt|iv|ciphertext; the key comes from the machine name, so
            ' renaming the computer makes these values unreadable.
            Dim parts = value.Split("|"c)
            If parts.Length <> 4 Then Throw New CryptographicException(LanguageManager.T("PASSWORD_INVALID_FORMAT"))
            ' Bereits vorhandene Maschinenpasswörter bleiben über PBKDF2/AES
            ' lesbar; neue Einträge verwenden DPAPI.
            Dim salt = Convert.FromBase64String(parts(1))
            Dim iv = Convert.FromBase64String(parts(2))
            Using pbkdf2 As New Rfc2898DeriveBytes(Environment.MachineName, salt, 100000, HashAlgorithmName.SHA256)
                Return DecryptAes(parts(3), pbkdf2.GetBytes(32), iv)
            End Using
        End If
        Return ReadLegacy(value, DriveSalt)
    End Function

    ''' <summary>
    ''' Key and IV both come from the machine name and a fixed salt with the default Rfc2898
    ''' settings; successive GetBytes calls continue one stream, so the order of key before IV must
    ''' stay.
    ''' </summary>
    Private Shared Function ReadLegacy(value As String, salt As Byte()) As String
        Using pbkdf2 As New Rfc2898DeriveBytes(Environment.MachineName, salt)
            Dim key = pbkdf2.GetBytes(32), iv = pbkdf2.GetBytes(16)
            Return DecryptAes(value, key, iv)
        End Using
    End Function

    ''' <summary>
    ''' Clears the caller's key array afterwards, so callers pass freshly derived bytes; strict
    ''' UTF-8 decoding throws on invalid bytes instead of returning garbage.
    ''' </summary>
    Private Shared Function DecryptAes(value As String, key As Byte(), iv As Byte()) As String
        Try
            Using aesAlg = Aes.Create()
                aesAlg.Key = key
                aesAlg.IV = iv
                Dim encrypted = Convert.FromBase64String(value)
                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor()
                    Dim plain = decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length)

                    Try
                        Return New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True).GetString(plain)
                    Finally
                        Array.Clear(plain, 0, plain.Length)
                    End Try

                End Using
            End Using
        Finally
            Array.Clear(key, 0, key.Length)
        End Try
    End Function

    ''' <summary>
    ''' Whitespace-only input throws; a new random 16-byte salt per call gives different output for
    ''' the same password, for example "PBKDF2-SHA256|210000|&lt;salt&gt;|&lt;hash&gt;".
    ''' </summary>
    Public Shared Function HashProgram(password As String) As String
        If String.IsNullOrWhiteSpace(password) Then Throw New ArgumentException(LanguageManager.T("PASSWORD_EMPTY"))

        Dim salt(15) As Byte
        Using randomGenerator = RandomNumberGenerator.Create()
            randomGenerator.GetBytes(salt)
        End Using

        Using pbkdf As New Rfc2898DeriveBytes(password, salt, Iterations, HashAlgorithmName.SHA256)
            ' Invariant culture keeps the count in a form that Integer.TryParse in VerifyProgram
            ' can read back.
            Return String.Join("|", "PBKDF2-SHA256", Iterations.ToString(System.Globalization.CultureInfo.InvariantCulture), Convert.ToBase64String(salt), Convert.ToBase64String(pbkdf.GetBytes(32)))
        End Using
    End Function

    Public Shared Function IsProgramHash(value As String) As Boolean
        Return value IsNot Nothing AndAlso value.StartsWith("PBKDF2-SHA256|", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Empty or already hashed values come back unchanged; legacy values are decrypted and then
    ''' hashed, and decryption errors reach the caller.
    ''' </summary>
    Public Shared Function MigrateProgram(value As String) As String
        If String.IsNullOrEmpty(value) OrElse IsProgramHash(value) Then Return value
        Return HashProgram(ReadLegacy(value, ProgramSalt))
    End Function

    Public Shared Function VerifyProgram(password As String, stored As String) As Boolean
        If String.IsNullOrEmpty(password) OrElse String.IsNullOrEmpty(stored) Then Return False
        Try
            ' Legacy values are decrypted and compared as plaintext.
            If Not IsProgramHash(stored) Then Return ConstantEquals(Encoding.UTF8.GetBytes(password), Encoding.UTF8.GetBytes(ReadLegacy(stored, ProgramSalt)))
            Dim parts = stored.Split("|"c)
            If parts.Length <> 4 Then Return False
            Dim workFactor As Integer
            If Not Integer.TryParse(parts(1), workFactor) OrElse workFactor < 100000 OrElse workFactor > 1000000 Then Return False
            Dim salt = Convert.FromBase64String(parts(2)), expected = Convert.FromBase64String(parts(3))
            ' These sizes match what HashProgram writes: a 16-byte salt and a 32-byte hash.
            If salt.Length <> 16 OrElse expected.Length <> 32 Then Return False
            Using pbkdf As New Rfc2898DeriveBytes(password, salt, workFactor, HashAlgorithmName.SHA256)
                Return ConstantEquals(pbkdf.GetBytes(32), expected)
            End Using
        Catch ex As FormatException
            Return False
        Catch ex As CryptographicException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks every byte instead of stopping at the first mismatch; different lengths, e.g. 3 and
    ''' 4, already set diff to 7, so the result is False.
    ''' </summary>
    Private Shared Function ConstantEquals(left As Byte(), right As Byte()) As Boolean
        Dim diff = left.Length Xor right.Length
        For i = 0 To Math.Min(left.Length, right.Length) - 1
            diff = diff Or (left(i) Xor right(i))
        Next
        Return diff = 0
    End Function
End Class
