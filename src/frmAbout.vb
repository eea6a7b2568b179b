''' <summary>
''' Shows a borderless, semi-transparent About window whose ScrollerA1 control scrolls localized
''' program information while sound plays. The Shown handler sets up window and scroller, starts
''' scrolling, then initializes sound; FormClosed stops both. A left click or Escape closes the
''' window, F11 toggles sound and F1 opens the help file.
''' </summary>
Public Class frmAbout

    Public Sub New()
        InitializeComponent()
        DoubleBuffered = True
    End Sub

    Private Sub frmAbout_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim appTitle As String = My.Application.Info.Title
        ' Falls back to the product name when the assembly title is empty.
        If String.IsNullOrEmpty(appTitle) Then
            appTitle = Application.ProductName
        End If
        Dim versionText As String = FileVersionInfo.GetVersionInfo(Application.ExecutablePath).ProductVersion
        ' The revision part of the assembly version is shown as the beta state.
        Dim betaZustand As String = My.Application.Info.Version.Revision.ToString()
        BackColor = Color.Black
        Opacity = 0.85
        Height = 400
        Width = 350
        FormBorderStyle = FormBorderStyle.None
        ' Placed 30 pixels right of and below the main window's top-left corner.
        Location = New Point(frmNetz.Left + 30, frmNetz.Top + 30)
        ScrollerA1.TopPartSizePercent = 40
        ScrollerA1.Interval = 40
        ScrollerA1.WithFog = True
        ScrollerA1.WithStars = True
        ScrollerA1.BackColor = Color.Black
        ScrollerA1.ForeColor = Color.FromArgb(230, 255, 245)
        ScrollerA1.TextAlignment = StringAlignment.Center
        ScrollerA1.TextFont = New Font("Segoe UI", 24, FontStyle.Bold, GraphicsUnit.Pixel)

        Dim aboutText As String = LanguageManager.TF(
            "ABOUT_TEXT",
            appTitle,
            versionText,
            betaZustand,
            My.Computer.Info.OSFullName,
            Environment.Version.ToString(),
            Environment.NewLine
        )

        ScrollerA1.TextToScroll = aboutText
        ScrollerA1.Start()

        ' Scrolling already runs before sound is set up, so on failure the text is replaced with
        ' one that appends the sound notice.
        If Not Sound_Init() Then
            ScrollerA1.TextToScroll = aboutText & Environment.NewLine & Environment.NewLine & LanguageManager.T("SOUND_UNAVAILABLE")
        End If
    End Sub

    Private Sub frmAbout_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ScrollerA1.Stop()
        Sound_Destroy()
    End Sub

    Private Sub ScrollerA1_MouseDown(sender As Object, e As MouseEventArgs) Handles ScrollerA1.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Sound_Destroy()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' KeyData includes modifier keys, so Escape, F11 and F1 match only when pressed alone.
    ''' </summary>
    Private Sub ScrollerA1_KeyDown(sender As Object, e As KeyEventArgs) Handles ScrollerA1.KeyDown
        Dim strPath As String = Application.StartupPath

        If e.KeyData = Keys.Escape Then
            Sound_Destroy()
            Me.Close()

            Return

        ElseIf e.KeyData = Keys.F11 Then
            Sound_Toggle()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If


        If e.KeyData = Keys.F1 Then
            Shell("HH.EXE -mapid 1011 ""ms-its:" & strPath & "\netzlaufwerk.chm""", AppWinStyle.NormalFocus)
        End If

    End Sub

End Class
