<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsg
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMsg))
        Me.btnAbbruch = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtEingabe = New System.Windows.Forms.TextBox()
        Me.lblTitel = New System.Windows.Forms.Label()
        Me.chkPW = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnAbbruch
        '
        Me.btnAbbruch.Location = New System.Drawing.Point(55, 104)
        Me.btnAbbruch.Name = "btnAbbruch"
        Me.btnAbbruch.Size = New System.Drawing.Size(75, 23)
        Me.btnAbbruch.TabIndex = 2
        Me.btnAbbruch.Tag = "btnABBRUCH"
        Me.btnAbbruch.Text = "&Abbruch"
        Me.btnAbbruch.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(166, 104)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Tag = "btnOK"
        Me.btnOK.Text = "&Ok"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtEingabe
        '
        Me.txtEingabe.Location = New System.Drawing.Point(13, 40)
        Me.txtEingabe.Name = "txtEingabe"
        Me.txtEingabe.PasswordChar = Global.Microsoft.VisualBasic.ChrW(64)
        Me.txtEingabe.Size = New System.Drawing.Size(228, 20)
        Me.txtEingabe.TabIndex = 0
        '
        'lblTitel
        '
        Me.lblTitel.AutoSize = True
        Me.lblTitel.Location = New System.Drawing.Point(12, 24)
        Me.lblTitel.Name = "lblTitel"
        Me.lblTitel.Size = New System.Drawing.Size(50, 13)
        Me.lblTitel.TabIndex = 5
        Me.lblTitel.Tag = "lblPASSWORT"
        Me.lblTitel.Text = "Passwort"
        '
        'chkPW
        '
        Me.chkPW.AutoSize = True
        Me.chkPW.Location = New System.Drawing.Point(15, 67)
        Me.chkPW.Name = "chkPW"
        Me.chkPW.Size = New System.Drawing.Size(115, 17)
        Me.chkPW.TabIndex = 4
        Me.chkPW.Tag = "chkPASSWORTV"
        Me.chkPW.Text = "Passwort anzeigen"
        Me.chkPW.UseVisualStyleBackColor = True
        '
        'frmMsg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(260, 157)
        Me.Controls.Add(Me.chkPW)
        Me.Controls.Add(Me.lblTitel)
        Me.Controls.Add(Me.txtEingabe)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnAbbruch)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMsg"
        Me.Tag = "frmMSG"
        Me.Text = "frmMsg"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
