<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormVerifyDatabase
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonExit As System.Windows.Forms.Button
    Friend WithEvents LabelIntro As System.Windows.Forms.Label
    Friend WithEvents LabelStatus As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImageListStat As System.Windows.Forms.ImageList
    Friend WithEvents ListViewTables As System.Windows.Forms.ListView
    Friend WithEvents PanelResults As System.Windows.Forms.Panel
    Friend WithEvents ButtonUpdateDB As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ButtonRescan As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormVerifyDatabase))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.LabelStatus = New System.Windows.Forms.Label
        Me.ButtonExit = New System.Windows.Forms.Button
        Me.LabelIntro = New System.Windows.Forms.Label
        Me.PanelResults = New System.Windows.Forms.Panel
        Me.ButtonDBPreview = New System.Windows.Forms.Button
        Me.ButtonRescan = New System.Windows.Forms.Button
        Me.ButtonUpdateDB = New System.Windows.Forms.Button
        Me.ListViewTables = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ImageListStat = New System.Windows.Forms.ImageList(Me.components)
        Me.DBGroupBox = New System.Windows.Forms.GroupBox
        Me.srcDatabases = New System.Windows.Forms.ComboBox
        Me.srcPWD = New System.Windows.Forms.TextBox
        Me.srcLogin = New System.Windows.Forms.TextBox
        Me.srcServer = New System.Windows.Forms.ComboBox
        Me.label4 = New System.Windows.Forms.Label
        Me.label3 = New System.Windows.Forms.Label
        Me.label2 = New System.Windows.Forms.Label
        Me.label1 = New System.Windows.Forms.Label
        Me.BtnServers = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.trgDatabase = New System.Windows.Forms.ComboBox
        Me.trgPwd = New System.Windows.Forms.TextBox
        Me.trgLogin = New System.Windows.Forms.TextBox
        Me.trgServer = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.ButtonSrv = New System.Windows.Forms.Button
        Me.DirtyChecker1 = New Zalrano.Lea.Controls.DirtyChecker(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.GroupBox1.SuspendLayout()
        Me.PanelResults.SuspendLayout()
        Me.DBGroupBox.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox1.Controls.Add(Me.LabelStatus)
        Me.GroupBox1.Controls.Add(Me.ButtonExit)
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.GroupBox1, False)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.GroupBox1.Location = New System.Drawing.Point(0, 379)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(830, 38)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        '
        'LabelStatus
        '
        Me.LabelStatus.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.LabelStatus, False)
        Me.LabelStatus.Location = New System.Drawing.Point(4, 16)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(732, 18)
        Me.LabelStatus.TabIndex = 3
        '
        'ButtonExit
        '
        Me.ButtonExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonExit.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.ButtonExit, False)
        Me.ButtonExit.Location = New System.Drawing.Point(742, 11)
        Me.ButtonExit.Name = "ButtonExit"
        Me.ButtonExit.Size = New System.Drawing.Size(80, 23)
        Me.ButtonExit.TabIndex = 2
        Me.ButtonExit.Text = "E&xit"
        Me.ButtonExit.UseVisualStyleBackColor = False
        '
        'LabelIntro
        '
        Me.LabelIntro.BackColor = System.Drawing.Color.Transparent
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.LabelIntro, False)
        Me.LabelIntro.Location = New System.Drawing.Point(2, 3)
        Me.LabelIntro.Name = "LabelIntro"
        Me.LabelIntro.Size = New System.Drawing.Size(652, 37)
        Me.LabelIntro.TabIndex = 4
        Me.LabelIntro.Text = resources.GetString("LabelIntro.Text")
        '
        'PanelResults
        '
        Me.PanelResults.BackColor = System.Drawing.SystemColors.Control
        Me.PanelResults.Controls.Add(Me.ButtonDBPreview)
        Me.PanelResults.Controls.Add(Me.ButtonRescan)
        Me.PanelResults.Controls.Add(Me.ButtonUpdateDB)
        Me.PanelResults.Controls.Add(Me.ListViewTables)
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.PanelResults, False)
        Me.PanelResults.Location = New System.Drawing.Point(388, 38)
        Me.PanelResults.Name = "PanelResults"
        Me.PanelResults.Size = New System.Drawing.Size(442, 343)
        Me.PanelResults.TabIndex = 8
        '
        'ButtonDBPreview
        '
        Me.ButtonDBPreview.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.ButtonDBPreview, False)
        Me.ButtonDBPreview.Enabled = False
        Me.ButtonDBPreview.Location = New System.Drawing.Point(280, 309)
        Me.ButtonDBPreview.Name = "ButtonDBPreview"
        Me.ButtonDBPreview.Size = New System.Drawing.Size(75, 23)
        Me.ButtonDBPreview.TabIndex = 1
        Me.ButtonDBPreview.Text = "Preview"
        Me.ButtonDBPreview.UseVisualStyleBackColor = False
        '
        'ButtonRescan
        '
        Me.ButtonRescan.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.ButtonRescan, False)
        Me.ButtonRescan.Location = New System.Drawing.Point(202, 309)
        Me.ButtonRescan.Name = "ButtonRescan"
        Me.ButtonRescan.Size = New System.Drawing.Size(75, 23)
        Me.ButtonRescan.TabIndex = 0
        Me.ButtonRescan.Text = "Scan"
        Me.ButtonRescan.UseVisualStyleBackColor = False
        '
        'ButtonUpdateDB
        '
        Me.ButtonUpdateDB.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.ButtonUpdateDB, False)
        Me.ButtonUpdateDB.Enabled = False
        Me.ButtonUpdateDB.Location = New System.Drawing.Point(358, 309)
        Me.ButtonUpdateDB.Name = "ButtonUpdateDB"
        Me.ButtonUpdateDB.Size = New System.Drawing.Size(75, 23)
        Me.ButtonUpdateDB.TabIndex = 2
        Me.ButtonUpdateDB.Text = "Update"
        Me.ButtonUpdateDB.UseVisualStyleBackColor = False
        '
        'ListViewTables
        '
        Me.ListViewTables.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.ListViewTables.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewTables.Location = New System.Drawing.Point(14, 9)
        Me.ListViewTables.MultiSelect = False
        Me.ListViewTables.Name = "ListViewTables"
        Me.ListViewTables.Size = New System.Drawing.Size(418, 286)
        Me.ListViewTables.SmallImageList = Me.ImageListStat
        Me.ListViewTables.StateImageList = Me.ImageListStat
        Me.ListViewTables.TabIndex = 0
        Me.ListViewTables.UseCompatibleStateImageBehavior = False
        Me.ListViewTables.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Table"
        Me.ColumnHeader1.Width = 250
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Result"
        Me.ColumnHeader2.Width = 97
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Type"
        Me.ColumnHeader3.Width = 63
        '
        'ImageListStat
        '
        Me.ImageListStat.ImageStream = CType(resources.GetObject("ImageListStat.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListStat.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageListStat.Images.SetKeyName(0, "")
        Me.ImageListStat.Images.SetKeyName(1, "")
        Me.ImageListStat.Images.SetKeyName(2, "")
        Me.ImageListStat.Images.SetKeyName(3, "")
        '
        'DBGroupBox
        '
        Me.DBGroupBox.BackColor = System.Drawing.SystemColors.Control
        Me.DBGroupBox.Controls.Add(Me.srcDatabases)
        Me.DBGroupBox.Controls.Add(Me.srcPWD)
        Me.DBGroupBox.Controls.Add(Me.srcLogin)
        Me.DBGroupBox.Controls.Add(Me.srcServer)
        Me.DBGroupBox.Controls.Add(Me.label4)
        Me.DBGroupBox.Controls.Add(Me.label3)
        Me.DBGroupBox.Controls.Add(Me.label2)
        Me.DBGroupBox.Controls.Add(Me.label1)
        Me.DBGroupBox.Controls.Add(Me.BtnServers)
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.DBGroupBox, False)
        Me.DBGroupBox.Location = New System.Drawing.Point(-1, 38)
        Me.DBGroupBox.Name = "DBGroupBox"
        Me.DBGroupBox.Size = New System.Drawing.Size(391, 176)
        Me.DBGroupBox.TabIndex = 9
        Me.DBGroupBox.TabStop = False
        Me.DBGroupBox.Text = "Source Database "
        '
        'srcDatabases
        '
        Me.srcDatabases.FormattingEnabled = True
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.srcDatabases, False)
        Me.srcDatabases.Location = New System.Drawing.Point(76, 90)
        Me.srcDatabases.Name = "srcDatabases"
        Me.srcDatabases.Size = New System.Drawing.Size(192, 21)
        Me.srcDatabases.TabIndex = 16
        '
        'srcPWD
        '
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.srcPWD, True)
        Me.srcPWD.Location = New System.Drawing.Point(76, 64)
        Me.srcPWD.Name = "srcPWD"
        Me.srcPWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.srcPWD.Size = New System.Drawing.Size(142, 20)
        Me.srcPWD.TabIndex = 2
        '
        'srcLogin
        '
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.srcLogin, True)
        Me.srcLogin.Location = New System.Drawing.Point(76, 39)
        Me.srcLogin.Name = "srcLogin"
        Me.srcLogin.Size = New System.Drawing.Size(142, 20)
        Me.srcLogin.TabIndex = 1
        '
        'srcServer
        '
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.srcServer, True)
        Me.srcServer.Location = New System.Drawing.Point(76, 14)
        Me.srcServer.Name = "srcServer"
        Me.srcServer.Size = New System.Drawing.Size(194, 21)
        Me.srcServer.TabIndex = 0
        '
        'label4
        '
        Me.label4.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.label4, False)
        Me.label4.Location = New System.Drawing.Point(12, 66)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(60, 16)
        Me.label4.TabIndex = 14
        Me.label4.Text = "Password :"
        Me.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'label3
        '
        Me.label3.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.label3, False)
        Me.label3.Location = New System.Drawing.Point(30, 40)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(42, 16)
        Me.label3.TabIndex = 13
        Me.label3.Text = "Login :"
        Me.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'label2
        '
        Me.label2.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.label2, False)
        Me.label2.Location = New System.Drawing.Point(12, 90)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(60, 16)
        Me.label2.TabIndex = 15
        Me.label2.Text = "Database :"
        Me.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'label1
        '
        Me.label1.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.label1, False)
        Me.label1.Location = New System.Drawing.Point(26, 16)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(46, 16)
        Me.label1.TabIndex = 12
        Me.label1.Text = "Server :"
        Me.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BtnServers
        '
        Me.BtnServers.BackColor = System.Drawing.SystemColors.Control
        Me.BtnServers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.BtnServers, False)
        Me.BtnServers.Location = New System.Drawing.Point(274, 14)
        Me.BtnServers.Name = "BtnServers"
        Me.BtnServers.Size = New System.Drawing.Size(108, 22)
        Me.BtnServers.TabIndex = 4
        Me.BtnServers.Text = "Get Servers List"
        Me.BtnServers.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox2.Controls.Add(Me.trgDatabase)
        Me.GroupBox2.Controls.Add(Me.trgPwd)
        Me.GroupBox2.Controls.Add(Me.trgLogin)
        Me.GroupBox2.Controls.Add(Me.trgServer)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.ButtonSrv)
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.GroupBox2, False)
        Me.GroupBox2.Location = New System.Drawing.Point(0, 215)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(391, 170)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Target Database "
        '
        'trgDatabase
        '
        Me.trgDatabase.FormattingEnabled = True
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.trgDatabase, False)
        Me.trgDatabase.Location = New System.Drawing.Point(76, 90)
        Me.trgDatabase.Name = "trgDatabase"
        Me.trgDatabase.Size = New System.Drawing.Size(194, 21)
        Me.trgDatabase.TabIndex = 16
        '
        'trgPwd
        '
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.trgPwd, True)
        Me.trgPwd.Location = New System.Drawing.Point(76, 64)
        Me.trgPwd.Name = "trgPwd"
        Me.trgPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.trgPwd.Size = New System.Drawing.Size(142, 20)
        Me.trgPwd.TabIndex = 2
        '
        'trgLogin
        '
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.trgLogin, True)
        Me.trgLogin.Location = New System.Drawing.Point(76, 39)
        Me.trgLogin.Name = "trgLogin"
        Me.trgLogin.Size = New System.Drawing.Size(142, 20)
        Me.trgLogin.TabIndex = 1
        '
        'trgServer
        '
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.trgServer, True)
        Me.trgServer.Location = New System.Drawing.Point(76, 14)
        Me.trgServer.Name = "trgServer"
        Me.trgServer.Size = New System.Drawing.Size(194, 21)
        Me.trgServer.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.Label5, False)
        Me.Label5.Location = New System.Drawing.Point(12, 66)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 16)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Password :"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.Label6, False)
        Me.Label6.Location = New System.Drawing.Point(30, 40)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(42, 16)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Login :"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.Label7, False)
        Me.Label7.Location = New System.Drawing.Point(12, 90)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(60, 16)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Database :"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.Label8, False)
        Me.Label8.Location = New System.Drawing.Point(26, 16)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(46, 16)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Server :"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ButtonSrv
        '
        Me.ButtonSrv.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonSrv.Cursor = System.Windows.Forms.Cursors.Hand
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me.ButtonSrv, False)
        Me.ButtonSrv.Location = New System.Drawing.Point(274, 14)
        Me.ButtonSrv.Name = "ButtonSrv"
        Me.ButtonSrv.Size = New System.Drawing.Size(108, 22)
        Me.ButtonSrv.TabIndex = 4
        Me.ButtonSrv.Text = "Get Servers List"
        Me.ButtonSrv.UseVisualStyleBackColor = False
        '
        'DirtyChecker1
        '
        Me.DirtyChecker1.LastDirty = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(662, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(168, 29)
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'FormVerifyDatabase
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.CancelButton = Me.ButtonExit
        Me.ClientSize = New System.Drawing.Size(830, 417)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.DBGroupBox)
        Me.Controls.Add(Me.PanelResults)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.LabelIntro)
        Me.DirtyChecker1.SetDirtyCheckingEnabled(Me, False)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormVerifyDatabase"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Zalrano Lea Production Tracking System - Database Verification Wizard"
        Me.GroupBox1.ResumeLayout(False)
        Me.PanelResults.ResumeLayout(False)
        Me.DBGroupBox.ResumeLayout(False)
        Me.DBGroupBox.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents DBGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents srcPWD As System.Windows.Forms.TextBox
    Friend WithEvents srcLogin As System.Windows.Forms.TextBox
    Friend WithEvents srcServer As System.Windows.Forms.ComboBox
    Friend WithEvents label4 As System.Windows.Forms.Label
    Friend WithEvents label3 As System.Windows.Forms.Label
    Friend WithEvents label2 As System.Windows.Forms.Label
    Friend WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents BtnServers As System.Windows.Forms.Button
    Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents trgPwd As System.Windows.Forms.TextBox
    Friend WithEvents trgLogin As System.Windows.Forms.TextBox
    Friend WithEvents trgServer As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents ButtonSrv As System.Windows.Forms.Button
    Friend WithEvents DirtyChecker1 As Zalrano.Lea.Controls.DirtyChecker
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents srcDatabases As System.Windows.Forms.ComboBox
    Friend WithEvents trgDatabase As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ButtonDBPreview As System.Windows.Forms.Button

End Class
