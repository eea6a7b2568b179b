' Stand-in for mpr.dll (the Windows Multiple Provider Router): the WNet calls of the program, in
' the shape of its own declarations, answered by the redirector stand-in WindowsStubs.NetworkDrives.
Imports WindowsStubs

Public NotInheritable Class Mpr

    Public Shared Function WNetGetConnection(local As String, remote As StringBuilder, ByRef length As Integer) As Integer
        Return NetworkDrives.GetConnection(local, remote, length)
    End Function

    ''' <summary>T is the program's NETRESOURCE structure; LocalName and RemoteName are read from it.</summary>
    Public Shared Function WNetAddConnection2(Of T)(ByRef resource As T, password As String, user As String, flags As Integer) As Integer
        Dim boxed As Object = resource
        Dim field = Function(name As String) CStr(GetType(T).GetField(name).GetValue(boxed))
        Return NetworkDrives.AddConnection(field("LocalName"), field("RemoteName"), user)
    End Function

    Public Shared Function WNetCancelConnection2(local As String, flags As Integer, force As Boolean) As Integer
        Return NetworkDrives.CancelConnection(local)
    End Function

End Class
