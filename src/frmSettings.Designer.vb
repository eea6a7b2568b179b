<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.BtnBeenden = New System.Windows.Forms.Button()
        Me.BtnUebernehmen = New System.Windows.Forms.Button()
        Me.txtPEnde = New System.Windows.Forms.TextBox()
        Me.txtPfad = New System.Windows.Forms.TextBox()
        Me.txtBenutzer = New System.Windows.Forms.TextBox()
        Me.lblLaufwerk = New System.Windows.Forms.Label()
        Me.lblPfad = New System.Windows.Forms.Label()
        Me.lblBenutzer = New System.Windows.Forms.Label()
        Me.lblPasswort = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPPasswort = New System.Windows.Forms.Label()
        Me.txtProgrammPasswort = New System.Windows.Forms.TextBox()
        Me.cboLW = New System.Windows.Forms.ComboBox()
        Me.lblPfadname = New System.Windows.Forms.Label()
        Me.txtPfadName = New System.Windows.Forms.TextBox()
        Me.lblProEnde = New System.Windows.Forms.Label()
        Me.chkPW = New System.Windows.Forms.CheckBox()
        Me.txtProgrammPasswortW = New System.Windows.Forms.TextBox()
        Me.lblPWieder = New System.Windows.Forms.Label()
        Me.chkPasswort = New System.Windows.Forms.CheckBox()
        Me.chkPass = New System.Windows.Forms.CheckBox()
        Me.lblVPN = New System.Windows.Forms.Label()
        Me.txtVPN = New System.Windows.Forms.TextBox()
        Me.chkVPN = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'BtnBeenden
        '
        Me.BtnBeenden.Location = New System.Drawing.Point(14, 235)
        Me.BtnBeenden.Name = "BtnBeenden"
        Me.BtnBeenden.Size = New System.Drawing.Size(72, 23)
        Me.BtnBeenden.TabIndex = 10
        Me.BtnBeenden.Tag = "btnABBRUCH"
        Me.BtnBeenden.Text = "Abbrechen"
        Me.BtnBeenden.UseVisualStyleBackColor = True
        '
        'BtnUebernehmen
        '
        Me.BtnUebernehmen.Location = New System.Drawing.Point(95, 235)
        Me.BtnUebernehmen.Name = "BtnUebernehmen"
        Me.BtnUebernehmen.Size = New System.Drawing.Size(78, 23)
        Me.BtnUebernehmen.TabIndex = 9
        Me.BtnUebernehmen.Tag = "btnUEBER"
        Me.BtnUebernehmen.Text = "Übernehmen"
        Me.BtnUebernehmen.UseVisualStyleBackColor = True
        '
        'txtPEnde
        '
        Me.txtPEnde.Location = New System.Drawing.Point(201, 148)
        Me.txtPEnde.Name = "txtPEnde"
        Me.txtPEnde.Size = New System.Drawing.Size(112, 20)
        Me.txtPEnde.TabIndex = 6
        Me.txtPEnde.Visible = False
        '
        'txtPfad
        '
        Me.txtPfad.Location = New System.Drawing.Point(12, 67)
        Me.txtPfad.Name = "txtPfad"
        Me.txtPfad.Size = New System.Drawing.Size(161, 20)
        Me.txtPfad.TabIndex = 2
        '
        'txtBenutzer
        '
        Me.txtBenutzer.Location = New System.Drawing.Point(14, 148)
        Me.txtBenutzer.Name = "txtBenutzer"
        Me.txtBenutzer.Size = New System.Drawing.Size(161, 20)
        Me.txtBenutzer.TabIndex = 4
        '
        'lblLaufwerk
        '
        Me.lblLaufwerk.AutoSize = True
        Me.lblLaufwerk.Location = New System.Drawing.Point(12, 9)
        Me.lblLaufwerk.Name = "lblLaufwerk"
        Me.lblLaufwerk.Size = New System.Drawing.Size(51, 13)
        Me.lblLaufwerk.TabIndex = 5
        Me.lblLaufwerk.Tag = "lblLW"
        Me.lblLaufwerk.Text = "Laufwerk"
        '
        'lblPfad
        '
        Me.lblPfad.AutoSize = True
        Me.lblPfad.Location = New System.Drawing.Point(12, 51)
        Me.lblPfad.Name = "lblPfad"
        Me.lblPfad.Size = New System.Drawing.Size(29, 13)
        Me.lblPfad.TabIndex = 6
        Me.lblPfad.Tag = "lblPFAD"
        Me.lblPfad.Text = "Pfad"
        '
        'lblBenutzer
        '
        Me.lblBenutzer.AutoSize = True
        Me.lblBenutzer.Location = New System.Drawing.Point(14, 132)
        Me.lblBenutzer.Name = "lblBenutzer"
        Me.lblBenutzer.Size = New System.Drawing.Size(49, 13)
        Me.lblBenutzer.TabIndex = 7
        Me.lblBenutzer.Tag = "lblBENUTZER"
        Me.lblBenutzer.Text = "Benutzer"
        '
        'lblPasswort
        '
        Me.lblPasswort.AutoSize = True
        Me.lblPasswort.Location = New System.Drawing.Point(16, 171)
        Me.lblPasswort.Name = "lblPasswort"
        Me.lblPasswort.Size = New System.Drawing.Size(50, 13)
        Me.lblPasswort.TabIndex = 8
        Me.lblPasswort.Tag = "lblPASSWORT"
        Me.lblPasswort.Text = "Passwort"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(14, 187)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(161, 20)
        Me.txtPassword.TabIndex = 5
        '
        'lblPPasswort
        '
        Me.lblPPasswort.AutoSize = True
        Me.lblPPasswort.Location = New System.Drawing.Point(203, 171)
        Me.lblPPasswort.Name = "lblPPasswort"
        Me.lblPPasswort.Size = New System.Drawing.Size(100, 13)
        Me.lblPPasswort.TabIndex = 10
        Me.lblPPasswort.Tag = "lblPROGPASS"
        Me.lblPPasswort.Text = "Programm Passwort"
        Me.lblPPasswort.Visible = False
        '
        'txtProgrammPasswort
        '
        Me.txtProgrammPasswort.Location = New System.Drawing.Point(201, 187)
        Me.txtProgrammPasswort.Name = "txtProgrammPasswort"
        Me.txtProgrammPasswort.PasswordChar = Global.Microsoft.VisualBasic.ChrW(64)
        Me.txtProgrammPasswort.Size = New System.Drawing.Size(161, 20)
        Me.txtProgrammPasswort.TabIndex = 7
        Me.txtProgrammPasswort.Visible = False
        '
        'cboLW
        '
        Me.cboLW.FormattingEnabled = True
        Me.cboLW.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLW.Location = New System.Drawing.Point(12, 27)
        Me.cboLW.Name = "cboLW"
        Me.cboLW.Size = New System.Drawing.Size(70, 21)
        Me.cboLW.TabIndex = 1
        '
        'lblPfadname
        '
        Me.lblPfadname.AutoSize = True
        Me.lblPfadname.Location = New System.Drawing.Point(14, 93)
        Me.lblPfadname.Name = "lblPfadname"
        Me.lblPfadname.Size = New System.Drawing.Size(57, 13)
        Me.lblPfadname.TabIndex = 14
        Me.lblPfadname.Tag = "lblPFADNAME"
        Me.lblPfadname.Text = "PfadName"
        '
        'txtPfadName
        '
        Me.txtPfadName.Location = New System.Drawing.Point(14, 109)
        Me.txtPfadName.Name = "txtPfadName"
        Me.txtPfadName.Size = New System.Drawing.Size(161, 20)
        Me.txtPfadName.TabIndex = 3
        '
        'lblProEnde
        '
        Me.lblProEnde.AutoSize = True
        Me.lblProEnde.Location = New System.Drawing.Point(203, 132)
        Me.lblProEnde.Name = "lblProEnde"
        Me.lblProEnde.Size = New System.Drawing.Size(113, 13)
        Me.lblProEnde.TabIndex = 15
        Me.lblProEnde.Tag = "lblPROGEND"
        Me.lblProEnde.Text = "Programm Ende (Sek.)"
        Me.lblProEnde.Visible = False
        '
        'chkPW
        '
        Me.chkPW.AutoSize = True
        Me.chkPW.Location = New System.Drawing.Point(94, 27)
        Me.chkPW.Name = "chkPW"
        Me.chkPW.Size = New System.Drawing.Size(69, 17)
        Me.chkPW.TabIndex = 6
        Me.chkPW.Tag = "chkPW"
        Me.chkPW.Text = "Passwort"
        Me.chkPW.UseVisualStyleBackColor = True
        '
        'txtProgrammPasswortW
        '
        Me.txtProgrammPasswortW.Location = New System.Drawing.Point(201, 226)
        Me.txtProgrammPasswortW.Name = "txtProgrammPasswortW"
        Me.txtProgrammPasswortW.PasswordChar = Global.Microsoft.VisualBasic.ChrW(64)
        Me.txtProgrammPasswortW.Size = New System.Drawing.Size(161, 20)
        Me.txtProgrammPasswortW.TabIndex = 8
        Me.txtProgrammPasswortW.Visible = False
        '
        'lblPWieder
        '
        Me.lblPWieder.AutoSize = True
        Me.lblPWieder.Location = New System.Drawing.Point(203, 210)
        Me.lblPWieder.Name = "lblPWieder"
        Me.lblPWieder.Size = New System.Drawing.Size(160, 13)
        Me.lblPWieder.TabIndex = 17
        Me.lblPWieder.Tag = "lblPASSWIEDER"
        Me.lblPWieder.Text = "Programm Passwort wiederholen"
        Me.lblPWieder.Visible = False
        '
        'chkPasswort
        '
        Me.chkPasswort.AutoSize = True
        Me.chkPasswort.Location = New System.Drawing.Point(201, 252)
        Me.chkPasswort.Name = "chkPasswort"
        Me.chkPasswort.Size = New System.Drawing.Size(115, 17)
        Me.chkPasswort.TabIndex = 18
        Me.chkPasswort.Tag = "chkPASSWORTV"
        Me.chkPasswort.Text = "Passwort anzeigen"
        Me.chkPasswort.UseVisualStyleBackColor = True
        Me.chkPasswort.Visible = False
        '
        'chkPass
        '
        Me.chkPass.AutoSize = True
        Me.chkPass.Location = New System.Drawing.Point(17, 215)
        Me.chkPass.Name = "chkPass"
        Me.chkPass.Size = New System.Drawing.Size(115, 17)
        Me.chkPass.TabIndex = 19
        Me.chkPass.Tag = "chkPASSWORTV"
        Me.chkPass.Text = "Passwort anzeigen"
        Me.chkPass.UseVisualStyleBackColor = True
        '
        'lblVPN
        '
        Me.lblVPN.AutoSize = True
        Me.lblVPN.Location = New System.Drawing.Point(203, 93)
        Me.lblVPN.Name = "lblVPN"
        Me.lblVPN.Size = New System.Drawing.Size(65, 13)
        Me.lblVPN.TabIndex = 22
        Me.lblVPN.Tag = "lblVPN"
        Me.lblVPN.Text = "VPN-Tunnel"
        Me.lblVPN.Visible = False
        '
        'txtVPN
        '
        Me.txtVPN.Location = New System.Drawing.Point(206, 109)
        Me.txtVPN.Name = "txtVPN"
        Me.txtVPN.Size = New System.Drawing.Size(112, 20)
        Me.txtVPN.TabIndex = 20
        Me.txtVPN.Visible = False
        '
        'chkVPN
        '
        Me.chkVPN.AutoSize = True
        Me.chkVPN.Location = New System.Drawing.Point(94, 44)
        Me.chkVPN.Name = "chkVPN"
        Me.chkVPN.Size = New System.Drawing.Size(48, 17)
        Me.chkVPN.TabIndex = 23
        Me.chkVPN.Tag = "chkVPN"
        Me.chkVPN.Text = "VPN"
        Me.chkVPN.UseVisualStyleBackColor = True
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(184, 298)
        Me.Controls.Add(Me.chkVPN)
        Me.Controls.Add(Me.lblVPN)
        Me.Controls.Add(Me.txtVPN)
        Me.Controls.Add(Me.chkPass)
        Me.Controls.Add(Me.chkPasswort)
        Me.Controls.Add(Me.txtProgrammPasswortW)
        Me.Controls.Add(Me.lblPWieder)
        Me.Controls.Add(Me.chkPW)
        Me.Controls.Add(Me.lblProEnde)
        Me.Controls.Add(Me.lblPfadname)
        Me.Controls.Add(Me.txtPfadName)
        Me.Controls.Add(Me.cboLW)
        Me.Controls.Add(Me.txtProgrammPasswort)
        Me.Controls.Add(Me.lblPPasswort)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPasswort)
        Me.Controls.Add(Me.lblBenutzer)
        Me.Controls.Add(Me.lblPfad)
        Me.Controls.Add(Me.lblLaufwerk)
        Me.Controls.Add(Me.txtBenutzer)
        Me.Controls.Add(Me.txtPfad)
        Me.Controls.Add(Me.txtPEnde)
        Me.Controls.Add(Me.BtnUebernehmen)
        Me.Controls.Add(Me.BtnBeenden)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "frmSet"
        Me.Text = "Einstellungen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnBeenden As System.Windows.Forms.Button
    Friend WithEvents BtnUebernehmen As System.Windows.Forms.Button
    Friend WithEvents txtPEnde As System.Windows.Forms.TextBox
    Friend WithEvents txtPfad As System.Windows.Forms.TextBox
    Friend WithEvents txtBenutzer As System.Windows.Forms.TextBox
    Friend WithEvents lblLaufwerk As System.Windows.Forms.Label
    Friend WithEvents lblPfad As System.Windows.Forms.Label
    Friend WithEvents lblBenutzer As System.Windows.Forms.Label
    Friend WithEvents lblPasswort As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPPasswort As System.Windows.Forms.Label
    Friend WithEvents txtProgrammPasswort As System.Windows.Forms.TextBox
    Friend WithEvents cboLW As System.Windows.Forms.ComboBox
    Friend WithEvents lblPfadname As System.Windows.Forms.Label
    Friend WithEvents txtPfadName As System.Windows.Forms.TextBox
    Friend WithEvents lblProEnde As System.Windows.Forms.Label
    Friend WithEvents chkPW As System.Windows.Forms.CheckBox
    Friend WithEvents txtProgrammPasswortW As System.Windows.Forms.TextBox
    Friend WithEvents lblPWieder As System.Windows.Forms.Label
    Friend WithEvents chkPasswort As System.Windows.Forms.CheckBox
    Friend WithEvents chkPass As System.Windows.Forms.CheckBox
    Friend WithEvents lblVPN As System.Windows.Forms.Label
    Friend WithEvents txtVPN As System.Windows.Forms.TextBox
    Friend WithEvents chkVPN As System.Windows.Forms.CheckBox
End Class
