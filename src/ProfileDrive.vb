''' <summary>
''' Holds one drive mapping (slot, scope, letter, remote path, credentials, options and error
''' state), with an Id derived from slot and scope.
''' </summary>
Public Class ProfileDrive
    Public Property Slot As Integer
    Public Property Scope As DriveProfileScope
    Public Property Letter As String
    Public Property RemotePath As String
    Public Property DisplayName As String
    Public Property UserName As String
    Public Property Password As String
    Public Property WaitForVpn As Boolean
    Public Property RequireProgramPassword As Boolean
    Public Property ErrorText As String
    Public Property PasswordUnreadable As Boolean

    ''' <summary>Eindeutige ID = Slot + Scope-spezifischer Basisoffset</summary>
    Public ReadOnly Property Id As Integer
        Get
            ' Personal slots are offset by 100. Slot 3 in Personal scope gives Id 103, and slot 3
            ' in any other scope gives 3.
            Return Slot + If(Scope = DriveProfileScope.Personal, 100, 0)
        End Get
    End Property
End Class
