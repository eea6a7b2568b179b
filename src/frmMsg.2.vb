''' <summary>
''' Shows an input dialog offset 20 pixels from frmNetz, with optional masking of the text box; OK,
''' Cancel or Enter set DialogResult, which closes the dialog when it is shown modally.
''' </summary>
Public Class frmMsg

    Private Sub frmMsg_Load(sender As Object, e As EventArgs) Handles Me.Load

        Me.Left = frmNetz.Left + 20

        Me.Top = frmNetz.Top + 20

        txtEingabe.Focus()

    End Sub

    Private Sub chkPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkPW.CheckedChanged
        ' ChrW(0) turns masking off, so ticking the box shows the text plainly and unticking masks
        ' each character with '@'.
        txtEingabe.PasswordChar = If(chkPW.Checked, ChrW(0), "@"c)
    End Sub

    Private Sub btnAbbruch_Click(sender As Object, e As EventArgs) Handles btnAbbruch.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub txtEingabe_KeyDown(sender As Object, e As KeyEventArgs) Handles txtEingabe.KeyDown
        ' Enter reuses the OK handler, so it gives the same result as clicking OK.
        If e.KeyData = Keys.Enter Then btnOK_Click(Me.btnOK, EventArgs.Empty)
    End Sub
End Class
