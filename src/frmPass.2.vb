''' <summary>
''' Password-change dialog: OK compares the old-password field with the password given to the
''' constructor, then requires a new password that is not blank and matches the confirmation, and
''' only then stores it in NewPassword and closes with DialogResult OK. Each failed check shows a
''' message built from label texts, refocuses the field at fault and leaves the dialog open. Cancel
''' closes with DialogResult Cancel, and the checkbox masks or unmasks all three fields.
''' </summary>
Public Class frmPass
    Private _storedPassword As String
    ''' <summary>
    ''' Set only through its backing field _NewPassword on the successful OK path, so it stays
    ''' Nothing after Cancel.
    ''' </summary>
    Public ReadOnly Property NewPassword As String

    Public Sub New()
        ' Aufruf des Designer-Konstruktors
        InitializeComponent()

        ' Textfelder als Passwortfelder konfigurieren
        TxtOld.PasswordChar = "@"c
        TxtNew.PasswordChar = "@"c
        TxtConfirm.PasswordChar = "@"c

        ' Dialogstil setzen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent

        Me.Width = 284
    End Sub

    ' Konstruktor mit gespeichertem Passwort
    Public Sub New(currentPassword As String)
        Me.New()
        ' Without this value _storedPassword is Nothing, and VB string comparison treats Nothing
        ' as equal to an empty old-password field.
        _storedPassword = currentPassword
    End Sub

    Private Sub frmChangePassword_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Fokus auf das Altpasswort-Feld setzen
        TxtOld.Focus()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' Validierung: Altes Passwort
        If TxtOld.Text <> _storedPassword Then
            MessageBox.Show(lblALTPASSWF.Text, lblALTPASSWA.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            TxtOld.SelectAll()
            TxtOld.Focus()
            Exit Sub
        End If

        ' Validierung: Darf nicht leer sein
        If String.IsNullOrWhiteSpace(TxtNew.Text) Then
            MessageBox.Show(lblNEUPASSWE.Text, lblALTPASSWA.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TxtNew.Focus()
            Exit Sub
        End If

        ' Validierung: Wiederholung muss übereinstimmen
        If TxtNew.Text <> TxtConfirm.Text Then
            MessageBox.Show(lblPASSWIEDERF.Text, lblALTPASSWA.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TxtConfirm.SelectAll()
            TxtConfirm.Focus()
            Exit Sub
        End If

        ' Erfolg: Neues Passwort speichern
        _NewPassword = TxtNew.Text
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub chkPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkPW.CheckedChanged
        ' Nothing as a Char is ChrW(0), which shows the text unmasked.
        TxtOld.PasswordChar = If(chkPW.Checked, Nothing, "@"c)
        TxtNew.PasswordChar = If(chkPW.Checked, Nothing, "@"c)
        TxtConfirm.PasswordChar = If(chkPW.Checked, Nothing, "@"c)
    End Sub
End Class
