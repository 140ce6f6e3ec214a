<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents mnuNull As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Public WithEvents tmrInterface As System.Windows.Forms.Timer
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents lblTraining As System.Windows.Forms.Label
    Public WithEvents lblTalkerStatus As System.Windows.Forms.Label
    Public WithEvents lblListenerStatus As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNull = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrInterface = New System.Windows.Forms.Timer(Me.components)
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtGeneExpertRemotePort = New System.Windows.Forms.TextBox()
        Me.txtGeneExpertLocalPort = New System.Windows.Forms.TextBox()
        Me.lblTraining = New System.Windows.Forms.Label()
        Me.hostsComboBox = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.KryptonLabel2 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.txtGeneExpertLocalIPAddress = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblListenerStatus = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.KryptonLabel1 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.txtGeneExpertRemoteIPAddress = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblTalkerStatus = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtAllowConnection = New System.Windows.Forms.TextBox()
        Me.chkHB = New System.Windows.Forms.CheckBox()
        Me.txtHours = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblTimeOut = New System.Windows.Forms.Label()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.DateTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Message = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Direction = New System.Windows.Forms.DataGridViewImageColumn()
        Me.gMessages = New ComponentFactory.Krypton.Toolkit.KryptonDataGridView()
        Me.cDateTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cMessage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cDirection = New System.Windows.Forms.DataGridViewImageColumn()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.MainMenu1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.gMessages, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(1050, 24)
        Me.MainMenu1.TabIndex = 32
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSaveSettings, Me.mnuNull, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuSaveSettings
        '
        Me.mnuSaveSettings.Name = "mnuSaveSettings"
        Me.mnuSaveSettings.Size = New System.Drawing.Size(143, 22)
        Me.mnuSaveSettings.Text = "Save Settings"
        '
        'mnuNull
        '
        Me.mnuNull.Name = "mnuNull"
        Me.mnuNull.Size = New System.Drawing.Size(140, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(143, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'tmrInterface
        '
        Me.tmrInterface.Enabled = True
        Me.tmrInterface.Interval = 3000
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(6, 63)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "IP Address"
        '
        'txtGeneExpertRemotePort
        '
        Me.txtGeneExpertRemotePort.Location = New System.Drawing.Point(66, 35)
        Me.txtGeneExpertRemotePort.Name = "txtGeneExpertRemotePort"
        Me.txtGeneExpertRemotePort.Size = New System.Drawing.Size(70, 20)
        Me.txtGeneExpertRemotePort.TabIndex = 34
        Me.txtGeneExpertRemotePort.Tag = "1"
        '
        'txtGeneExpertLocalPort
        '
        Me.txtGeneExpertLocalPort.Location = New System.Drawing.Point(66, 34)
        Me.txtGeneExpertLocalPort.Name = "txtGeneExpertLocalPort"
        Me.txtGeneExpertLocalPort.Size = New System.Drawing.Size(71, 20)
        Me.txtGeneExpertLocalPort.TabIndex = 33
        Me.txtGeneExpertLocalPort.Tag = "0"
        '
        'lblTraining
        '
        Me.lblTraining.BackColor = System.Drawing.Color.Yellow
        Me.lblTraining.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTraining.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTraining.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTraining.ForeColor = System.Drawing.Color.Red
        Me.lblTraining.Location = New System.Drawing.Point(702, 77)
        Me.lblTraining.Name = "lblTraining"
        Me.lblTraining.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTraining.Size = New System.Drawing.Size(304, 73)
        Me.lblTraining.TabIndex = 31
        Me.lblTraining.Text = "Test System"
        Me.lblTraining.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblTraining.Visible = False
        '
        'hostsComboBox
        '
        Me.hostsComboBox.Enabled = False
        Me.hostsComboBox.FormattingEnabled = True
        Me.hostsComboBox.Location = New System.Drawing.Point(1052, 116)
        Me.hostsComboBox.Name = "hostsComboBox"
        Me.hostsComboBox.Size = New System.Drawing.Size(127, 21)
        Me.hostsComboBox.TabIndex = 37
        Me.hostsComboBox.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.KryptonLabel2)
        Me.GroupBox1.Controls.Add(Me.txtGeneExpertLocalIPAddress)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lblListenerStatus)
        Me.GroupBox1.Controls.Add(Me.txtGeneExpertLocalPort)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 49)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(263, 100)
        Me.GroupBox1.TabIndex = 38
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "NetAcquire As Server"
        '
        'KryptonLabel2
        '
        Me.KryptonLabel2.Location = New System.Drawing.Point(46, 81)
        Me.KryptonLabel2.Name = "KryptonLabel2"
        Me.KryptonLabel2.Size = New System.Drawing.Size(181, 20)
        Me.KryptonLabel2.TabIndex = 49
        Me.KryptonLabel2.Values.Text = "NetAcquire IP address and Port"
        '
        'txtGeneExpertLocalIPAddress
        '
        Me.txtGeneExpertLocalIPAddress.Location = New System.Drawing.Point(66, 58)
        Me.txtGeneExpertLocalIPAddress.Name = "txtGeneExpertLocalIPAddress"
        Me.txtGeneExpertLocalIPAddress.Size = New System.Drawing.Size(130, 20)
        Me.txtGeneExpertLocalIPAddress.TabIndex = 37
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(26, 13)
        Me.Label1.TabIndex = 34
        Me.Label1.Text = "Port"
        '
        'lblListenerStatus
        '
        Me.lblListenerStatus.BackColor = System.Drawing.Color.White
        Me.lblListenerStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblListenerStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblListenerStatus.ForeColor = System.Drawing.Color.Yellow
        Me.lblListenerStatus.Image = My.Resources.Resources.notconnected_48
        Me.lblListenerStatus.Location = New System.Drawing.Point(202, 34)
        Me.lblListenerStatus.Name = "lblListenerStatus"
        Me.lblListenerStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblListenerStatus.Size = New System.Drawing.Size(48, 46)
        Me.lblListenerStatus.TabIndex = 1
        Me.lblListenerStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.KryptonLabel1)
        Me.GroupBox2.Controls.Add(Me.txtGeneExpertRemoteIPAddress)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.lblTalkerStatus)
        Me.GroupBox2.Controls.Add(Me.txtGeneExpertRemotePort)
        Me.GroupBox2.Location = New System.Drawing.Point(299, 48)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(258, 101)
        Me.GroupBox2.TabIndex = 39
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "NetAcquire As Client"
        '
        'KryptonLabel1
        '
        Me.KryptonLabel1.Location = New System.Drawing.Point(38, 82)
        Me.KryptonLabel1.Name = "KryptonLabel1"
        Me.KryptonLabel1.Size = New System.Drawing.Size(182, 20)
        Me.KryptonLabel1.TabIndex = 49
        Me.KryptonLabel1.Values.Text = "GeneExpert IP address and Port"
        '
        'txtGeneExpertRemoteIPAddress
        '
        Me.txtGeneExpertRemoteIPAddress.Location = New System.Drawing.Point(66, 61)
        Me.txtGeneExpertRemoteIPAddress.Name = "txtGeneExpertRemoteIPAddress"
        Me.txtGeneExpertRemoteIPAddress.Size = New System.Drawing.Size(123, 20)
        Me.txtGeneExpertRemoteIPAddress.TabIndex = 37
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(6, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 36
        Me.Label3.Text = "IP Address"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 35
        Me.Label2.Text = "Port"
        '
        'lblTalkerStatus
        '
        Me.lblTalkerStatus.BackColor = System.Drawing.Color.White
        Me.lblTalkerStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTalkerStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTalkerStatus.ForeColor = System.Drawing.Color.Yellow
        Me.lblTalkerStatus.Image = My.Resources.Resources.notconnected_48
        Me.lblTalkerStatus.Location = New System.Drawing.Point(195, 33)
        Me.lblTalkerStatus.Name = "lblTalkerStatus"
        Me.lblTalkerStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTalkerStatus.Size = New System.Drawing.Size(48, 46)
        Me.lblTalkerStatus.TabIndex = 48
        Me.lblTalkerStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.txtAllowConnection)
        Me.GroupBox3.Controls.Add(Me.chkHB)
        Me.GroupBox3.Controls.Add(Me.txtHours)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.lblTimeOut)
        Me.GroupBox3.Location = New System.Drawing.Point(1052, 3)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(227, 105)
        Me.GroupBox3.TabIndex = 40
        Me.GroupBox3.TabStop = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(14, -3)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(111, 13)
        Me.Label6.TabIndex = 39
        Me.Label6.Text = "Allow connection from"
        '
        'txtAllowConnection
        '
        Me.txtAllowConnection.Location = New System.Drawing.Point(127, -6)
        Me.txtAllowConnection.Name = "txtAllowConnection"
        Me.txtAllowConnection.Size = New System.Drawing.Size(92, 20)
        Me.txtAllowConnection.TabIndex = 38
        '
        'chkHB
        '
        Me.chkHB.AutoSize = True
        Me.chkHB.Checked = True
        Me.chkHB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkHB.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.chkHB.Location = New System.Drawing.Point(85, 46)
        Me.chkHB.Name = "chkHB"
        Me.chkHB.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkHB.Size = New System.Drawing.Size(132, 17)
        Me.chkHB.TabIndex = 31
        Me.chkHB.Text = "HeartBeat  LIS to BTC"
        Me.chkHB.UseVisualStyleBackColor = True
        '
        'txtHours
        '
        Me.txtHours.AcceptsReturn = True
        Me.txtHours.BackColor = System.Drawing.SystemColors.Window
        Me.txtHours.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtHours.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtHours.Location = New System.Drawing.Point(184, 20)
        Me.txtHours.MaxLength = 0
        Me.txtHours.Name = "txtHours"
        Me.txtHours.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtHours.Size = New System.Drawing.Size(35, 20)
        Me.txtHours.TabIndex = 29
        Me.txtHours.Text = "48"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(37, 22)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(149, 13)
        Me.Label9.TabIndex = 28
        Me.Label9.Text = "Eligibility Hours since Grouped"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(82, -24)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(96, 13)
        Me.Label4.TabIndex = 27
        Me.Label4.Text = "Timeout (0.1 Secs)"
        '
        'lblTimeOut
        '
        Me.lblTimeOut.BackColor = System.Drawing.SystemColors.Control
        Me.lblTimeOut.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTimeOut.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTimeOut.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTimeOut.Location = New System.Drawing.Point(184, -25)
        Me.lblTimeOut.Name = "lblTimeOut"
        Me.lblTimeOut.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTimeOut.Size = New System.Drawing.Size(35, 14)
        Me.lblTimeOut.TabIndex = 26
        Me.lblTimeOut.Text = "50"
        Me.lblTimeOut.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NetAcquire BTC interface"
        '
        'DateTime
        '
        Me.DateTime.HeaderText = "Date"
        Me.DateTime.Name = "DateTime"
        Me.DateTime.ReadOnly = True
        Me.DateTime.Width = 160
        '
        'Message
        '
        Me.Message.HeaderText = "Message"
        Me.Message.Name = "Message"
        Me.Message.ReadOnly = True
        Me.Message.Width = 700
        '
        'Direction
        '
        Me.Direction.HeaderText = ""
        Me.Direction.Name = "Direction"
        Me.Direction.ReadOnly = True
        '
        'gMessages
        '
        Me.gMessages.AllowUserToAddRows = False
        Me.gMessages.AllowUserToDeleteRows = False
        Me.gMessages.AllowUserToOrderColumns = True
        Me.gMessages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gMessages.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.cDateTime, Me.cMessage, Me.cDirection})
        Me.gMessages.Location = New System.Drawing.Point(12, 164)
        Me.gMessages.Name = "gMessages"
        Me.gMessages.ReadOnly = True
        Me.gMessages.Size = New System.Drawing.Size(1026, 362)
        Me.gMessages.TabIndex = 41
        '
        'cDateTime
        '
        Me.cDateTime.HeaderText = "Date"
        Me.cDateTime.Name = "cDateTime"
        Me.cDateTime.ReadOnly = True
        Me.cDateTime.Width = 160
        '
        'cMessage
        '
        Me.cMessage.HeaderText = "Message"
        Me.cMessage.Name = "cMessage"
        Me.cMessage.ReadOnly = True
        Me.cMessage.Width = 750
        '
        'cDirection
        '
        Me.cDirection.HeaderText = ""
        Me.cDirection.Name = "cDirection"
        Me.cDirection.ReadOnly = True
        Me.cDirection.Width = 50
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.GeneXpert1
        Me.PictureBox1.Location = New System.Drawing.Point(576, 31)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(120, 118)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 42
        Me.PictureBox1.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1050, 540)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.gMessages)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.hostsComboBox)
        Me.Controls.Add(Me.lblTraining)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(65, 49)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(635, 309)
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "NetAcquire --- GeneExpert Interface"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.gMessages, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtGeneExpertRemotePort As System.Windows.Forms.TextBox
    Friend WithEvents txtGeneExpertLocalPort As System.Windows.Forms.TextBox
    Friend WithEvents hostsComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtGeneExpertRemoteIPAddress As System.Windows.Forms.TextBox
    Public WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Public WithEvents txtHours As System.Windows.Forms.TextBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents lblTimeOut As System.Windows.Forms.Label
    Friend WithEvents mnuSaveSettings As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents chkHB As System.Windows.Forms.CheckBox
    Public WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtAllowConnection As System.Windows.Forms.TextBox
    Friend WithEvents txtGeneExpertLocalIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents DateTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Message As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Direction As System.Windows.Forms.DataGridViewImageColumn
    Private WithEvents gMessages As ComponentFactory.Krypton.Toolkit.KryptonDataGridView
    Friend WithEvents cDateTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cMessage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cDirection As System.Windows.Forms.DataGridViewImageColumn
    Private WithEvents PictureBox1 As PictureBox
    Private WithEvents KryptonLabel1 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Private WithEvents KryptonLabel2 As ComponentFactory.Krypton.Toolkit.KryptonLabel
End Class
