''' <summary>
''' A password prompt that closes itself after a countdown unless the password box gets focus first.
''' Load starts tPExit, and each tick lowers the counter, shows it in lblEnde and closes the form at
''' zero. Focus on the box stops the countdown. TBGPasswort exposes the entered text; Cancel clears
''' it first, so a caller reading it after cancelling gets an empty string.
''' </summary>
Public Class frmPasswort
    Private Sekunden As Integer
    Private Sub frmPasswort_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    End Sub

    Private Sub frmPasswort_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Decremented before it is shown, so the first tick shows 10 and the eleventh tick reaches
        ' 0 and closes the form.
        Sekunden = 11
        tPExit.Start()
        txt_Passwort.Focus()
        LanguageManager.LoadLanguage()
        LanguageManager.ApplyLanguage(Me)
    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click
        ' On a form shown with ShowDialog, setting DialogResult also closes it.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btn_Abbruch_Click(sender As Object, e As EventArgs) Handles btn_Abbruch.Click
        ' Cleared so that TBGPasswort returns nothing after a cancel.
        txt_Passwort.Text = ""
        Me.Close()
    End Sub

    Private Sub tPExit_Tick(sender As Object, e As EventArgs) Handles tPExit.Tick
        Sekunden -= 1
        lblEnde.Text = Sekunden
        If Sekunden <= 0 Then
            Me.Close()
        End If
    End Sub

    Private Sub txt_Passwort_GotFocus(sender As Object, e As EventArgs) Handles txt_Passwort.GotFocus
        ' Once stopped, nothing restarts the timer, so the form stays open until the user closes
        ' it.
        tPExit.Stop()
    End Sub

    Public Property TBGPasswort As String
        Get
            Return txt_Passwort.Text
        End Get
        Set(value As String)
            txt_Passwort.Text = value
        End Set
    End Property

    Private Sub txt_Passwort_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_Passwort.KeyDown
        If e.KeyData = Keys.Return Then
            ' Return goes through the same path as clicking OK.
            btn_Ok_Click(btn_Ok, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub chkPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkPW.CheckedChanged
        ' ChrW(0) shows the text in plain; unchecked masks it with '@'.
        txt_Passwort.PasswordChar = If(chkPW.Checked, ChrW(0), "@"c)
    End Sub
End Class
