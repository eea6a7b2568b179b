' Stand-in for the Shell32 COM type library (Microsoft Shell Controls And Automation): there is
' no COM under Mono. Only what the program calls: Shell.NameSpace, Folder2.Self, FolderItem.Name,
' for drives mapped through the redirector stand-in (WindowsStubs.NetworkDrives).
Namespace Shell32

    Public Class Shell
        ''' <summary>A folder for "X:\" when X: is a mapped network drive, else Nothing.</summary>
        Public Function [NameSpace](vDir As Object) As Folder2
            Dim text = TryCast(vDir, String)
            If text Is Nothing Then Return Nothing
            Dim letter = text.TrimEnd("\"c)
            If WindowsStubs.NetworkDrives.Find(letter) Is Nothing Then Return Nothing
            Return New Folder2(WindowsStubs.NetworkDrives.DeviceName(letter))
        End Function
    End Class

    Public Class Folder2
        Private ReadOnly letter As String
        Friend Sub New(letter As String)
            Me.letter = letter
        End Sub
        Public ReadOnly Property Self As FolderItem
            Get
                Return New FolderItem(letter)
            End Get
        End Property
    End Class

    Public Class FolderItem
        Private ReadOnly letter As String
        Friend Sub New(letter As String)
            Me.letter = letter
        End Sub
        Public WriteOnly Property Name As String
            Set(value As String)
                WindowsStubs.NetworkDrives.SetName(letter, value)
            End Set
        End Property
    End Class

End Namespace
