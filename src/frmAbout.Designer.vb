<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.txtBoxES = New System.Windows.Forms.TextBox()
        Me.txtBoxEN = New System.Windows.Forms.TextBox()
        Me.txtBoxFR = New System.Windows.Forms.TextBox()
        Me.txtBoxDE = New System.Windows.Forms.TextBox()
        Me.pnlStars = New System.Windows.Forms.Panel()
        Me.ScrollerA1 = New Global.Netzlaufwerk.ExtendedComponents.ScrollerA()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.ForeColor = System.Drawing.Color.Black
        Me.TextBox1.Location = New System.Drawing.Point(391, 395)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(185, 155)
        Me.TextBox1.TabIndex = 9
        '
        'txtBoxES
        '
        Me.txtBoxES.Location = New System.Drawing.Point(1037, 118)
        Me.txtBoxES.Multiline = True
        Me.txtBoxES.Name = "txtBoxES"
        Me.txtBoxES.Size = New System.Drawing.Size(166, 271)
        Me.txtBoxES.TabIndex = 8
        Me.txtBoxES.Text = resources.GetString("txtBoxES.Text")
        Me.txtBoxES.Visible = False
        '
        'txtBoxEN
        '
        Me.txtBoxEN.Location = New System.Drawing.Point(854, 118)
        Me.txtBoxEN.Multiline = True
        Me.txtBoxEN.Name = "txtBoxEN"
        Me.txtBoxEN.Size = New System.Drawing.Size(166, 271)
        Me.txtBoxEN.TabIndex = 7
        Me.txtBoxEN.Text = resources.GetString("txtBoxEN.Text")
        Me.txtBoxEN.Visible = False
        '
        'txtBoxFR
        '
        Me.txtBoxFR.Location = New System.Drawing.Point(694, 118)
        Me.txtBoxFR.Multiline = True
        Me.txtBoxFR.Name = "txtBoxFR"
        Me.txtBoxFR.Size = New System.Drawing.Size(154, 271)
        Me.txtBoxFR.TabIndex = 6
        Me.txtBoxFR.Text = resources.GetString("txtBoxFR.Text")
        Me.txtBoxFR.Visible = False
        '
        'txtBoxDE
        '
        Me.txtBoxDE.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBoxDE.Location = New System.Drawing.Point(522, 118)
        Me.txtBoxDE.Multiline = True
        Me.txtBoxDE.Name = "txtBoxDE"
        Me.txtBoxDE.Size = New System.Drawing.Size(166, 271)
        Me.txtBoxDE.TabIndex = 5
        Me.txtBoxDE.Text = resources.GetString("txtBoxDE.Text")
        Me.txtBoxDE.Visible = False
        '
        'pnlStars
        '
        Me.pnlStars.BackColor = System.Drawing.Color.Black
        Me.pnlStars.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlStars.Location = New System.Drawing.Point(0, 0)
        Me.pnlStars.Name = "pnlStars"
        Me.pnlStars.Size = New System.Drawing.Size(1378, 634)
        Me.pnlStars.TabIndex = 10
        '
        'ScrollerA1
        '
        Me.ScrollerA1.ForeColor = System.Drawing.Color.White
        Me.ScrollerA1.Interval = 50
        Me.ScrollerA1.Location = New System.Drawing.Point(0, 0)
        Me.ScrollerA1.Name = "ScrollerA1"
        Me.ScrollerA1.Size = New System.Drawing.Size(350, 400)
        Me.ScrollerA1.TabIndex = 0
        Me.ScrollerA1.TextAlignment = System.Drawing.StringAlignment.Near
        Me.ScrollerA1.TextFont = New System.Drawing.Font("Arial", 20.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.ScrollerA1.TextToScroll = ""
        Me.ScrollerA1.TopPartSizePercent = 50
        Me.ScrollerA1.WithFog = False
        Me.ScrollerA1.WithStars = False
        '
        'frmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1378, 634)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.txtBoxES)
        Me.Controls.Add(Me.txtBoxEN)
        Me.Controls.Add(Me.txtBoxFR)
        Me.Controls.Add(Me.txtBoxDE)
        Me.Controls.Add(Me.ScrollerA1)
        Me.Controls.Add(Me.pnlStars)
        Me.Name = "frmAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmTest"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ScrollerA1 As ExtendedComponents.ScrollerA
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents txtBoxES As TextBox
    Friend WithEvents txtBoxEN As TextBox
    Friend WithEvents txtBoxFR As TextBox
    Friend WithEvents txtBoxDE As TextBox
    Friend WithEvents pnlStars As Panel
End Class
