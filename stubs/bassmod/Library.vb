' Stand-in for the BASSMOD music library (bassmod.dll, beside the exe): there is no sound device
' here, so nothing is heard. It answers as the library does: 1 for success, 0 for failure (not
' initialised, already initialised, no music loaded, a module file that cannot be read). The
' Windows host redirects modSound's calls here (a Declare passes its strings ByRef).
Public NotInheritable Class Library

    Private Shared initialized As Boolean
    Private Shared loaded As Boolean

    Public Shared Function BASSMOD_Init(device As Integer, freq As Integer, flags As Integer) As Short
        If initialized Then Return 0
        initialized = True
        Return 1
    End Function

    Public Shared Function BASSMOD_Free() As Short
        If Not initialized Then Return 0
        initialized = False
        loaded = False
        Return 1
    End Function

    Public Shared Function BASSMOD_MusicLoad(mem As Short, ByRef file As String, offset As Integer, length As Integer, flags As Integer) As Short
        If Not initialized Then Return 0
        Try
            loaded = IO.File.ReadAllBytes(file).Length > 0
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            loaded = False
        End Try
        Return If(loaded, 1S, 0S)
    End Function

    Public Shared Function BASSMOD_MusicPlay() As Short
        If Not loaded Then Return 0
        Return 1
    End Function

    Public Shared Function BASSMOD_MusicStop() As Short
        If Not loaded Then Return 0
        Return 1
    End Function

End Class
