' Stand-in for NTFS access control (Directory/File.GetAccessControl and SetAccessControl are not
' supported under Mono): the security descriptor is kept with the file or folder in the extended
' attribute user.ntsd, so it moves with File.Move and File.Replace. One that has none is made from
' its owner (root as Administrators) and its Unix mode.
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Mono.Unix
Imports Mono.Unix.Native

Public NotInheritable Class SecurityDescriptors

    Private Const AttributeName As String = "user.ntsd"

    Public Shared Function GetDirectoryPrefix(path As String, ByRef __result As DirectorySecurity) As Boolean
        __result = Read(Of DirectorySecurity)(path)
        Return False
    End Function

    Public Shared Function GetFilePrefix(path As String, ByRef __result As FileSecurity) As Boolean
        __result = Read(Of FileSecurity)(path)
        Return False
    End Function

    ''' <summary>Only root and the owner may change a descriptor, as only they may chmod.</summary>
    Public Shared Function SetPrefix(path As String, <HarmonyLib.HarmonyArgument(1)> security As FileSystemSecurity) As Boolean
        Dim info = UnixFileSystemInfo.GetFileSystemEntry(path)
        If Not info.Exists Then Throw New FileNotFoundException(path)
        Dim uid = Syscall.getuid()
        If uid <> 0 AndAlso info.OwnerUserId <> uid Then Throw New UnauthorizedAccessException(path)
        Dim binary = security.GetSecurityDescriptorBinaryForm()
        If Syscall.setxattr(path, AttributeName, binary, XattrFlags.XATTR_AUTO) <> 0 Then
            Throw New UnauthorizedAccessException(path & ": " & Stdlib.GetLastError().ToString())
        End If
        Return False
    End Function

    Private Shared Function Read(Of T As {FileSystemSecurity, New})(path As String) As T
        Dim info = UnixFileSystemInfo.GetFileSystemEntry(path)
        If Not info.Exists Then Throw New FileNotFoundException(path)
        Dim result As New T()
        Dim binary(65535) As Byte
        Dim length = Syscall.getxattr(path, AttributeName, binary, CULng(binary.Length))
        If length > 0 Then
            ReDim Preserve binary(CInt(length) - 1)
            result.SetSecurityDescriptorBinaryForm(binary)
            Return result
        End If
        ' No descriptor kept: the owner, the group (as Users) and the others (as Authenticated
        ' Users) get the rights their mode bits give, SYSTEM full control.
        Dim owner = If(info.OwnerUserId = 0, New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing), Accounts.UserSid(info.OwnerUserId))
        result.SetOwner(owner)
        Dim mode = CInt(info.FileAccessPermissions)
        Dim inherit = If(info.IsDirectory, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, InheritanceFlags.None)
        Dim grant = Sub(sid As SecurityIdentifier, bits As Integer)
                        Dim rights As FileSystemRights = 0
                        If (bits And 4) <> 0 Then rights = rights Or FileSystemRights.ReadAndExecute
                        If (bits And 2) <> 0 Then rights = rights Or FileSystemRights.Modify
                        If rights <> 0 Then result.AddAccessRule(New FileSystemAccessRule(sid, rights, inherit, PropagationFlags.None, AccessControlType.Allow))
                    End Sub
        result.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing), FileSystemRights.FullControl, inherit, PropagationFlags.None, AccessControlType.Allow))
        grant(owner, (mode >> 6) And 7)
        grant(If(info.OwnerGroupId = 0, New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing), New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)), (mode >> 3) And 7)
        grant(New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing), mode And 7)
        Return result
    End Function

End Class
