' The About box: scroller text, music through bassmod.dll, F11 toggles, closing stops it.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' xUnit never runs tests in the same collection at the same time, so forms tests do not overlap.
''' </summary>
<Collection("Forms")>
Public Class SoundTests

    ''' <summary>
    ''' These Xlib and XTest imports let the test send a real keystroke to the window through the X
    ''' server.
    ''' </summary>
    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XSetInputFocus(display As IntPtr, window As IntPtr, revertTo As Integer, time As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XKeysymToKeycode(display As IntPtr, keysym As IntPtr) As Byte
    End Function
    <DllImport("libXtst.so.6")>
    Private Shared Function XTestFakeKeyEvent(display As IntPtr, keycode As Integer, isPress As Boolean, delay As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(display As IntPtr) As Integer
    End Function

    ''' <summary>Gives the window the keyboard, as a window manager does on a click, and presses F11 on it.</summary>
    Private Shared Sub PressF11(window As Form)
        ' The X11 keysym for F11 is 0xFFC8, and it must be turned into a keycode for the current
        ' keyboard.
        Const XK_F11 As Integer = &HFFC8
        Dim display = XOpenDisplay(IntPtr.Zero)
        ' A revert-to value of 2 means focus falls back to the parent window, and IntPtr.Zero
        ' stands for the current time.
        XSetInputFocus(display, window.Handle, 2, IntPtr.Zero)
        Dim key = XKeysymToKeycode(display, New IntPtr(XK_F11))
        ' A press followed by a release makes one full keystroke.
        XTestFakeKeyEvent(display, key, True, IntPtr.Zero)
        XTestFakeKeyEvent(display, key, False, IntPtr.Zero)
        ' Closing the display flushes the queued requests to the server.
        XCloseDisplay(display)
        ' Messages are pumped for half a second so the form receives the key and reacts before the
        ' caller checks the result.
        Dim watch = Diagnostics.Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 500
            Application.DoEvents()
        End While
    End Sub

    <Fact>
    Public Sub AboutBoxPlaysMusicThatF11TogglesAndClosingStops()
        WindowsHost.Patches.Install()
        LanguageManager.LoadLanguage("deutsch.lng")
        Using about As New frmAbout()
            about.Show()
            ' One message pump lets the form's start-up code, including sound start, run before
            ' the checks.
            Application.DoEvents()
            ' If sound did not start, the message from SoundFehler becomes the failure text.
            Assert.True(modSound.SoundAktiv, modSound.SoundFehler)
            Assert.StartsWith("Netzlaufwerk", about.ScrollerA1.TextToScroll)
            ' When music starts, the scroller must not show the sound-unavailable notice.
            Assert.DoesNotContain(LanguageManager.T("SOUND_UNAVAILABLE"), about.ScrollerA1.TextToScroll)
            PressF11(about)
            Assert.False(modSound.SoundAktiv)
            PressF11(about)
            Assert.True(modSound.SoundAktiv)
            ' Closing the form, not disposing it, must stop the music.
            about.Close()
            Assert.False(modSound.SoundAktiv)
        End Using
    End Sub

    <Fact>
    Public Sub ScrollerCloudsCrossItsWholeSizeAndItDrawsAtOnePixelHigh()
        Using scroller As New ExtendedComponents.ScrollerA()
            Dim firstWidth = scroller.ClientSize.Width
            ' The size is enlarged after construction, so the clouds only get past firstWidth if
            ' they follow the new width.
            scroller.Size = New Drawing.Size(600, 400)
            Dim animate = GetType(ExtendedComponents.ScrollerA).GetMethod("Animate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            For tick = 1 To 2200
                ' The private Animate method is called through reflection, once per simulated
                ' tick.
                animate.Invoke(scroller, Nothing)
            Next
            ' Every cloud has drifted 110 to 440 px from where it began, inside the first width.
            Dim clouds As IEnumerable = GetType(ExtendedComponents.ScrollerA).GetField("nebula", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(scroller)
            Assert.Contains(clouds.Cast(Of Object)(), Function(cloud) cloud.Position.X > firstWidth)
            ' At one pixel high, drawing must not throw, and the test passes as long as
            ' DrawToBitmap finishes.
            scroller.Size = New Drawing.Size(200, 1)
            Using image As New Drawing.Bitmap(200, 1)
                scroller.DrawToBitmap(image, New Drawing.Rectangle(0, 0, 200, 1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SoundCannotPlayBeforeInitAndInitAgainRestarts()
        WindowsHost.Patches.Install()
        ' Destroying first gives a known uninitialised state, whatever earlier tests left behind.
        modSound.Sound_Destroy()
        ' Play before Init must not start anything.
        modSound.Sound_Play()
        Assert.False(modSound.SoundAktiv)
        Assert.True(modSound.Sound_Init())
        ' Stop followed by a second Init must start the music again rather than fail.
        modSound.Sound_Stop()
        Assert.True(modSound.Sound_Init())
        Assert.True(modSound.SoundAktiv)
        ' Destroy leaves the module inactive for the tests that run after this one.
        modSound.Sound_Destroy()
        Assert.False(modSound.SoundAktiv)
    End Sub

End Class
