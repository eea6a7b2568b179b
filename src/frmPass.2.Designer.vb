<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPass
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
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtConfirm = New System.Windows.Forms.TextBox()
        Me.TxtNew = New System.Windows.Forms.TextBox()
        Me.TxtOld = New System.Windows.Forms.TextBox()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.lblPASSWIEDERF = New System.Windows.Forms.Label()
        Me.lblNEUPASSWE = New System.Windows.Forms.Label()
        Me.lblALTPASSWF = New System.Windows.Forms.Label()
        Me.lblALTPASSWA = New System.Windows.Forms.Label()
        Me.chkPW = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(72, 129)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 15
        Me.BtnCancel.Tag = "btnABBRUCH"
        Me.BtnCancel.Text = "Abbruch"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 77)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(144, 13)
        Me.Label3.TabIndex = 14
        Me.Label3.Tag = "lblPASSWIEDERN"
        Me.Label3.Text = "Neues Passwort wiederholen"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(84, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Tag = "lblNEUPASSW"
        Me.Label2.Text = "Neues Passwort"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Tag = "lblALTPASSW"
        Me.Label1.Text = "Altes Passwort"
        '
        'TxtConfirm
        '
        Me.TxtConfirm.Location = New System.Drawing.Point(153, 74)
        Me.TxtConfirm.Name = "TxtConfirm"
        Me.TxtConfirm.Size = New System.Drawing.Size(100, 20)
        Me.TxtConfirm.TabIndex = 11
        '
        'TxtNew
        '
        Me.TxtNew.Location = New System.Drawing.Point(153, 45)
        Me.TxtNew.Name = "TxtNew"
        Me.TxtNew.Size = New System.Drawing.Size(100, 20)
        Me.TxtNew.TabIndex = 10
        '
        'TxtOld
        '
        Me.TxtOld.Location = New System.Drawing.Point(153, 16)
        Me.TxtOld.Name = "TxtOld"
        Me.TxtOld.Size = New System.Drawing.Size(100, 20)
        Me.TxtOld.TabIndex = 9
        '
        'BtnOk
        '
        Me.BtnOk.Location = New System.Drawing.Point(178, 129)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 8
        Me.BtnOk.Tag = "btnOK"
        Me.BtnOk.Text = "Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'lblPASSWIEDERF
        '
        Me.lblPASSWIEDERF.AutoSize = True
        Me.lblPASSWIEDERF.Location = New System.Drawing.Point(286, 81)
        Me.lblPASSWIEDERF.Name = "lblPASSWIEDERF"
        Me.lblPASSWIEDERF.Size = New System.Drawing.Size(256, 13)
        Me.lblPASSWIEDERF.TabIndex = 18
        Me.lblPASSWIEDERF.Tag = "lblPASSWIEDERF"
        Me.lblPASSWIEDERF.Text = "Die beiden neuen Passwörter stimmen nicht Überein."
        '
        'lblNEUPASSWE
        '
        Me.lblNEUPASSWE.AutoSize = True
        Me.lblNEUPASSWE.Location = New System.Drawing.Point(346, 52)
        Me.lblNEUPASSWE.Name = "lblNEUPASSWE"
        Me.lblNEUPASSWE.Size = New System.Drawing.Size(173, 13)
        Me.lblNEUPASSWE.TabIndex = 17
        Me.lblNEUPASSWE.Tag = "lblNEUPASSWE"
        Me.lblNEUPASSWE.Text = "Bitte ein neues Passwort eingeben."
        '
        'lblALTPASSWF
        '
        Me.lblALTPASSWF.AutoSize = True
        Me.lblALTPASSWF.Location = New System.Drawing.Point(354, 23)
        Me.lblALTPASSWF.Name = "lblALTPASSWF"
        Me.lblALTPASSWF.Size = New System.Drawing.Size(136, 13)
        Me.lblALTPASSWF.TabIndex = 16
        Me.lblALTPASSWF.Tag = "lblALTPASSWF"
        Me.lblALTPASSWF.Text = "Das alte Passwort ist falsch"
        '
        'lblALTPASSWA
        '
        Me.lblALTPASSWA.AutoSize = True
        Me.lblALTPASSWA.Location = New System.Drawing.Point(318, 115)
        Me.lblALTPASSWA.Name = "lblALTPASSWA"
        Me.lblALTPASSWA.Size = New System.Drawing.Size(86, 13)
        Me.lblALTPASSWA.TabIndex = 19
        Me.lblALTPASSWA.Tag = "lblALTPASSWA"
        Me.lblALTPASSWA.Text = "Passwort ändern"
        '
        'chkPW
        '
        Me.chkPW.AutoSize = True
        Me.chkPW.Location = New System.Drawing.Point(6, 105)
        Me.chkPW.Name = "chkPW"
        Me.chkPW.Size = New System.Drawing.Size(115, 17)
        Me.chkPW.TabIndex = 20
        Me.chkPW.Tag = "chkPASSWORTV"
        Me.chkPW.Text = "Passwort anzeigen"
        Me.chkPW.UseVisualStyleBackColor = True
        '
        'frmPass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(395, 168)
        Me.Controls.Add(Me.chkPW)
        Me.Controls.Add(Me.lblALTPASSWA)
        Me.Controls.Add(Me.lblPASSWIEDERF)
        Me.Controls.Add(Me.lblNEUPASSWE)
        Me.Controls.Add(Me.lblALTPASSWF)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxtConfirm)
        Me.Controls.Add(Me.TxtNew)
        Me.Controls.Add(Me.TxtOld)
        Me.Controls.Add(Me.BtnOk)
        Me.Name = "frmPass"
        Me.Text = "Passwort"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
