' Stand-in for Windows accounts (WindowsIdentity.User and .Groups throw under Mono): a SID per Unix
' user (root is the built-in Administrator), and the groups Users and Authenticated Users for
' everyone (enumerable, as Mono's collection is not), BUILTIN\Administrators for root and for members of sudo or wheel.
Imports System.Security.Principal

Public NotInheritable Class Accounts

    Public Const MachinePrefix As String = "S-1-5-21-1000-1000-1000-"

    ''' <summary>The SID that stands for a Unix user id.</summary>
    Public Shared Function UserSid(uid As Long) As SecurityIdentifier
        Return New SecurityIdentifier(MachinePrefix & If(uid = 0, 500, uid + 1000).ToString())
    End Function

    Public Shared Function UserPrefix(__instance As WindowsIdentity, ByRef __result As SecurityIdentifier) As Boolean
        ' Under Mono the token of an identity is its Unix user id.
        __result = UserSid(__instance.Token.ToInt64())
        Return False
    End Function

    Public Shared Function GroupsPrefix(__instance As WindowsIdentity, ByRef __result As IdentityReferenceCollection) As Boolean
        Dim groups As New IdentityReferenceCollection()
        Dim uid = __instance.Token.ToInt64()
        Dim name = New Mono.Unix.UnixUserInfo(uid).UserName
        Dim admin = uid = 0 OrElse {"sudo", "wheel"}.Any(Function(group) IsMember(name, group))
        If admin Then groups.Add(New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing))
        groups.Add(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing))
        groups.Add(New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing))
        __result = groups
        Return False
    End Function

    ''' <summary>Mono's IdentityReferenceCollection cannot be enumerated; its items can be indexed.</summary>
    Public Shared Function EnumeratorPrefix(__instance As IdentityReferenceCollection, ByRef __result As IEnumerator(Of IdentityReference)) As Boolean
        Dim collection = __instance
        __result = Enumerable.Range(0, collection.Count).Select(Function(index) collection(index)).GetEnumerator()
        Return False
    End Function

    Private Shared Function IsMember(user As String, group As String) As Boolean
        Try
            Dim info As New Mono.Unix.UnixGroupInfo(group)
            Return info.GetMemberNames().Contains(user) OrElse New Mono.Unix.UnixUserInfo(user).GroupId = info.GroupId
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

End Class
