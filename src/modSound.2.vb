''' <summary>
''' Plays a music module through bassmod.dll. Sound_Init writes the embedded resource to a temp
''' file, initializes the library, and loads and starts the file. Play, Stop and Toggle act only
''' once a load handle exists, and they keep Sound_AnAus and SoundAktiv in step. Sound_Destroy stops
''' playback, frees the library and deletes the temp file.
''' </summary>
Module modSound
    ' Bass Deklarationen
    Public Declare Function BASSMOD_Init Lib "bassmod.dll" (ByVal device As Integer, ByVal freq As Integer, ByVal flags As Integer) As Short
    Public Declare Function BASSMOD_Free Lib "bassmod.dll" () As Short
    Public Declare Function BASSMOD_MusicLoad Lib "bassmod.dll" (ByVal mem As Short, ByVal pfile As String, ByVal offset As Integer, ByVal length As Integer, ByVal Flags As Integer) As Short
    Public Declare Function BASSMOD_MusicPlay Lib "bassmod.dll" () As Short
    Public Declare Function BASSMOD_MusicStop Lib "bassmod.dll" () As Short

    Public Sound_AnAus As Boolean = False
    Public SoundAktiv As Boolean = False

    Private Sound_Handle As Short = 0
    ''' <summary>
    ''' The name is fixed in the temp folder, so an existing file there is reused rather than
    ''' rewritten.
    ''' </summary>
    Private TempSoundFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "Funky.xm")

    Public Sub Sound_Init()
        If Not (IO.File.Exists(TempSoundFile)) Then
            IO.File.WriteAllBytes(TempSoundFile, My.Resources.funky)
        End If
        ' A zero return signals failure, which is turned into an exception before any load is
        ' tried.
        If BASSMOD_Init(-1, 44100, 0) = 0 Then
            Throw New Exception("BASSMOD_Init fehlgeschlagen!")

        End If

        Sound_Handle = BASSMOD_MusicLoad(0, TempSoundFile, 0, 0, 4)

        ' Zero means loading failed; Sound_Play and Sound_Stop test this handle and otherwise do
        ' nothing.
        If Sound_Handle = 0 Then
            Throw New Exception("Musik konnte nicht geladen werden!")
        End If
        Sound_AnAus = True
        Sound_Play()


    End Sub

    Public Sub Sound_Play()
        If Sound_Handle <> 0 Then
            BASSMOD_MusicPlay()
            Sound_AnAus = True
            SoundAktiv = True

        End If
    End Sub

    Public Sub Sound_Stop()
        If Sound_Handle <> 0 Then
            BASSMOD_MusicStop()
            Sound_AnAus = False
            SoundAktiv = False
        End If
    End Sub

    Public Sub Sound_Toggle()
        If Sound_AnAus Then
            Sound_Stop()
        Else
            Sound_Play()
        End If
    End Sub

    Public Sub Sound_Destroy()
        ' Any exception is swallowed, so if an earlier step throws, the temp file is left in
        ' place.
        Try
            Sound_Stop()
            BASSMOD_Free()

            If IO.File.Exists(TempSoundFile) Then IO.File.Delete(TempSoundFile)
        Catch
        End Try
    End Sub

    Public Async Function FadeIn(duration As Integer) As Task
        If Not SoundAktiv Then Sound_Play()

        Dim steps As Integer = 20
        ' This is integer division, so 1000 ms gives 20 waits of 50 ms each, and any duration
        ' under 20 gives waits of 0 ms.
        Dim intervall As Integer = duration \ steps


        Dim i As Integer
        For i = 1 To steps

            Await Task.Delay(intervall)

        Next
    End Function


    Public Async Function FadeOut(duration As Integer) As Task

        Dim steps As Integer = 20
        Dim intervall As Integer = duration \ steps

        Dim i As Integer
        For i = 1 To steps

            Await Task.Delay(intervall)

        Next
        Sound_Stop()

    End Function

End Module
