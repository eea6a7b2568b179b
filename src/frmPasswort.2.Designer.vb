<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPasswort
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPasswort))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_Passwort = New System.Windows.Forms.TextBox()
        Me.btn_Ok = New System.Windows.Forms.Button()
        Me.btn_Abbruch = New System.Windows.Forms.Button()
        Me.tPExit = New System.Windows.Forms.Timer(Me.components)
        Me.lblEnde = New System.Windows.Forms.Label()
        Me.chkPW = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(26, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "lblPASSWORT"
        Me.Label1.Text = "Passwort"
        '
        'txt_Passwort
        '
        Me.txt_Passwort.Location = New System.Drawing.Point(29, 61)
        Me.txt_Passwort.Name = "txt_Passwort"
        Me.txt_Passwort.PasswordChar = Global.Microsoft.VisualBasic.ChrW(64)
        Me.txt_Passwort.Size = New System.Drawing.Size(203, 20)
        Me.txt_Passwort.TabIndex = 3
        '
        'btn_Ok
        '
        Me.btn_Ok.Location = New System.Drawing.Point(157, 108)
        Me.btn_Ok.Name = "btn_Ok"
        Me.btn_Ok.Size = New System.Drawing.Size(75, 23)
        Me.btn_Ok.TabIndex = 0
        Me.btn_Ok.Tag = "btnOK"
        Me.btn_Ok.Text = "&Ok"
        Me.btn_Ok.UseVisualStyleBackColor = True
        '
        'btn_Abbruch
        '
        Me.btn_Abbruch.Location = New System.Drawing.Point(29, 108)
        Me.btn_Abbruch.Name = "btn_Abbruch"
        Me.btn_Abbruch.Size = New System.Drawing.Size(75, 23)
        Me.btn_Abbruch.TabIndex = 1
        Me.btn_Abbruch.Tag = "btnABBRUCH"
        Me.btn_Abbruch.Text = "&Abbruch"
        Me.btn_Abbruch.UseVisualStyleBackColor = True
        '
        'tPExit
        '
        Me.tPExit.Interval = 1000
        '
        'lblEnde
        '
        Me.lblEnde.AutoSize = True
        Me.lblEnde.Location = New System.Drawing.Point(1, 150)
        Me.lblEnde.Name = "lblEnde"
        Me.lblEnde.Size = New System.Drawing.Size(0, 13)
        Me.lblEnde.TabIndex = 4
        '
        'chkPW
        '
        Me.chkPW.AutoSize = True
        Me.chkPW.Location = New System.Drawing.Point(29, 85)
        Me.chkPW.Name = "chkPW"
        Me.chkPW.Size = New System.Drawing.Size(115, 17)
        Me.chkPW.TabIndex = 5
        Me.chkPW.Tag = "chkPASSWORTV"
        Me.chkPW.Text = "Passwort anzeigen"
        Me.chkPW.UseVisualStyleBackColor = True
        '
        'frmPasswort
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(263, 165)
        Me.Controls.Add(Me.chkPW)
        Me.Controls.Add(Me.lblEnde)
        Me.Controls.Add(Me.btn_Abbruch)
        Me.Controls.Add(Me.btn_Ok)
        Me.Controls.Add(Me.txt_Passwort)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmPasswort"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "frmPass"
        Me.Text = "Passwort erforderlich"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
