' Plays an embedded tracker module through the native bassmod library as optional background
' sound. Sound_Init checks that the DLL is present, initializes the device, writes the resource to
' a temp file, loads it and starts playback. Sound_Play and Sound_Stop act only after both of
' those steps succeeded. Any failed native call or recognized exception goes through DisableSound,
' which records the reason and tears everything down through Sound_Destroy. The fade functions
' only wait around play or stop.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Module modSound

    ''' <summary>
    ''' This property and SoundAktiv both report the same playing flag.
    ''' </summary>
    Public ReadOnly Property Sound_AnAus As Boolean
        Get
            Return playing
        End Get
    End Property

    Public ReadOnly Property SoundAktiv As Boolean
        Get
            Return playing
        End Get
    End Property

    ''' <summary>
    ''' Holds the reason for the last failure, whether the DLL was missing or DisableSound ran; each
    ''' fresh Sound_Init clears it.
    ''' </summary>
    Public ReadOnly Property SoundFehler As String
        Get
            Return lastError
        End Get
    End Property

    ''' <summary>
    ''' Callers treat a zero return from any of these as failure.
    ''' </summary>
    Private Declare Function BASSMOD_Init Lib "bassmod.dll" Alias "BASSMOD_Init" (ByVal device As Integer, ByVal freq As Integer, ByVal flags As Integer) As Int16
    Private Declare Function BASSMOD_Free Lib "bassmod.dll" Alias "BASSMOD_Free" () As Int16
    Private Declare Function BASSMOD_MusicLoad Lib "bassmod.dll" Alias "BASSMOD_MusicLoad" (ByVal mem As Int16, ByVal pfile As String, ByVal offset As Integer, ByVal length As Integer, ByVal flags As Integer) As Int16
    Private Declare Function BASSMOD_MusicPlay Lib "bassmod.dll" Alias "BASSMOD_MusicPlay" () As Int16
    Private Declare Function BASSMOD_MusicStop Lib "bassmod.dll" Alias "BASSMOD_MusicStop" () As Int16

    Private playing As Boolean
    Private nativeInitialized As Boolean
    Private musicLoaded As Boolean
    Private tempSoundFile As String
    Private lastError As String

    ''' <summary>
    ''' Returns whether playback is running afterwards. If music is already loaded, it only restarts
    ''' playback; otherwise it first clears any partial state.
    ''' </summary>
    Function Sound_Init() As Boolean
        If nativeInitialized AndAlso musicLoaded Then
            Call Sound_Play()
            Sound_Init = playing
            Exit Function
        End If

        Call Sound_Destroy()
        lastError = Nothing

        Dim nativePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bassmod.dll")
        If Not File.Exists(nativePath) Then
            lastError = "bassmod.dll missing"
            Sound_Init = False
            Exit Function
        End If
        Try
            Dim resultInit As Short = BASSMOD_Init(-1, 44100, 0)
            If resultInit = 0 Then
                DisableSound("BASSMOD_Init returned 0")
                Sound_Init = False
                Exit Function
            End If
            ' This is set before loading so that a failed load's DisableSound also frees the
            ' initialized device.
            nativeInitialized = True

            ' A GUID in the name keeps temp files from colliding; Sound_Destroy deletes this file
            ' later.
            Dim soundName As String = "Netzlaufwerk-" + Guid.NewGuid.ToString("N") + ".xm"
            tempSoundFile = Path.Combine(Path.GetTempPath, soundName)
            File.WriteAllBytes(tempSoundFile, My.Resources.funky)

            Dim resultLoad As Short = BASSMOD_MusicLoad(0, tempSoundFile, 0, 0, 4)
            If resultLoad = 0 Then
                DisableSound("BASSMOD_MusicLoad returned 0")
                Sound_Init = False
                Exit Function
            End If
            musicLoaded = True

            Call Sound_Play()
            Sound_Init = playing
        Catch ex As Exception When IsOptionalSoundFailure(ex)
            DisableSound((ex.GetType.Name + ": " + ex.Message))
            Sound_Init = False
        End Try
    End Function

    Sub Sound_Play()
        If Not nativeInitialized OrElse Not musicLoaded Then
            Exit Sub
        End If

        Try
            Dim resultPlay As Short = BASSMOD_MusicPlay
            ' A zero result tears down the whole engine, so playing again requires a new
            ' Sound_Init.
            If resultPlay = 0 Then
                DisableSound("BASSMOD_MusicPlay returned 0")
                Exit Sub
            End If
            playing = True
        Catch ex As Exception When IsOptionalSoundFailure(ex)
            DisableSound((ex.GetType.Name + ": " + ex.Message))
        End Try
    End Sub

    Sub Sound_Stop()
        ' This clears playing even when no engine exists, so the flag never claims playback
        ' without loaded music.
        If Not nativeInitialized OrElse Not musicLoaded Then
            playing = False
            Exit Sub
        End If

        Try
            Dim resultStop As Short = BASSMOD_MusicStop
            If resultStop = 0 Then
                DisableSound("BASSMOD_MusicStop returned 0")
                Exit Sub
            End If
            playing = False
        Catch ex As Exception When IsOptionalSoundFailure(ex)
            DisableSound((ex.GetType.Name + ": " + ex.Message))
        End Try
    End Sub

    Sub Sound_Toggle()
        If playing Then
            Call Sound_Stop()
        Else
            Call Sound_Play()
        End If
    End Sub

    Sub Sound_Destroy()
        ' The flags are cleared before the native calls, so the state reads as torn down even if
        ' those calls throw.
        Dim initialized As Boolean = nativeInitialized
        nativeInitialized = False
        musicLoaded = False
        playing = False

        If initialized Then
            Try
                BASSMOD_MusicStop()
            Catch ex As Exception When IsOptionalSoundFailure(ex)
                Trace.WriteLine(ex.Message)
            Finally
                ' BASSMOD_Free runs in Finally, so the device is released even when stopping
                ' fails.
                Try
                    BASSMOD_Free()
                Catch ex As Exception When IsOptionalSoundFailure(ex)
                    Trace.WriteLine(ex.Message)
                End Try
            End Try
        End If

        If tempSoundFile IsNot Nothing Then
            Try
                File.Delete(tempSoundFile)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Trace.WriteLine(ex.Message)
            Finally
                tempSoundFile = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Callers return right after this, because Sound_Destroy has already reset every flag.
    ''' </summary>
    Private Sub DisableSound(reason As String)
        lastError = reason
        Trace.WriteLine(("Optional sound disabled: " + reason))
        Call Sound_Destroy()
    End Sub

    ''' <summary>
    ''' Exceptions of these types become a quiet sound disable; all others propagate.
    ''' </summary>
    Private Function IsOptionalSoundFailure(ex As Exception) As Boolean
        Return TypeOf ex Is DllNotFoundException OrElse
               TypeOf ex Is BadImageFormatException OrElse
               TypeOf ex Is EntryPointNotFoundException OrElse
               TypeOf ex Is IOException OrElse
               TypeOf ex Is UnauthorizedAccessException
    End Function

    ' https://stackoverflow.com/questions/3335858/how-to-fade-in-sound-thats-starting-with-playsync
    Public Async Function FadeIn(duration As Integer) As Task
        ' No volume changes here: it starts playback and, only if that worked, waits for the
        ' duration clamped to zero or more.
        Call Sound_Play()
        If playing Then Await Task.Delay(Math.Max(0, duration))
    End Function

    ' https://stackoverflow.com/questions/3335858/how-to-fade-in-sound-thats-starting-with-playsync
    Public Async Function FadeOut(duration As Integer) As Task
        ' Waits for the clamped duration and then stops; it does nothing when nothing is playing.
        If playing Then
            Await Task.Delay(Math.Max(0, duration))
            Call Sound_Stop()
        End If
    End Function

End Module
