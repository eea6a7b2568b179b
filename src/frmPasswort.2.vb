''' <summary>
''' Asks the user for a password and returns it through the TBGPasswort property. A countdown timer
''' closes the dialog by itself unless the password box gets focus first. OK and Enter set an OK
''' dialog result, while Cancel clears the text before closing.
''' </summary>
Public Class frmPasswort
    Dim Sekunden As Integer
    Private Sub frmPasswort_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    End Sub
    Private Sub frmPasswort_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starting at 11 makes the first tick show 10 and closes the form on the eleventh tick.
        Sekunden = 11
        Me.tPExit.Start()

        txt_Passwort.Focus()
        LanguageManager.LoadLanguage()
        LanguageManager.ApplyLanguage(Me)
    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
    Private Sub btn_Abbruch_Click(sender As Object, e As EventArgs) Handles btn_Abbruch.Click
        ' Clearing first means a caller reading TBGPasswort after Cancel gets an empty string.
        Me.txt_Passwort.Text = ""
        Me.Close()
    End Sub

    Private Sub tPExit_Tick(sender As Object, e As EventArgs) Handles tPExit.Tick
        Sekunden -= 1
        Me.lblEnde.Text = CStr(Sekunden)
        ' Closing here sets no OK result, so the caller treats a timeout as not confirmed.
        If Sekunden <= 0 Then
            Me.Close()
        End If
    End Sub

    Private Sub txt_Passwort_GotFocus(sender As Object, e As EventArgs) Handles txt_Passwort.GotFocus
        ' Nothing restarts the timer, so once the box gets focus the countdown stops for good.
        Me.tPExit.Stop()
    End Sub
    Public Property TBGPasswort As String
        Get
            Return Me.txt_Passwort.Text
        End Get
        Set(value As String)
            Me.txt_Passwort.Text = value
        End Set
    End Property

    Private Sub txt_Passwort_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_Passwort.KeyDown
        ' KeyData must equal Enter exactly, so Enter with Shift, Ctrl or Alt does not submit.
        If e.KeyData = Keys.Enter Then
            Me.btn_Ok_Click(Me.btn_Ok, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub chkPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkPW.CheckedChanged
        ' NullChar turns masking off, so a checked box shows the password as typed, and an
        ' unchecked one shows each character as "@".
        Me.txt_Passwort.PasswordChar = If(Me.chkPW.Checked, ControlChars.NullChar, "@"c)
    End Sub
End Class
