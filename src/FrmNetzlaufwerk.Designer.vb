<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetz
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNetz))
        Me.dgvHosts = New System.Windows.Forms.DataGridView()
        Me.COL_LW = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_Pfad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_PfadName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_Benutzer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_Passwort = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_chk_PW = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_chk_VPN = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_Status = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_Fehler = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.COL_ProfileScope = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuProfiles = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSetupShared = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddShared = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddPersonal = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparatorEntries = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEditProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisconnectProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparatorSettings = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllowPersonal = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChangePassword = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportProfiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblAW = New System.Windows.Forms.Label()
        Me.btnVerbinden = New System.Windows.Forms.Button()
        Me.btnBeenden = New System.Windows.Forms.Button()
        Me.tTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnTrennen = New System.Windows.Forms.Button()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.txtProgrammPW = New System.Windows.Forms.TextBox()
        Me.lblProgrammpasswort = New System.Windows.Forms.Label()
        Me.txtTimer = New System.Windows.Forms.TextBox()
        Me.lblTimer = New System.Windows.Forms.Label()
        Me.tExit = New System.Windows.Forms.Timer(Me.components)
        Me.lblUserAdmin = New System.Windows.Forms.Label()
        Me.lblAppElevated = New System.Windows.Forms.Label()
        Me.pbStatus = New System.Windows.Forms.ProgressBar()
        Me.cmbLanguage = New System.Windows.Forms.ComboBox()
        Me.tTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnPWSichtbar = New System.Windows.Forms.Button()
        Me.lblVPNIP = New System.Windows.Forms.Label()
        Me.txtVPNIP = New System.Windows.Forms.TextBox()
        Me.btnLog = New System.Windows.Forms.Button()
        CType(Me.dgvHosts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuProfiles.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvHosts
        '
        Me.dgvHosts.AllowUserToAddRows = False
        Me.dgvHosts.AllowUserToDeleteRows = False
        Me.dgvHosts.BackgroundColor = System.Drawing.SystemColors.HighlightText
        Me.dgvHosts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvHosts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.COL_LW, Me.COL_Pfad, Me.COL_PfadName, Me.COL_Benutzer, Me.COL_Passwort, Me.COL_chk_PW, Me.COL_chk_VPN, Me.COL_Status, Me.COL_Fehler, Me.ID, Me.COL_ProfileScope})
        Me.dgvHosts.ContextMenuStrip = Me.mnuProfiles
        Me.dgvHosts.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        resources.ApplyResources(Me.dgvHosts, "dgvHosts")
        Me.dgvHosts.MultiSelect = False
        Me.dgvHosts.Name = "dgvHosts"
        Me.dgvHosts.ReadOnly = True
        Me.dgvHosts.Tag = "dgvHOST"
        '
        'COL_LW
        '
        Me.COL_LW.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.COL_LW.FillWeight = 10.0!
        resources.ApplyResources(Me.COL_LW, "COL_LW")
        Me.COL_LW.Name = "COL_LW"
        Me.COL_LW.ReadOnly = True
        '
        'COL_Pfad
        '
        Me.COL_Pfad.FillWeight = 20.0!
        resources.ApplyResources(Me.COL_Pfad, "COL_Pfad")
        Me.COL_Pfad.Name = "COL_Pfad"
        Me.COL_Pfad.ReadOnly = True
        '
        'COL_PfadName
        '
        Me.COL_PfadName.FillWeight = 20.0!
        resources.ApplyResources(Me.COL_PfadName, "COL_PfadName")
        Me.COL_PfadName.Name = "COL_PfadName"
        Me.COL_PfadName.ReadOnly = True
        '
        'COL_Benutzer
        '
        resources.ApplyResources(Me.COL_Benutzer, "COL_Benutzer")
        Me.COL_Benutzer.Name = "COL_Benutzer"
        Me.COL_Benutzer.ReadOnly = True
        '
        'COL_Passwort
        '
        resources.ApplyResources(Me.COL_Passwort, "COL_Passwort")
        Me.COL_Passwort.Name = "COL_Passwort"
        Me.COL_Passwort.ReadOnly = True
        '
        'COL_chk_PW
        '
        resources.ApplyResources(Me.COL_chk_PW, "COL_chk_PW")
        Me.COL_chk_PW.Name = "COL_chk_PW"
        Me.COL_chk_PW.ReadOnly = True
        '
        'COL_chk_VPN
        '
        resources.ApplyResources(Me.COL_chk_VPN, "COL_chk_VPN")
        Me.COL_chk_VPN.Name = "COL_chk_VPN"
        Me.COL_chk_VPN.ReadOnly = True
        '
        'COL_Status
        '
        resources.ApplyResources(Me.COL_Status, "COL_Status")
        Me.COL_Status.Name = "COL_Status"
        Me.COL_Status.ReadOnly = True
        '
        'COL_Fehler
        '
        resources.ApplyResources(Me.COL_Fehler, "COL_Fehler")
        Me.COL_Fehler.Name = "COL_Fehler"
        Me.COL_Fehler.ReadOnly = True
        '
        'ID
        '
        resources.ApplyResources(Me.ID, "ID")
        Me.ID.Name = "ID"
        Me.ID.ReadOnly = True
        '
        'COL_ProfileScope
        '
        resources.ApplyResources(Me.COL_ProfileScope, "COL_ProfileScope")
        Me.COL_ProfileScope.Name = "COL_ProfileScope"
        Me.COL_ProfileScope.ReadOnly = True
        '
        'mnuProfiles
        '
        Me.mnuProfiles.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSetupShared, Me.mnuAddShared, Me.mnuAddPersonal, Me.mnuSeparatorEntries, Me.mnuEditProfile, Me.mnuDeleteProfile, Me.mnuDisconnectProfile, Me.mnuSeparatorSettings, Me.mnuAllowPersonal, Me.mnuChangePassword, Me.mnuImportProfiles})
        Me.mnuProfiles.Name = "mnuProfiles"
        resources.ApplyResources(Me.mnuProfiles, "mnuProfiles")
        '
        'mnuSetupShared
        '
        Me.mnuSetupShared.Name = "mnuSetupShared"
        resources.ApplyResources(Me.mnuSetupShared, "mnuSetupShared")
        Me.mnuSetupShared.Tag = "PROFILE_SETUP"
        '
        'mnuAddShared
        '
        Me.mnuAddShared.Name = "mnuAddShared"
        resources.ApplyResources(Me.mnuAddShared, "mnuAddShared")
        Me.mnuAddShared.Tag = "PROFILE_ADD_SHARED"
        '
        'mnuAddPersonal
        '
        Me.mnuAddPersonal.Name = "mnuAddPersonal"
        resources.ApplyResources(Me.mnuAddPersonal, "mnuAddPersonal")
        Me.mnuAddPersonal.Tag = "PROFILE_ADD_PERSONAL"
        '
        'mnuSeparatorEntries
        '
        Me.mnuSeparatorEntries.Name = "mnuSeparatorEntries"
        resources.ApplyResources(Me.mnuSeparatorEntries, "mnuSeparatorEntries")
        '
        'mnuEditProfile
        '
        Me.mnuEditProfile.Name = "mnuEditProfile"
        resources.ApplyResources(Me.mnuEditProfile, "mnuEditProfile")
        Me.mnuEditProfile.Tag = "PROFILE_EDIT"
        '
        'mnuDeleteProfile
        '
        Me.mnuDeleteProfile.Name = "mnuDeleteProfile"
        resources.ApplyResources(Me.mnuDeleteProfile, "mnuDeleteProfile")
        Me.mnuDeleteProfile.Tag = "PROFILE_DELETE"
        '
        'mnuDisconnectProfile
        '
        Me.mnuDisconnectProfile.Name = "mnuDisconnectProfile"
        resources.ApplyResources(Me.mnuDisconnectProfile, "mnuDisconnectProfile")
        Me.mnuDisconnectProfile.Tag = "PROFILE_DISCONNECT"
        '
        'mnuSeparatorSettings
        '
        Me.mnuSeparatorSettings.Name = "mnuSeparatorSettings"
        resources.ApplyResources(Me.mnuSeparatorSettings, "mnuSeparatorSettings")
        '
        'mnuAllowPersonal
        '
        Me.mnuAllowPersonal.Name = "mnuAllowPersonal"
        resources.ApplyResources(Me.mnuAllowPersonal, "mnuAllowPersonal")
        Me.mnuAllowPersonal.Tag = "PROFILE_ALLOW_PERSONAL"
        '
        'mnuChangePassword
        '
        Me.mnuChangePassword.Name = "mnuChangePassword"
        resources.ApplyResources(Me.mnuChangePassword, "mnuChangePassword")
        Me.mnuChangePassword.Tag = "PROFILE_CHANGE_PASSWORD"
        '
        'mnuImportProfiles
        '
        Me.mnuImportProfiles.Name = "mnuImportProfiles"
        resources.ApplyResources(Me.mnuImportProfiles, "mnuImportProfiles")
        Me.mnuImportProfiles.Tag = "PROFILE_IMPORT"
        '
        'lblAW
        '
        resources.ApplyResources(Me.lblAW, "lblAW")
        Me.lblAW.Name = "lblAW"
        Me.lblAW.Tag = "lblAW"
        '
        'btnVerbinden
        '
        resources.ApplyResources(Me.btnVerbinden, "btnVerbinden")
        Me.btnVerbinden.Name = "btnVerbinden"
        Me.btnVerbinden.Tag = "btnVERBINDEN"
        Me.btnVerbinden.UseVisualStyleBackColor = True
        '
        'btnBeenden
        '
        resources.ApplyResources(Me.btnBeenden, "btnBeenden")
        Me.btnBeenden.Name = "btnBeenden"
        Me.btnBeenden.Tag = "btnBEENDEN"
        Me.btnBeenden.UseVisualStyleBackColor = True
        '
        'tTip
        '
        Me.tTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'btnTrennen
        '
        resources.ApplyResources(Me.btnTrennen, "btnTrennen")
        Me.btnTrennen.Name = "btnTrennen"
        Me.btnTrennen.Tag = "btnTRENNEN"
        Me.btnTrennen.UseVisualStyleBackColor = True
        '
        'lblTime
        '
        resources.ApplyResources(Me.lblTime, "lblTime")
        Me.lblTime.Name = "lblTime"
        '
        'txtProgrammPW
        '
        resources.ApplyResources(Me.txtProgrammPW, "txtProgrammPW")
        Me.txtProgrammPW.Name = "txtProgrammPW"
        Me.txtProgrammPW.ReadOnly = True
        '
        'lblProgrammpasswort
        '
        resources.ApplyResources(Me.lblProgrammpasswort, "lblProgrammpasswort")
        Me.lblProgrammpasswort.Name = "lblProgrammpasswort"
        Me.lblProgrammpasswort.Tag = "lblProgPW"
        '
        'txtTimer
        '
        resources.ApplyResources(Me.txtTimer, "txtTimer")
        Me.txtTimer.Name = "txtTimer"
        '
        'lblTimer
        '
        resources.ApplyResources(Me.lblTimer, "lblTimer")
        Me.lblTimer.Name = "lblTimer"
        Me.lblTimer.Tag = "lblTimer"
        '
        'tExit
        '
        Me.tExit.Interval = 1000
        '
        'lblUserAdmin
        '
        resources.ApplyResources(Me.lblUserAdmin, "lblUserAdmin")
        Me.lblUserAdmin.Name = "lblUserAdmin"
        Me.lblUserAdmin.Tag = "lblUSERADMIN"
        '
        'lblAppElevated
        '
        resources.ApplyResources(Me.lblAppElevated, "lblAppElevated")
        Me.lblAppElevated.Name = "lblAppElevated"
        Me.lblAppElevated.Tag = "lblAppEle"
        '
        'pbStatus
        '
        Me.pbStatus.BackColor = System.Drawing.Color.Lime
        Me.pbStatus.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbStatus.ForeColor = System.Drawing.Color.Red
        resources.ApplyResources(Me.pbStatus, "pbStatus")
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbStatus.Tag = "pbSTATUS"
        '
        'cmbLanguage
        '
        Me.cmbLanguage.BackColor = System.Drawing.SystemColors.Control
        Me.cmbLanguage.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLanguage.DropDownWidth = 45
        resources.ApplyResources(Me.cmbLanguage, "cmbLanguage")
        Me.cmbLanguage.FormattingEnabled = True
        Me.cmbLanguage.Name = "cmbLanguage"
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'btnPWSichtbar
        '
        Me.btnPWSichtbar.BackColor = System.Drawing.Color.White
        Me.btnPWSichtbar.BackgroundImage = My.Resources.Resources.zahnrad
        resources.ApplyResources(Me.btnPWSichtbar, "btnPWSichtbar")
        Me.btnPWSichtbar.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnPWSichtbar.FlatAppearance.BorderSize = 0
        Me.btnPWSichtbar.ForeColor = System.Drawing.SystemColors.ButtonFace
        Me.btnPWSichtbar.Name = "btnPWSichtbar"
        Me.btnPWSichtbar.Tag = "PROFILE_MANAGE"
        Me.btnPWSichtbar.UseVisualStyleBackColor = False
        '
        'lblVPNIP
        '
        resources.ApplyResources(Me.lblVPNIP, "lblVPNIP")
        Me.lblVPNIP.Name = "lblVPNIP"
        Me.lblVPNIP.Tag = "lblVPNIP"
        '
        'txtVPNIP
        '
        resources.ApplyResources(Me.txtVPNIP, "txtVPNIP")
        Me.txtVPNIP.Name = "txtVPNIP"
        '
        'btnLog
        '
        Me.btnLog.BackColor = System.Drawing.Color.White
        Me.btnLog.BackgroundImage = My.Resources.Resources.Logfile
        resources.ApplyResources(Me.btnLog, "btnLog")
        Me.btnLog.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnLog.FlatAppearance.BorderSize = 0
        Me.btnLog.ForeColor = System.Drawing.SystemColors.ButtonFace
        Me.btnLog.Name = "btnLog"
        Me.btnLog.UseVisualStyleBackColor = False
        '
        'frmNetz
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnLog)
        Me.Controls.Add(Me.lblVPNIP)
        Me.Controls.Add(Me.txtVPNIP)
        Me.Controls.Add(Me.cmbLanguage)
        Me.Controls.Add(Me.pbStatus)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblAppElevated)
        Me.Controls.Add(Me.lblUserAdmin)
        Me.Controls.Add(Me.btnTrennen)
        Me.Controls.Add(Me.btnPWSichtbar)
        Me.Controls.Add(Me.lblTimer)
        Me.Controls.Add(Me.txtTimer)
        Me.Controls.Add(Me.lblProgrammpasswort)
        Me.Controls.Add(Me.txtProgrammPW)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.btnBeenden)
        Me.Controls.Add(Me.btnVerbinden)
        Me.Controls.Add(Me.lblAW)
        Me.Controls.Add(Me.dgvHosts)
        Me.KeyPreview = True
        Me.Name = "frmNetz"
        CType(Me.dgvHosts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuProfiles.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAW As Label
    Friend WithEvents btnVerbinden As Button
    Friend WithEvents btnBeenden As Button
    Friend WithEvents tTip As ToolTip
    Friend WithEvents btnTrennen As Button
    Friend WithEvents lblTime As Label
    Private WithEvents dgvHosts As DataGridView
    Friend WithEvents txtProgrammPW As TextBox
    Friend WithEvents lblProgrammpasswort As Label
    Friend WithEvents txtTimer As TextBox
    Friend WithEvents lblTimer As Label
    Friend WithEvents tExit As Timer
    Friend WithEvents btnPWSichtbar As Button
    Friend WithEvents lblUserAdmin As Label
    Friend WithEvents lblAppElevated As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents pbStatus As ProgressBar
    Friend WithEvents cmbLanguage As ComboBox
    Friend WithEvents tTip1 As ToolTip
    Friend WithEvents lblVPNIP As Label
    Friend WithEvents txtVPNIP As TextBox
    Friend WithEvents COL_LW As DataGridViewTextBoxColumn
    Friend WithEvents COL_Pfad As DataGridViewTextBoxColumn
    Friend WithEvents COL_PfadName As DataGridViewTextBoxColumn
    Friend WithEvents COL_Benutzer As DataGridViewTextBoxColumn
    Friend WithEvents COL_Passwort As DataGridViewTextBoxColumn
    Friend WithEvents COL_chk_PW As DataGridViewTextBoxColumn
    Friend WithEvents COL_chk_VPN As DataGridViewTextBoxColumn
    Friend WithEvents COL_Status As DataGridViewTextBoxColumn
    Friend WithEvents COL_Fehler As DataGridViewTextBoxColumn
    Friend WithEvents ID As DataGridViewTextBoxColumn
    Friend WithEvents btnLog As Button
    Friend WithEvents mnuProfiles As ContextMenuStrip
    Friend WithEvents mnuSetupShared As ToolStripMenuItem
    Friend WithEvents mnuAddShared As ToolStripMenuItem
    Friend WithEvents mnuAddPersonal As ToolStripMenuItem
    Friend WithEvents mnuSeparatorEntries As ToolStripSeparator
    Friend WithEvents mnuEditProfile As ToolStripMenuItem
    Friend WithEvents mnuDeleteProfile As ToolStripMenuItem
    Friend WithEvents mnuDisconnectProfile As ToolStripMenuItem
    Friend WithEvents mnuSeparatorSettings As ToolStripSeparator
    Friend WithEvents mnuAllowPersonal As ToolStripMenuItem
    Friend WithEvents mnuChangePassword As ToolStripMenuItem
    Friend WithEvents mnuImportProfiles As ToolStripMenuItem
    Friend WithEvents COL_ProfileScope As DataGridViewTextBoxColumn
End Class
