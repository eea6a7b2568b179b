' The About box: scroller text, music through bassmod.dll, F11 toggles, closing stops it.
Imports System.Windows.Forms

<Collection("Forms")>
Public Class SoundTests

    <Fact>
    Public Sub AboutBoxPlaysMusicThatF11TogglesAndClosingStops()
        WindowsHost.Patches.Install()
        LanguageManager.LoadLanguage("deutsch.lng")
        Using about As New frmAbout()
            about.Show()
            Application.DoEvents()
            Assert.True(modSound.SoundAktiv, modSound.SoundFehler)
            Assert.StartsWith("Netzlaufwerk", about.ScrollerA1.TextToScroll)
            Assert.DoesNotContain(LanguageManager.T("SOUND_UNAVAILABLE"), about.ScrollerA1.TextToScroll)
            modSound.Sound_Toggle()
            Assert.False(modSound.SoundAktiv)
            modSound.Sound_Toggle()
            Assert.True(modSound.SoundAktiv)
            about.Close()
            Assert.False(modSound.SoundAktiv)
        End Using
    End Sub

    <Fact>
    Public Sub SoundCannotPlayBeforeInitAndInitAgainRestarts()
        WindowsHost.Patches.Install()
        modSound.Sound_Destroy()
        modSound.Sound_Play()
        Assert.False(modSound.SoundAktiv)
        Assert.True(modSound.Sound_Init())
        modSound.Sound_Stop()
        Assert.True(modSound.Sound_Init())
        Assert.True(modSound.SoundAktiv)
        modSound.Sound_Destroy()
        Assert.False(modSound.SoundAktiv)
    End Sub

End Class
