' Reads and writes INI values through the Win32 profile functions, staging writes in a per-thread
' transaction. BeginUpdate snapshots the target file and copies it to a temporary Unicode file.
' While the transaction is open, WriteValue edits only that copy and ReadValue reads from it for
' the same file. Complete flushes the copy, checks that the original is byte-for-byte unchanged,
' and swaps the copy in. Dispose clears the thread's transaction and deletes any leftover copy. A
' WriteValue without an open transaction wraps itself in one.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text

''' <summary>
''' Kleine Kapsel um die Win32-INI-Funktionen.
''' </summary>
Public NotInheritable Class SettingsStore
    ''' <summary>
    ''' Offene Transaktion des aktuellen Threads. Ein anderer Prozess könnte noch zwischen Prüfung
    ''' und Freigabe schreiben. Lesen, Schreiben und Replace laufen deshalb auf derselben
    ''' Kopie weiter und prüfen die Originaldatei erst direkt vor der Freigabe.
    ''' </summary>
    <ThreadStatic>
    Private Shared current As Transaction

    ''' <summary>
    ''' Returns the count of characters copied, without the terminator. On truncation it reports
    ''' buffer size minus one, which ReadValue uses to reject values that are too long.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileStringW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function ReadNative(section As String, key As String, fallback As String,
        result As StringBuilder, size As Integer, path As String) As Integer
    End Function

    ''' <summary>
    ''' Called with section, key and value all Nothing, this flushes the cached copy of the file to
    ''' disk, as Complete does.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileStringW", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function WriteNative(section As String, key As String, value As String,
        path As String) As Boolean
    End Function

    Public Shared Function ReadValue(section As String, key As String, fallback As String,
        result As StringBuilder, path As String) As Integer
        Dim value As New StringBuilder(65536)

        ' Normalised so that relative and absolute spellings of one file both match the
        ' transaction path.
        Dim effectivePath As String = System.IO.Path.GetFullPath(path)
        ' Inside an open transaction, reads of the same file go to the staged copy, so values
        ' written earlier in the transaction are visible. Other files, and the file itself once the
        ' transaction is complete, are read directly.
        If current IsNot Nothing AndAlso Not current.IsCompleted AndAlso
           current.Path.Equals(effectivePath, StringComparison.OrdinalIgnoreCase) Then
            effectivePath = current.StagedPath
        End If

        Dim length As Integer = ReadNative(section, key, fallback, value, value.Capacity, effectivePath)
        ' A truncated read returns capacity minus one (65535 here), or minus two when section or
        ' key is Nothing. Either case throws instead of handing back a cut-off value.
        If length >= value.Capacity - 2 Then
            Throw New IO.InvalidDataException(LanguageManager.TF("SETTINGS_VALUE_LONG", key))
        End If

        ' The caller's builder is overwritten, not appended to.
        result.Clear()
        result.Append(value.ToString())
        Return length
    End Function

    Public Shared Function WriteValue(section As String, key As String, value As String,
        path As String) As Integer
        Dim effectivePath As String = System.IO.Path.GetFullPath(path)
        If current IsNot Nothing Then
            ' A completed transaction stays current until Dispose, so writes between Complete and
            ' Dispose are refused instead of going to a copy that has already been moved away.
            If current.IsCompleted Then
                Throw New InvalidOperationException(LanguageManager.T("SETTINGS_COMPLETED"))
            End If
            ' One transaction covers exactly one file.
            If Not current.Path.Equals(effectivePath, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException(LanguageManager.T("SETTINGS_OTHER_FILE"))
            End If

            If Not WriteNative(section, key, value, current.StagedPath) Then
                Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), LanguageManager.T("SETTINGS_SAVE_FAILED"))
            End If
            Return 1
        End If

        ' The one-off transaction makes the recursive call take the branch above. Using disposes
        ' it even if Complete throws, so the staged copy is deleted.
        Using update = BeginUpdate(effectivePath)
            WriteValue(section, key, value, effectivePath)
            update.Complete()
        End Using

        Return 1
    End Function

    Public Shared Function BeginUpdate(path As String) As Transaction
        ' Only one transaction per thread is allowed. Dispose is the only thing that clears
        ' current, so the previous transaction must be disposed, not just completed.
        If current IsNot Nothing Then
            Throw New InvalidOperationException(LanguageManager.T("SETTINGS_NESTED"))
        End If

        current = New Transaction(IO.Path.GetFullPath(path))
        Return current
    End Function

    Public NotInheritable Class Transaction
        Implements IDisposable

        Private disposed As Boolean
        Private completed As Boolean
        ''' <summary>
        ''' Bytes of the file when the transaction began, or Nothing if it did not exist. Complete
        ''' compares against this to detect outside changes.
        ''' </summary>
        Private ReadOnly original() As Byte

        Public ReadOnly Property Path As String
        Friend ReadOnly Property StagedPath As String
        Friend ReadOnly Property IsCompleted As Boolean
            Get
                Return completed
            End Get
        End Property

        Friend Sub New(filePath As String)
            Path = filePath
            ' A random name keeps concurrent transactions on the same file from sharing a copy.
            StagedPath = filePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            original = If(IO.File.Exists(Path), IO.File.ReadAllBytes(Path), Nothing)

            Dim text As String = String.Empty
            If original IsNot Nothing Then
                Try
                    ' The strict UTF-8 decoder throws on invalid bytes, which sends non-UTF-8
                    ' files to the fallback. A byte order mark, if present, picks the encoding
                    ' instead.
                    Using reader As New IO.StreamReader(New IO.MemoryStream(original),
                                                        New UTF8Encoding(False, True), True)
                        text = reader.ReadToEnd()
                    End Using
                Catch ex As DecoderFallbackException
                    ' Legacy-ANSI-Dateien werden mit der Systemcodepage gelesen; die Kopie ist immer Unicode.
                    text = Encoding.Default.GetString(original)
                End Try
            End If
            ' Written as UTF-16 with a byte order mark. A missing file yields an empty staged
            ' copy.
            IO.File.WriteAllText(StagedPath, text, Encoding.Unicode)
        End Sub

        ''' <summary>
        ''' Vollzugriff nur für Administratoren und SYSTEM, angemeldete Benutzer dürfen nur lesen:
        ''' die Datei vertraut der Anwendung Verbindungen an, ein gewöhnlicher Prozess mit
        ''' Schreibrecht an ihr wäre eine Privilegieneskalation.
        ''' </summary>
        Public Sub RestrictSharedWrites()
            ' Must run before Complete, since it secures the staged copy that Complete moves into
            ' place.
            If disposed OrElse completed Then
                Throw New InvalidOperationException(LanguageManager.T("SETTINGS_TRANSACTION_ENDED"))
            End If

            Using identity = WindowsIdentity.GetCurrent()
                Dim principal As New WindowsPrincipal(identity)
                If Not principal.IsInRole(WindowsBuiltInRole.Administrator) Then
                    Throw New UnauthorizedAccessException(LanguageManager.T("ADMIN_REQUIRED"))
                End If
            End Using

            Dim security As New FileSecurity()
            Dim administrators As New SecurityIdentifier(
                WellKnownSidType.BuiltinAdministratorsSid, Nothing)
            security.SetOwner(administrators)
            ' Inherited rules are dropped and not copied, so the three rules below make up the
            ' whole access list.
            security.SetAccessRuleProtection(True, False)
            security.AddAccessRule(New FileSystemAccessRule(
                administrators, FileSystemRights.FullControl, AccessControlType.Allow))
            security.AddAccessRule(New FileSystemAccessRule(
                New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing),
                FileSystemRights.FullControl, AccessControlType.Allow))
            security.AddAccessRule(New FileSystemAccessRule(
                New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing),
                FileSystemRights.ReadAndExecute, AccessControlType.Allow))
            IO.File.SetAccessControl(StagedPath, security)
        End Sub

        Public Sub Complete()
            If disposed OrElse completed Then
                Throw New InvalidOperationException(LanguageManager.T("SETTINGS_TRANSACTION_ENDED"))
            End If

            ' Flushes first so that all pending profile writes are in the staged file before it is
            ' swapped in.
            WriteNative(Nothing, Nothing, Nothing, StagedPath)

            ' Example: the file was absent at BeginUpdate but exists now. Original is Nothing and
            ' latest is not, so the mismatch throws and Dispose later removes the staged copy.
            Dim latest = If(IO.File.Exists(Path), IO.File.ReadAllBytes(Path), Nothing)
            If ((original Is Nothing) <> (latest Is Nothing)) OrElse
               (original IsNot Nothing AndAlso Not original.SequenceEqual(latest)) Then
                Throw New IO.IOException(LanguageManager.T("SETTINGS_CHANGED"))
            End If

            ' A new file is moved into place. An existing file is replaced, and its previous
            ' content is kept as Path.bak.
            If original Is Nothing Then
                IO.File.Move(StagedPath, Path)
            Else
                IO.File.Replace(StagedPath, Path, Path & ".bak")
            End If
            ' Set only after the swap succeeds, so a Complete that throws leaves the transaction
            ' for Dispose to clean up.
            completed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If disposed Then Return
            disposed = True
            ' Clears only the slot of the thread running Dispose, and only when this is that
            ' thread's transaction.
            If current Is Me Then
                current = Nothing
            End If
            ' After a successful Complete the staged file has been moved, so nothing is deleted
            ' here.
            If IO.File.Exists(StagedPath) Then
                IO.File.Delete(StagedPath)
            End If
        End Sub

    End Class

End Class
