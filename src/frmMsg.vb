''' <summary>
''' An input dialog that can be locked until a UTC moment: while GesperrtBisUtc lies in the future,
''' the input box, OK button and show-password checkbox are disabled and the title shows the
''' remaining seconds. Load saves the title and runs the status check, and each tick of the 250 ms
''' timer runs it again until the time has passed, when the controls come back and the title is
''' restored. OK, Enter and Cancel set DialogResult and close.
''' </summary>
Public Class frmMsg

    ''' <summary>
    ''' MinValue means no lock. It must be set before Load, which is when it is first evaluated.
    ''' </summary>
    Public Property GesperrtBisUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Saved at Load so the countdown text can replace the title and be undone later.
    ''' </summary>
    Private OriginalTitel As String = ""

    Private WithEvents SperrTimer As New Timer With {.Interval = 250}

    Private Sub frmMsg_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Left = frmNetz.Left + 20
        Me.Top = frmNetz.Top + 20

        OriginalTitel = lblTitel.Text

        AktualisiereSperrStatus()
    End Sub

    Private Sub AktualisiereSperrStatus()
        If GesperrtBisUtc > DateTime.UtcNow Then
            ' Rounded up, so 2.1 seconds left shows as 3 and the label never shows 0 while still
            ' locked.
            Dim rest = CInt(Math.Ceiling((GesperrtBisUtc - DateTime.UtcNow).TotalSeconds))
            If rest < 1 Then rest = 1

            txtEingabe.Enabled = False
            btnOK.Enabled = False
            chkPW.Enabled = False
            lblTitel.Text = LanguageManager.T("MSG_PGN") & " " & rest.ToString() & " " & LanguageManager.T("MSG_SEK")

            ' Each tick comes back here, so the label updates four times a second until the Else
            ' branch stops the timer.
            SperrTimer.Start()
        Else
            SperrTimer.Stop()
            txtEingabe.Enabled = True
            btnOK.Enabled = True
            chkPW.Enabled = True
            lblTitel.Text = OriginalTitel
            txtEingabe.Focus()
        End If
    End Sub

    Private Sub SperrTimer_Tick(sender As Object, e As EventArgs) Handles SperrTimer.Tick
        AktualisiereSperrStatus()
    End Sub

    Private Sub chkPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkPW.CheckedChanged
        ' ChrW(0) turns masking off so the text shows in plain; unchecked masks with '@'.
        txtEingabe.PasswordChar = If(chkPW.Checked, ChrW(0), "@"c)
    End Sub
    Private Sub btnAbbruch_Click(sender As Object, e As EventArgs) Handles btnAbbruch.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Checks the lock time again so a click cannot confirm while the lock is still active.
        If GesperrtBisUtc <= DateTime.UtcNow Then
            DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub txtEingabe_KeyDown(sender As Object, e As KeyEventArgs) Handles txtEingabe.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Keeps the Enter key from also being processed by the text box.
            e.SuppressKeyPress = True
            btnOK.PerformClick()
        End If
    End Sub

    Private Sub frmMsg_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Stops the timer so no tick runs against a closed form.
        SperrTimer.Stop()
    End Sub

End Class
