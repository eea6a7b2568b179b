''' <summary>
''' Shows a borderless, semi-transparent black about box offset from frmNetz, in which ScrollerA1
''' scrolls a localized text while music plays. The Shown handler configures and starts the scroller
''' and then the sound. ScrollerA1's mouse and key handlers close the form, toggle the music or open
''' help. FormClosed stops both the scroller and the sound.
''' </summary>
Public Class frmAbout
    Dim Sound_Mod As String
    Dim Sound_Dll As String
    ''' <summary>
    ''' True while the music is meant to be playing; set after Sound_Init and flipped by F11.
    ''' </summary>
    Dim Sound_AnAus As Boolean

    Public Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True
    End Sub

    Private Sub frmAbout_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim productname As String = My.Application.Info.Title ' Ggf. anpassen an eigene Sprache
        ' Falls back to the application's product name when the assembly title is empty.
        If String.IsNullOrEmpty(productname) Then productname = Application.ProductName
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
        Dim version As String = info.ProductVersion
        Dim subversion As String = My.Application.Info.Version.Minor.ToString

        Me.BackColor = Color.Black
        Me.Opacity = 0.85               ' Opacity: Animated BackColor's transparency
        Me.Height = 400
        Me.Width = 350
        Me.FormBorderStyle = FormBorderStyle.None
        ' Places the form 30 pixels right of and below frmNetz's top-left corner.
        Me.Location = New Point(frmNetz.Left + 30, frmNetz.Top + 30)

        ' ScrollerA
        With ScrollerA1
            .TopPartSizePercent = 40
            .Interval = 40
            .WithFog = True
            .WithStars = True
            .BackColor = Color.Black
            .ForeColor = Color.FromArgb(230, 255, 245)
            .TextAlignment = StringAlignment.Center
            .TextFont = New Font("Segoe UI", 24.0!, FontStyle.Bold, GraphicsUnit.Pixel)
            Dim v As System.Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
            ' ABOUT_TEXT receives the product name, product version, minor number, OS name,
            ' runtime version and the line-break string as its arguments.
            .TextToScroll = LanguageManager.TF("ABOUT_TEXT",
                                               productname, version, subversion,
                                               My.Computer.Info.OSFullName,
                                               Environment.Version.ToString(),
                                               Environment.NewLine)
            .Start()
        End With
        Sound_Init()
        Sound_AnAus = True
    End Sub

    Private Sub frmAbout_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Stops the scroller so it no longer animates once the form has closed.
        ScrollerA1.Stop()
        Sound_Destroy()
    End Sub


    Private Sub ScrollerA1_MouseDown(sender As Object, e As MouseEventArgs) Handles ScrollerA1.MouseDown
        If e.Button = MouseButtons.Left Then
            Sound_Destroy()
            Me.Close()
        End If
    End Sub

    Private Sub ScrollerA1_KeyDown(sender As Object, e As KeyEventArgs) Handles ScrollerA1.KeyDown
        Dim hilfeverzeichnis As String = Application.StartupPath
        If e.KeyData = Keys.Escape Then
            Sound_Destroy()
            Me.Close()
        ElseIf e.KeyData = Keys.F11 Then
            ' F11 stops or resumes the music and keeps Sound_AnAus in step with it.
            If Sound_AnAus Then
                BASSMOD_MusicStop()
                Sound_AnAus = False
            Else
                Sound_AnAus = True
                BASSMOD_MusicPlay()
            End If
        ElseIf e.KeyData = Keys.F1 Then
            ' Opens the help file in the startup folder at topic 1011 in a normal, focused window.
            Shell("HH.EXE -mapid 1011 ""ms-its:" & hilfeverzeichnis & "\netzlaufwerk.chm""", 1)
        End If
    End Sub
End Class
