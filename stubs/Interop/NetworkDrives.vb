' Stand-in for the Windows network redirector (mpr.dll): there is none under Mono.
' It keeps each user's mapped drives (letter, remote path, user name, drive name) in a file,
' so a later run and a disconnect see them, and answers with the error codes Windows gives.
' The Windows host redirects NetworkDriveService's WNet calls here; Shell32 reads the names.
Imports System.IO
Imports System.Text

Namespace WindowsStubs

    Public NotInheritable Class NetworkDrives

        Public Class Mapping
            Public Letter As String
            Public Remote As String
            Public User As String
            Public Name As String
        End Class

        Private Shared ReadOnly Gate As New Object()

        ''' <summary>The file that holds this user's mappings.</summary>
        Public Shared Property StoreFile As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WindowsHost", "network-drives.txt")

        Public Shared Function Load() As List(Of Mapping)
            SyncLock Gate
                Dim list As New List(Of Mapping)
                If Not File.Exists(StoreFile) Then Return list
                For Each line In File.ReadAllLines(StoreFile, Encoding.UTF8)
                    Dim parts = line.Split(ControlChars.Tab)
                    If parts.Length = 4 Then list.Add(New Mapping With {.Letter = parts(0), .Remote = parts(1), .User = parts(2), .Name = parts(3)})
                Next
                Return list
            End SyncLock
        End Function

        Private Shared Sub Save(list As List(Of Mapping))
            Directory.CreateDirectory(Path.GetDirectoryName(StoreFile))
            File.WriteAllLines(StoreFile, list.Select(Function(m) String.Join(ControlChars.Tab, m.Letter, m.Remote, If(m.User, ""), If(m.Name, ""))), Encoding.UTF8)
        End Sub

        ''' <summary>"x:" gives "X:"; anything that is not one letter and a colon gives Nothing.</summary>
        Public Shared Function DeviceName(local As String) As String
            If local Is Nothing OrElse local.Length <> 2 OrElse local(1) <> ":"c OrElse Not Char.IsLetter(local(0)) Then Return Nothing
            Return local.ToUpperInvariant()
        End Function

        Public Shared Function Find(local As String) As Mapping
            Dim device = DeviceName(local)
            Return Load().FirstOrDefault(Function(m) m.Letter = device)
        End Function

        ''' <summary>WNetGetConnectionW.</summary>
        Public Shared Function GetConnection(local As String, remote As StringBuilder, ByRef length As Integer) As Integer
            If DeviceName(local) Is Nothing Then Return 1200 'ERROR_BAD_DEVICE
            If remote Is Nothing Then Return 87 'ERROR_INVALID_PARAMETER
            Dim found = Find(local)
            If found Is Nothing Then Return 2250 'ERROR_NOT_CONNECTED
            If length < found.Remote.Length + 1 Then
                length = found.Remote.Length + 1
                Return 234 'ERROR_MORE_DATA
            End If
            remote.Clear().Append(found.Remote)
            Return 0
        End Function

        ''' <summary>WNetAddConnection2W for a disk resource.</summary>
        Public Shared Function AddConnection(local As String, remote As String, user As String) As Integer
            Dim device = DeviceName(local)
            If device Is Nothing Then Return 1200 'ERROR_BAD_DEVICE
            If remote Is Nothing OrElse Not remote.StartsWith("\\") OrElse remote.Substring(2).Split("\"c).Length < 2 Then Return 67 'ERROR_BAD_NET_NAME
            SyncLock Gate
                Dim list = Load()
                If list.Any(Function(m) m.Letter = device) Then Return 85 'ERROR_ALREADY_ASSIGNED
                list.Add(New Mapping With {.Letter = device, .Remote = remote, .User = user, .Name = ""})
                Save(list)
            End SyncLock
            Return 0
        End Function

        ''' <summary>WNetCancelConnection2W.</summary>
        Public Shared Function CancelConnection(local As String) As Integer
            Dim device = DeviceName(local)
            If device Is Nothing Then Return 2250
            SyncLock Gate
                Dim list = Load()
                If list.RemoveAll(Function(m) m.Letter = device) = 0 Then Return 2250
                Save(list)
            End SyncLock
            Return 0
        End Function

        ''' <summary>Stores the name Explorer shows for a mapped drive.</summary>
        Public Shared Sub SetName(local As String, name As String)
            Dim device = DeviceName(local)
            SyncLock Gate
                Dim list = Load()
                Dim found = list.FirstOrDefault(Function(m) m.Letter = device)
                If found Is Nothing Then Throw New FileNotFoundException(local)
                found.Name = name.Replace(ControlChars.Tab, " "c)
                Save(list)
            End SyncLock
        End Sub

    End Class

End Namespace
