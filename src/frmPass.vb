' Lets the user set a new password, first checking the current one if one was passed to the
' constructor. The caller shows the dialog and reads NewPassword only when DialogResult is OK;
' after Cancel it stays Nothing. Each failed check shows a message built from label texts on the
' form and leaves the dialog open.
Imports System.Windows.Forms

Public Class frmPass
    Private _storedPassword As String
    Private _NewPassword As String

    Public ReadOnly Property NewPassword() As String
        Get
            Return _NewPassword
        End Get
    End Property
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal currentPassword As String)
        Me.New()

        _storedPassword = currentPassword

    End Sub
    Private Sub frmPass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' With no stored password, the old-password box and its label are hidden, and BtnOk_Click
        ' skips verification by the same test.
        If String.IsNullOrEmpty(_storedPassword) Then

            TxtOld.Visible = False
            Label1.Visible = False
            TxtNew.Focus()

        Else

            TxtOld.Focus()

        End If

    End Sub

    Private Sub BtnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOk.Click
        ' Checks run in order: old password, non-blank new password, matching confirmation. Each
        ' failure returns without closing.
        If Not String.IsNullOrEmpty(_storedPassword) Then
            ' Verify the secret
            If Not PasswordSecurity.VerifyProgram(TxtOld.Text, _storedPassword) Then
                MessageBox.Show(lblALTPASSWF.Text, lblALTPASSWA.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                TxtOld.SelectAll()
                TxtOld.Focus()
                Return
            End If
        End If

        ' Check if the new passwords are the same
        If String.IsNullOrWhiteSpace(TxtNew.Text) Then

            MessageBox.Show(lblNEUPASSWE.Text, lblALTPASSWA.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TxtNew.Focus()
            Return

        ElseIf TxtNew.Text <> TxtConfirm.Text Then

            MessageBox.Show(lblPASSWIEDERF.Text, lblALTPASSWA.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TxtConfirm.SelectAll()
            TxtConfirm.Focus()
            Return

        End If

        ' Set only after every check passes, so NewPassword stays Nothing on cancel or failure.
        _NewPassword = TxtNew.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As System.EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub chkPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkPW.CheckedChanged
        ' Char.MinValue shows plain text; otherwise each character is masked as "@".
        TxtOld.PasswordChar = If(chkPW.Checked, Char.MinValue, "@"c)
        TxtNew.PasswordChar = If(chkPW.Checked, Char.MinValue, "@"c)
        TxtConfirm.PasswordChar = If(chkPW.Checked, Char.MinValue, "@"c)

    End Sub
End Class
