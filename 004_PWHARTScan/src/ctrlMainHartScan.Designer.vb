#Region "imports"
Imports System.ComponentModel
#End Region

Partial Public Class ctrlMainHartScan
    Inherits ctrlPWBase
#Region "Component Designer generated code"

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlMainHartScan))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblHeader = New System.Windows.Forms.Label
        Me.pnlFooter = New System.Windows.Forms.Panel
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnApply = New System.Windows.Forms.Button
        Me.pbProgress = New System.Windows.Forms.ProgressBar
        Me.btnStop = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.pnlTopology = New System.Windows.Forms.Panel
        Me.tbMain = New System.Windows.Forms.TabControl
        Me.tabTopology = New System.Windows.Forms.TabPage
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.pnlDTMInfo = New System.Windows.Forms.Panel
        Me.btnMatch = New System.Windows.Forms.Button
        Me.picIcon = New System.Windows.Forms.PictureBox
        Me.lstDTMInfo = New System.Windows.Forms.ListView
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.chDTMInfo = New System.Windows.Forms.ColumnHeader
        Me.chScanInfo = New System.Windows.Forms.ColumnHeader
        Me.chComments = New System.Windows.Forms.ColumnHeader
        Me.imgList = New System.Windows.Forms.ImageList(Me.components)
        Me.cbxDTMs = New System.Windows.Forms.ComboBox
        Me.trTopology = New System.Windows.Forms.TreeView
        Me.imgTree = New System.Windows.Forms.ImageList(Me.components)
        Me.tabSettings = New System.Windows.Forms.TabPage
        Me.pnlSettings = New System.Windows.Forms.Panel
        Me.grpCommDtm = New System.Windows.Forms.GroupBox
        Me.chkAutoScan = New System.Windows.Forms.CheckBox
        Me.chkConnectBefore = New System.Windows.Forms.CheckBox
        Me.chkCloseWindow = New System.Windows.Forms.CheckBox
        Me.chkMinimize = New System.Windows.Forms.CheckBox
        Me.grpFoundDevices = New System.Windows.Forms.GroupBox
        Me.chkConnectAfter = New System.Windows.Forms.CheckBox
        Me.chkUpload = New System.Windows.Forms.CheckBox
        Me.chkAddFound = New System.Windows.Forms.CheckBox
        Me.grpProject = New System.Windows.Forms.GroupBox
        Me.chkSaveAs = New System.Windows.Forms.CheckBox
        Me.txtProjectName = New System.Windows.Forms.TextBox
        Me.btnSavePath = New System.Windows.Forms.Button
        Me.imgContextMenu = New System.Windows.Forms.ImageList(Me.components)
        Me.tabAdvanced = New System.Windows.Forms.TabPage
        Me.pnlAdvancedSettings = New System.Windows.Forms.Panel
        Me.grpAdvanced = New System.Windows.Forms.GroupBox
        Me.rtfXml = New System.Windows.Forms.RichTextBox
        Me.chkAdditionalScan = New System.Windows.Forms.CheckBox
        Me.btnClearXml = New System.Windows.Forms.Button
        Me.btnLoadXml = New System.Windows.Forms.Button
        Me.tabLog = New System.Windows.Forms.TabPage
        Me.pnlLog = New System.Windows.Forms.Panel
        Me.grpLog = New System.Windows.Forms.GroupBox
        Me.rtfLog = New System.Windows.Forms.RichTextBox
        Me.btnClearLog = New System.Windows.Forms.Button
        Me.tabAbout = New System.Windows.Forms.TabPage
        Me.pnlAbout = New System.Windows.Forms.Panel
        Me.grpAbout = New System.Windows.Forms.GroupBox
        Me.picManufacturer = New System.Windows.Forms.PictureBox
        Me.txtAboutText = New System.Windows.Forms.TextBox
        Me.pnlInfo = New System.Windows.Forms.Panel
        Me.lstInfo = New System.Windows.Forms.ListView
        Me.Properties = New System.Windows.Forms.ColumnHeader
        Me.chOnlineScanData = New System.Windows.Forms.ColumnHeader
        Me.lblTitle = New System.Windows.Forms.Label
        Me.pnlHeader = New System.Windows.Forms.Panel
        Me.picOnlineIndicator = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picTimeOut = New System.Windows.Forms.PictureBox
        Me.lblProgressMessage = New System.Windows.Forms.Label
        Me.lblAction = New System.Windows.Forms.Label
        Me.tmrEffect = New System.Windows.Forms.Timer(Me.components)
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog
        Me.imgMenu = New System.Windows.Forms.ImageList(Me.components)
        Me.dlgOpenXml = New System.Windows.Forms.OpenFileDialog
        Me.tmrTimeOut = New System.Windows.Forms.Timer(Me.components)
        Me.imgTimeOut = New System.Windows.Forms.ImageList(Me.components)
        Me.tmrOnlineIndicator = New System.Timers.Timer
        Me.imgOnlineIndicator = New System.Windows.Forms.ImageList(Me.components)
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.ctrlScanAsync = New AsynchronizerLibrary.ctrlAsynchronizer
        Me.ctrlOnlineAsyncronizer = New AsynchronizerLibrary.ctrlAsynchronizer
        Me.ctrlFdtScanAsync = New AsynchronizerLibrary.ctrlAsynchronizer
        Me.pnlWaiting = New System.Windows.Forms.Panel
        Me.lblWaitingText = New System.Windows.Forms.Label
        Me.pnlWaitCancel = New System.Windows.Forms.Panel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.hlpMain = New System.Windows.Forms.HelpProvider
        Me.pnlFooter.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.pnlTopology.SuspendLayout()
        Me.tbMain.SuspendLayout()
        Me.tabTopology.SuspendLayout()
        Me.pnlDTMInfo.SuspendLayout()
        Me.tabSettings.SuspendLayout()
        Me.pnlSettings.SuspendLayout()
        Me.grpCommDtm.SuspendLayout()
        Me.grpFoundDevices.SuspendLayout()
        Me.grpProject.SuspendLayout()
        Me.tabAdvanced.SuspendLayout()
        Me.pnlAdvancedSettings.SuspendLayout()
        Me.grpAdvanced.SuspendLayout()
        Me.tabLog.SuspendLayout()
        Me.pnlLog.SuspendLayout()
        Me.grpLog.SuspendLayout()
        Me.tabAbout.SuspendLayout()
        Me.pnlAbout.SuspendLayout()
        Me.grpAbout.SuspendLayout()
        Me.pnlInfo.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        CType(Me.tmrOnlineIndicator, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlWaiting.SuspendLayout()
        Me.pnlWaitCancel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblHeader
        '
        Me.lblHeader.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblHeader.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblHeader.Location = New System.Drawing.Point(0, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(464, 64)
        Me.lblHeader.TabIndex = 0
        '
        'pnlFooter
        '
        Me.pnlFooter.Controls.Add(Me.btnHelp)
        Me.pnlFooter.Controls.Add(Me.btnApply)
        Me.pnlFooter.Controls.Add(Me.pbProgress)
        Me.pnlFooter.Controls.Add(Me.btnStop)
        Me.pnlFooter.Controls.Add(Me.btnStart)
        Me.pnlFooter.Location = New System.Drawing.Point(0, 360)
        Me.pnlFooter.Name = "pnlFooter"
        Me.pnlFooter.Size = New System.Drawing.Size(512, CFOOTER_HEIGHT)
        Me.pnlFooter.TabIndex = 1
        '
        'btnHelp
        '
        Me.btnHelp.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnHelp.Location = New System.Drawing.Point(9, 10)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(21, 21)
        Me.btnHelp.TabIndex = 5
        Me.btnHelp.Text = "?"
        '
        'btnApply
        '
        Me.btnApply.Enabled = False
        Me.btnApply.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnApply.Location = New System.Drawing.Point(432, 8)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(72, 21)
        Me.btnApply.TabIndex = 4
        Me.btnApply.Text = "Apply"
        '
        'pbProgress
        '
        Me.pbProgress.Location = New System.Drawing.Point(CFOOTER_HEIGHT, 15)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(224, 12)
        Me.pbProgress.Step = 1
        Me.pbProgress.TabIndex = 3
        '
        'btnStop
        '
        Me.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnStop.Location = New System.Drawing.Point(352, 8)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(72, 21)
        Me.btnStop.TabIndex = 2
        Me.btnStop.Text = "Stop"
        '
        'btnStart
        '
        Me.btnStart.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnStart.Location = New System.Drawing.Point(272, 8)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(72, 21)
        Me.btnStart.TabIndex = 1
        Me.btnStart.Text = "Start"
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.pnlTopology)
        Me.pnlMain.Controls.Add(Me.pnlInfo)
        Me.pnlMain.Location = New System.Drawing.Point(0, 56)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(512, 304)
        Me.pnlMain.TabIndex = 2
        '
        'pnlTopology
        '
        Me.pnlTopology.Controls.Add(Me.tbMain)
        Me.pnlTopology.Location = New System.Drawing.Point(0, 0)
        Me.pnlTopology.Name = "pnlTopology"
        Me.pnlTopology.Size = New System.Drawing.Size(496, 304)
        Me.pnlTopology.TabIndex = 2
        '
        'tbMain
        '
        Me.tbMain.Alignment = System.Windows.Forms.TabAlignment.Bottom
        Me.tbMain.Controls.Add(Me.tabTopology)
        Me.tbMain.Controls.Add(Me.tabSettings)
        Me.tbMain.Controls.Add(Me.tabAdvanced)
        Me.tbMain.Controls.Add(Me.tabLog)
        Me.tbMain.Controls.Add(Me.tabAbout)
        Me.tbMain.Location = New System.Drawing.Point(0, 0)
        Me.tbMain.Name = "tbMain"
        Me.tbMain.Padding = New System.Drawing.Point(6, 5)
        Me.tbMain.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbMain.SelectedIndex = 0
        Me.tbMain.Size = New System.Drawing.Size(488, 300)
        Me.tbMain.TabIndex = 1
        '
        'tabTopology
        '
        Me.tabTopology.Controls.Add(Me.Splitter1)
        Me.tabTopology.Controls.Add(Me.pnlDTMInfo)
        Me.tabTopology.Controls.Add(Me.trTopology)
        Me.tabTopology.DockPadding.Bottom = 6
        Me.tabTopology.DockPadding.Left = 2
        Me.tabTopology.DockPadding.Right = 3
        Me.tabTopology.DockPadding.Top = 2
        Me.tabTopology.Location = New System.Drawing.Point(4, 4)
        Me.tabTopology.Name = "tabTopology"
        Me.tabTopology.Size = New System.Drawing.Size(480, 274)
        Me.tabTopology.TabIndex = 0
        Me.tabTopology.Text = "Topology"
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(264, 2)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 266)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'pnlDTMInfo
        '
        Me.pnlDTMInfo.Controls.Add(Me.btnMatch)
        Me.pnlDTMInfo.Controls.Add(Me.picIcon)
        Me.pnlDTMInfo.Controls.Add(Me.lstDTMInfo)
        Me.pnlDTMInfo.Controls.Add(Me.cbxDTMs)
        Me.pnlDTMInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDTMInfo.Location = New System.Drawing.Point(264, 2)
        Me.pnlDTMInfo.Name = "pnlDTMInfo"
        Me.pnlDTMInfo.Size = New System.Drawing.Size(213, 266)
        Me.pnlDTMInfo.TabIndex = 2
        '
        'btnMatch
        '
        Me.btnMatch.Enabled = False
        Me.btnMatch.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnMatch.Location = New System.Drawing.Point(128, 8)
        Me.btnMatch.Name = "btnMatch"
        Me.btnMatch.Size = New System.Drawing.Size(56, 24)
        Me.btnMatch.TabIndex = 3
        Me.btnMatch.Text = "Mat"
        '
        'picIcon
        '
        Me.picIcon.BackColor = System.Drawing.SystemColors.HighlightText
        Me.picIcon.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picIcon.Location = New System.Drawing.Point(24, 11)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(20, 20)
        Me.picIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picIcon.TabIndex = 2
        Me.picIcon.TabStop = False
        '
        'lstDTMInfo
        '
        Me.lstDTMInfo.BackColor = System.Drawing.SystemColors.Window
        Me.lstDTMInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstDTMInfo.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.chDTMInfo, Me.chScanInfo, Me.chComments})
        Me.lstDTMInfo.FullRowSelect = True
        Me.lstDTMInfo.GridLines = True
        Me.lstDTMInfo.Location = New System.Drawing.Point(24, 48)
        Me.lstDTMInfo.Name = "lstDTMInfo"
        Me.lstDTMInfo.Size = New System.Drawing.Size(208, 136)
        Me.lstDTMInfo.SmallImageList = Me.imgList
        Me.lstDTMInfo.TabIndex = 1
        Me.lstDTMInfo.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = ""
        Me.ColumnHeader3.Width = 90
        '
        'chDTMInfo
        '
        Me.chDTMInfo.Text = "DTM Info"
        Me.chDTMInfo.Width = 90
        '
        'chScanInfo
        '
        Me.chScanInfo.Text = "Scan Info"
        Me.chScanInfo.Width = 90
        '
        'chComments
        '
        Me.chComments.Text = "Comments"
        '
        'imgList
        '
        Me.imgList.ImageSize = New System.Drawing.Size(12, 12)
        Me.imgList.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(12, 12), New System.Drawing.Bitmap(12, 12), New System.Drawing.Bitmap(12, 12), New System.Drawing.Bitmap(12, 12)})
        Me.imgList.TransparentColor = System.Drawing.Color.Transparent
        '
        'cbxDTMs
        '
        Me.cbxDTMs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDTMs.Enabled = False
        Me.cbxDTMs.Location = New System.Drawing.Point(56, 8)
        Me.cbxDTMs.Name = "cbxDTMs"
        Me.cbxDTMs.Size = New System.Drawing.Size(56, 21)
        Me.cbxDTMs.TabIndex = 0
        '
        'trTopology
        '
        Me.trTopology.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.trTopology.Dock = System.Windows.Forms.DockStyle.Left
        Me.trTopology.ImageList = Me.imgTree
        Me.trTopology.Location = New System.Drawing.Point(2, 2)
        Me.trTopology.Name = "trTopology"
        Me.trTopology.Size = New System.Drawing.Size(262, 266)
        Me.trTopology.Sorted = True
        Me.trTopology.TabIndex = 0
        '
        'imgTree
        '
        Me.imgTree.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgTree.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16)})
        Me.imgTree.TransparentColor = System.Drawing.Color.Transparent
        '
        'tabSettings
        '
        Me.tabSettings.Controls.Add(Me.pnlSettings)
        Me.tabSettings.DockPadding.Bottom = 6
        Me.tabSettings.DockPadding.Left = 2
        Me.tabSettings.DockPadding.Right = 2
        Me.tabSettings.DockPadding.Top = 2
        Me.tabSettings.Location = New System.Drawing.Point(4, 4)
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.Size = New System.Drawing.Size(480, 274)
        Me.tabSettings.TabIndex = 1
        Me.tabSettings.Text = "Settings"
        '
        'pnlSettings
        '
        Me.pnlSettings.AutoScroll = True
        Me.pnlSettings.Controls.Add(Me.grpCommDtm)
        Me.pnlSettings.Controls.Add(Me.grpFoundDevices)
        Me.pnlSettings.Controls.Add(Me.grpProject)
        Me.pnlSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSettings.Location = New System.Drawing.Point(2, 2)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(476, 266)
        Me.pnlSettings.TabIndex = 13
        '
        'grpCommDtm
        '
        Me.grpCommDtm.Controls.Add(Me.chkAutoScan)
        Me.grpCommDtm.Controls.Add(Me.chkConnectBefore)
        Me.grpCommDtm.Controls.Add(Me.chkCloseWindow)
        Me.grpCommDtm.Controls.Add(Me.chkMinimize)
        Me.grpCommDtm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.grpCommDtm.Location = New System.Drawing.Point(0, 8)
        Me.grpCommDtm.Name = "grpCommDtm"
        Me.grpCommDtm.Size = New System.Drawing.Size(464, 88)
        Me.grpCommDtm.TabIndex = 10
        Me.grpCommDtm.TabStop = False
        Me.grpCommDtm.Text = "GroupBox1"
        '
        'chkAutoScan
        '
        Me.chkAutoScan.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAutoScan.Location = New System.Drawing.Point(16, 24)
        Me.chkAutoScan.Name = "chkAutoScan"
        Me.chkAutoScan.Size = New System.Drawing.Size(CHEADER_HEIGHT, 16)
        Me.chkAutoScan.TabIndex = 0
        Me.chkAutoScan.Text = "CheckBox1"
        '
        'chkConnectBefore
        '
        Me.chkConnectBefore.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkConnectBefore.Location = New System.Drawing.Point(16, 48)
        Me.chkConnectBefore.Name = "chkConnectBefore"
        Me.chkConnectBefore.Size = New System.Drawing.Size(88, 16)
        Me.chkConnectBefore.TabIndex = 1
        Me.chkConnectBefore.Text = "CheckBox2"
        '
        'chkCloseWindow
        '
        Me.chkCloseWindow.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkCloseWindow.Location = New System.Drawing.Point(120, 24)
        Me.chkCloseWindow.Name = "chkCloseWindow"
        Me.chkCloseWindow.Size = New System.Drawing.Size(CHEADER_HEIGHT, 16)
        Me.chkCloseWindow.TabIndex = 5
        Me.chkCloseWindow.Text = "CheckBox6"
        '
        'chkMinimize
        '
        Me.chkMinimize.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkMinimize.Location = New System.Drawing.Point(120, 48)
        Me.chkMinimize.Name = "chkMinimize"
        Me.chkMinimize.Size = New System.Drawing.Size(88, 16)
        Me.chkMinimize.TabIndex = 6
        Me.chkMinimize.Text = "CheckBox6"
        Me.chkMinimize.Visible = False
        '
        'grpFoundDevices
        '
        Me.grpFoundDevices.Controls.Add(Me.chkConnectAfter)
        Me.grpFoundDevices.Controls.Add(Me.chkUpload)
        Me.grpFoundDevices.Controls.Add(Me.chkAddFound)
        Me.grpFoundDevices.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.grpFoundDevices.Location = New System.Drawing.Point(0, 96)
        Me.grpFoundDevices.Name = "grpFoundDevices"
        Me.grpFoundDevices.Size = New System.Drawing.Size(464, 56)
        Me.grpFoundDevices.TabIndex = 11
        Me.grpFoundDevices.TabStop = False
        Me.grpFoundDevices.Text = "GroupBox1"
        '
        'chkConnectAfter
        '
        Me.chkConnectAfter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkConnectAfter.Location = New System.Drawing.Point(16, 24)
        Me.chkConnectAfter.Name = "chkConnectAfter"
        Me.chkConnectAfter.Size = New System.Drawing.Size(88, 16)
        Me.chkConnectAfter.TabIndex = 2
        Me.chkConnectAfter.Text = "CheckBox3"
        '
        'chkUpload
        '
        Me.chkUpload.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkUpload.Location = New System.Drawing.Point(112, 24)
        Me.chkUpload.Name = "chkUpload"
        Me.chkUpload.Size = New System.Drawing.Size(88, 16)
        Me.chkUpload.TabIndex = 3
        Me.chkUpload.Text = "CheckBox4"
        '
        'chkAddFound
        '
        Me.chkAddFound.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAddFound.Location = New System.Drawing.Point(200, 24)
        Me.chkAddFound.Name = "chkAddFound"
        Me.chkAddFound.Size = New System.Drawing.Size(CHEADER_HEIGHT, 16)
        Me.chkAddFound.TabIndex = 4
        Me.chkAddFound.Text = "CheckBox5"
        '
        'grpProject
        '
        Me.grpProject.Controls.Add(Me.chkSaveAs)
        Me.grpProject.Controls.Add(Me.txtProjectName)
        Me.grpProject.Controls.Add(Me.btnSavePath)
        Me.grpProject.Location = New System.Drawing.Point(8, 160)
        Me.grpProject.Name = "grpProject"
        Me.grpProject.Size = New System.Drawing.Size(456, 56)
        Me.grpProject.TabIndex = 12
        Me.grpProject.TabStop = False
        Me.grpProject.Text = "GroupBox1"
        '
        'chkSaveAs
        '
        Me.chkSaveAs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkSaveAs.Location = New System.Drawing.Point(16, 16)
        Me.chkSaveAs.Name = "chkSaveAs"
        Me.chkSaveAs.Size = New System.Drawing.Size(88, 16)
        Me.chkSaveAs.TabIndex = 7
        Me.chkSaveAs.Text = "CheckBox6"
        '
        'txtProjectName
        '
        Me.txtProjectName.AutoSize = False
        Me.txtProjectName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtProjectName.Location = New System.Drawing.Point(16, CFOOTER_HEIGHT)
        Me.txtProjectName.Name = "txtProjectName"
        Me.txtProjectName.ReadOnly = True
        Me.txtProjectName.Size = New System.Drawing.Size(72, 20)
        Me.txtProjectName.TabIndex = 8
        Me.txtProjectName.Text = ""
        '
        'btnSavePath
        '
        Me.btnSavePath.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnSavePath.ImageIndex = 0
        Me.btnSavePath.ImageList = Me.imgContextMenu
        Me.btnSavePath.Location = New System.Drawing.Point(96, CFOOTER_HEIGHT)
        Me.btnSavePath.Name = "btnSavePath"
        Me.btnSavePath.Size = New System.Drawing.Size(20, 20)
        Me.btnSavePath.TabIndex = 9
        '
        'imgContextMenu
        '
        Me.imgContextMenu.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgContextMenu.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16)})
        Me.imgContextMenu.TransparentColor = System.Drawing.Color.Red
        '
        'tabAdvanced
        '
        Me.tabAdvanced.Controls.Add(Me.pnlAdvancedSettings)
        Me.tabAdvanced.Location = New System.Drawing.Point(4, 4)
        Me.tabAdvanced.Name = "tabAdvanced"
        Me.tabAdvanced.Size = New System.Drawing.Size(480, 274)
        Me.tabAdvanced.TabIndex = 2
        Me.tabAdvanced.Text = "Advanced"
        '
        'pnlAdvancedSettings
        '
        Me.pnlAdvancedSettings.AutoScroll = True
        Me.pnlAdvancedSettings.Controls.Add(Me.grpAdvanced)
        Me.pnlAdvancedSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAdvancedSettings.Location = New System.Drawing.Point(0, 0)
        Me.pnlAdvancedSettings.Name = "pnlAdvancedSettings"
        Me.pnlAdvancedSettings.Size = New System.Drawing.Size(480, 274)
        Me.pnlAdvancedSettings.TabIndex = 5
        '
        'grpAdvanced
        '
        Me.grpAdvanced.Controls.Add(Me.rtfXml)
        Me.grpAdvanced.Controls.Add(Me.chkAdditionalScan)
        Me.grpAdvanced.Controls.Add(Me.btnClearXml)
        Me.grpAdvanced.Controls.Add(Me.btnLoadXml)
        Me.grpAdvanced.Location = New System.Drawing.Point(48, 48)
        Me.grpAdvanced.Name = "grpAdvanced"
        Me.grpAdvanced.Size = New System.Drawing.Size(384, 104)
        Me.grpAdvanced.TabIndex = 4
        Me.grpAdvanced.TabStop = False
        Me.grpAdvanced.Text = "grpAdvanced"
        '
        'rtfXml
        '
        Me.rtfXml.AcceptsTab = True
        Me.rtfXml.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtfXml.DetectUrls = False
        Me.rtfXml.Location = New System.Drawing.Point(16, 56)
        Me.rtfXml.Name = "rtfXml"
        Me.rtfXml.ReadOnly = True
        Me.rtfXml.Size = New System.Drawing.Size(184, 24)
        Me.rtfXml.TabIndex = 1
        Me.rtfXml.Text = ""
        '
        'chkAdditionalScan
        '
        Me.chkAdditionalScan.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAdditionalScan.Location = New System.Drawing.Point(32, 24)
        Me.chkAdditionalScan.Name = "chkAdditionalScan"
        Me.chkAdditionalScan.Size = New System.Drawing.Size(112, 24)
        Me.chkAdditionalScan.TabIndex = 0
        Me.chkAdditionalScan.Text = "CheckBox1"
        '
        'btnClearXml
        '
        Me.btnClearXml.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnClearXml.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.btnClearXml.ImageIndex = 1
        Me.btnClearXml.ImageList = Me.imgContextMenu
        Me.btnClearXml.Location = New System.Drawing.Point(304, 24)
        Me.btnClearXml.Name = "btnClearXml"
        Me.btnClearXml.TabIndex = 3
        Me.btnClearXml.Text = "Clear"
        '
        'btnLoadXml
        '
        Me.btnLoadXml.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnLoadXml.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.btnLoadXml.ImageIndex = 0
        Me.btnLoadXml.ImageList = Me.imgContextMenu
        Me.btnLoadXml.Location = New System.Drawing.Point(208, 24)
        Me.btnLoadXml.Name = "btnLoadXml"
        Me.btnLoadXml.TabIndex = 2
        Me.btnLoadXml.Text = "Load"
        '
        'tabLog
        '
        Me.tabLog.Controls.Add(Me.pnlLog)
        Me.tabLog.Location = New System.Drawing.Point(4, 4)
        Me.tabLog.Name = "tabLog"
        Me.tabLog.Size = New System.Drawing.Size(480, 274)
        Me.tabLog.TabIndex = 4
        Me.tabLog.Text = "Errors Log"
        '
        'pnlLog
        '
        Me.pnlLog.Controls.Add(Me.grpLog)
        Me.pnlLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLog.Location = New System.Drawing.Point(0, 0)
        Me.pnlLog.Name = "pnlLog"
        Me.pnlLog.Size = New System.Drawing.Size(480, 274)
        Me.pnlLog.TabIndex = 6
        '
        'grpLog
        '
        Me.grpLog.Controls.Add(Me.rtfLog)
        Me.grpLog.Controls.Add(Me.btnClearLog)
        Me.grpLog.Location = New System.Drawing.Point(56, 88)
        Me.grpLog.Name = "grpLog"
        Me.grpLog.Size = New System.Drawing.Size(368, 104)
        Me.grpLog.TabIndex = 6
        Me.grpLog.TabStop = False
        Me.grpLog.Text = "  Errors Log"
        '
        'rtfLog
        '
        Me.rtfLog.AcceptsTab = True
        Me.rtfLog.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtfLog.DetectUrls = False
        Me.rtfLog.Location = New System.Drawing.Point(16, 24)
        Me.rtfLog.Name = "rtfLog"
        Me.rtfLog.ReadOnly = True
        Me.rtfLog.Size = New System.Drawing.Size(256, 56)
        Me.rtfLog.TabIndex = 1
        Me.rtfLog.Text = ""
        '
        'btnClearLog
        '
        Me.btnClearLog.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnClearLog.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.btnClearLog.ImageIndex = 1
        Me.btnClearLog.ImageList = Me.imgContextMenu
        Me.btnClearLog.Location = New System.Drawing.Point(280, 24)
        Me.btnClearLog.Name = "btnClearLog"
        Me.btnClearLog.TabIndex = 3
        Me.btnClearLog.Text = "Clear"
        '
        'tabAbout
        '
        Me.tabAbout.Controls.Add(Me.pnlAbout)
        Me.tabAbout.Location = New System.Drawing.Point(4, 4)
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.Size = New System.Drawing.Size(480, 274)
        Me.tabAbout.TabIndex = 3
        Me.tabAbout.Text = "About"
        '
        'pnlAbout
        '
        Me.pnlAbout.AutoScroll = True
        Me.pnlAbout.Controls.Add(Me.grpAbout)
        Me.pnlAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAbout.Location = New System.Drawing.Point(0, 0)
        Me.pnlAbout.Name = "pnlAbout"
        Me.pnlAbout.Size = New System.Drawing.Size(480, 274)
        Me.pnlAbout.TabIndex = 0
        '
        'grpAbout
        '
        Me.grpAbout.Controls.Add(Me.picManufacturer)
        Me.grpAbout.Controls.Add(Me.txtAboutText)
        Me.grpAbout.Location = New System.Drawing.Point(CFOOTER_HEIGHT, CFOOTER_HEIGHT)
        Me.grpAbout.Name = "grpAbout"
        Me.grpAbout.Size = New System.Drawing.Size(384, 184)
        Me.grpAbout.TabIndex = 2
        Me.grpAbout.TabStop = False
        Me.grpAbout.Text = "grpAbout"
        '
        'picManufacturer
        '
        Me.picManufacturer.BackColor = System.Drawing.SystemColors.Window
        Me.picManufacturer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picManufacturer.Image = New System.Drawing.Bitmap(16, 16)
        Me.picManufacturer.Location = New System.Drawing.Point(16, 24)
        Me.picManufacturer.Name = "picManufacturer"
        Me.picManufacturer.Size = New System.Drawing.Size(68, 68)
        Me.picManufacturer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picManufacturer.TabIndex = 0
        Me.picManufacturer.TabStop = False
        '
        'txtAboutText
        '
        Me.txtAboutText.AcceptsReturn = True
        Me.txtAboutText.AcceptsTab = True
        Me.txtAboutText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtAboutText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAboutText.Location = New System.Drawing.Point(112, 32)
        Me.txtAboutText.Multiline = True
        Me.txtAboutText.Name = "txtAboutText"
        Me.txtAboutText.ReadOnly = True
        Me.txtAboutText.Size = New System.Drawing.Size(240, 48)
        Me.txtAboutText.TabIndex = 1
        Me.txtAboutText.Text = ""
        Me.txtAboutText.WordWrap = False
        '
        'pnlInfo
        '
        Me.pnlInfo.Controls.Add(Me.lstInfo)
        Me.pnlInfo.Location = New System.Drawing.Point(0, 272)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.Size = New System.Drawing.Size(512, 130)
        Me.pnlInfo.TabIndex = 0
        '
        'lstInfo
        '
        Me.lstInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstInfo.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Properties, Me.chOnlineScanData})
        Me.lstInfo.FullRowSelect = True
        Me.lstInfo.GridLines = True
        Me.lstInfo.Location = New System.Drawing.Point(8, 8)
        Me.lstInfo.MultiSelect = False
        Me.lstInfo.Name = "lstInfo"
        Me.lstInfo.Size = New System.Drawing.Size(312, 56)
        Me.lstInfo.SmallImageList = Me.imgList
        Me.lstInfo.TabIndex = 0
        Me.lstInfo.View = System.Windows.Forms.View.Details
        '
        'Properties
        '
        Me.Properties.Text = ""
        Me.Properties.Width = 144
        '
        'chOnlineScanData
        '
        Me.chOnlineScanData.Text = "Online Scan Data"
        Me.chOnlineScanData.Width = 121
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.SystemColors.Window
        Me.lblTitle.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(160, 16)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(176, 18)
        Me.lblTitle.TabIndex = 3
        Me.lblTitle.Text = "HART Advanced Scanning"
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.picOnlineIndicator)
        Me.pnlHeader.Controls.Add(Me.picHeader)
        Me.pnlHeader.Controls.Add(Me.picTimeOut)
        Me.pnlHeader.Controls.Add(Me.lblProgressMessage)
        Me.pnlHeader.Controls.Add(Me.lblAction)
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Controls.Add(Me.lblHeader)
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(600, 64)
        Me.pnlHeader.TabIndex = 3
        '
        'picOnlineIndicator
        '
        Me.picOnlineIndicator.Image = New System.Drawing.Bitmap(16, 16)
        Me.picOnlineIndicator.Location = New System.Drawing.Point(504, 8)
        Me.picOnlineIndicator.Name = "picOnlineIndicator"
        Me.picOnlineIndicator.Size = New System.Drawing.Size(58, 15)
        Me.picOnlineIndicator.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picOnlineIndicator.TabIndex = 8
        Me.picOnlineIndicator.TabStop = False
        Me.picOnlineIndicator.Visible = False
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.SystemColors.Window
        Me.picHeader.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picHeader.Image = New System.Drawing.Bitmap(16, 16)
        Me.picHeader.Location = New System.Drawing.Point(8, 8)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(112, CHEADER_HEIGHT)
        Me.picHeader.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picHeader.TabIndex = 7
        Me.picHeader.TabStop = False
        '
        'picTimeOut
        '
        Me.picTimeOut.BackColor = System.Drawing.SystemColors.Window
        Me.picTimeOut.Location = New System.Drawing.Point(408, 16)
        Me.picTimeOut.Name = "picTimeOut"
        Me.picTimeOut.Size = New System.Drawing.Size(48, 48)
        Me.picTimeOut.TabIndex = 6
        Me.picTimeOut.TabStop = False
        '
        'lblProgressMessage
        '
        Me.lblProgressMessage.BackColor = System.Drawing.SystemColors.Window
        Me.lblProgressMessage.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgressMessage.Location = New System.Drawing.Point(232, 32)
        Me.lblProgressMessage.Name = "lblProgressMessage"
        Me.lblProgressMessage.Size = New System.Drawing.Size(368, 16)
        Me.lblProgressMessage.TabIndex = 5
        Me.lblProgressMessage.Text = "Message"
        Me.lblProgressMessage.Visible = False
        '
        'lblAction
        '
        Me.lblAction.BackColor = System.Drawing.SystemColors.Window
        Me.lblAction.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblAction.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAction.Location = New System.Drawing.Point(232, 16)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(368, 16)
        Me.lblAction.TabIndex = 4
        Me.lblAction.Text = "Action"
        Me.lblAction.Visible = False
        '
        'tmrEffect
        '
        Me.tmrEffect.Interval = 10
        '
        'dlgSaveFile
        '
        Me.dlgSaveFile.DefaultExt = "PW3"
        Me.dlgSaveFile.Filter = "PACTware 3 Projects (*.PW3)|*.PW3|All files (*.*)|*.*"
        '
        'imgMenu
        '
        Me.imgMenu.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgMenu.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16)})
        Me.imgMenu.TransparentColor = System.Drawing.Color.Transparent
        '
        'dlgOpenXml
        '
        Me.dlgOpenXml.DefaultExt = "xml"
        Me.dlgOpenXml.Filter = "Xml files  (*.xml)|*.xml|All files (*.*)|*.*"
        '
        'tmrTimeOut
        '
        Me.tmrTimeOut.Interval = 2500
        '
        'imgTimeOut
        '
        Me.imgTimeOut.ImageSize = New System.Drawing.Size(32, 32)
        Me.imgTimeOut.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32), New System.Drawing.Bitmap(32, 32)})
        Me.imgTimeOut.TransparentColor = System.Drawing.Color.Transparent
        '
        'tmrOnlineIndicator
        '
        Me.tmrOnlineIndicator.Interval = 500
        Me.tmrOnlineIndicator.SynchronizingObject = Me
        '
        'imgOnlineIndicator
        '
        Me.imgOnlineIndicator.ImageSize = New System.Drawing.Size(58, 15)
        Me.imgOnlineIndicator.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(58, 15), New System.Drawing.Bitmap(58, 15), New System.Drawing.Bitmap(58, 15), New System.Drawing.Bitmap(58, 15), New System.Drawing.Bitmap(58, 15), New System.Drawing.Bitmap(58, 15)})
        Me.imgOnlineIndicator.TransparentColor = System.Drawing.Color.Transparent
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = ""
        Me.ColumnHeader5.Width = 90
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "DTM Info"
        Me.ColumnHeader6.Width = 90
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "Scan Info"
        Me.ColumnHeader7.Width = 90
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Comments"
        '
        'ctrlScanAsync
        '
        Me.ctrlScanAsync.AsynchronizerName = Nothing
        Me.ctrlScanAsync.Location = New System.Drawing.Point(528, 160)
        Me.ctrlScanAsync.Name = "ctrlScanAsync"
        Me.ctrlScanAsync.Size = New System.Drawing.Size(104, 32)
        Me.ctrlScanAsync.TabIndex = 4
        Me.ctrlScanAsync.TabStop = False
        Me.ctrlScanAsync.Visible = False
        '
        'ctrlOnlineAsyncronizer
        '
        Me.ctrlOnlineAsyncronizer.AsynchronizerName = Nothing
        Me.ctrlOnlineAsyncronizer.Location = New System.Drawing.Point(528, CDTMINFO_WIDTH)
        Me.ctrlOnlineAsyncronizer.Name = "ctrlOnlineAsyncronizer"
        Me.ctrlOnlineAsyncronizer.Size = New System.Drawing.Size(104, 32)
        Me.ctrlOnlineAsyncronizer.TabIndex = 5
        Me.ctrlOnlineAsyncronizer.TabStop = False
        Me.ctrlOnlineAsyncronizer.Visible = False
        '
        'ctrlFdtScanAsync
        '
        Me.ctrlFdtScanAsync.AsynchronizerName = Nothing
        Me.ctrlFdtScanAsync.Location = New System.Drawing.Point(528, 272)
        Me.ctrlFdtScanAsync.Name = "ctrlFdtScanAsync"
        Me.ctrlFdtScanAsync.Size = New System.Drawing.Size(104, 32)
        Me.ctrlFdtScanAsync.TabIndex = 6
        Me.ctrlFdtScanAsync.TabStop = False
        Me.ctrlFdtScanAsync.Visible = False
        '
        'pnlWaiting
        '
        Me.pnlWaiting.BackColor = System.Drawing.SystemColors.ControlDark
        Me.pnlWaiting.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlWaiting.Controls.Add(Me.lblWaitingText)
        Me.pnlWaiting.Controls.Add(Me.pnlWaitCancel)
        Me.pnlWaiting.DockPadding.All = 1
        Me.pnlWaiting.Location = New System.Drawing.Point(224, 72)
        Me.pnlWaiting.Name = "pnlWaiting"
        Me.pnlWaiting.Size = New System.Drawing.Size(360, 128)
        Me.pnlWaiting.TabIndex = 7
        Me.pnlWaiting.Visible = False
        '
        'lblWaitingText
        '
        Me.lblWaitingText.BackColor = System.Drawing.Color.White
        Me.lblWaitingText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWaitingText.Location = New System.Drawing.Point(1, 1)
        Me.lblWaitingText.Name = "lblWaitingText"
        Me.lblWaitingText.Size = New System.Drawing.Size(356, CHEADER_HEIGHT)
        Me.lblWaitingText.TabIndex = 0
        Me.lblWaitingText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlWaitCancel
        '
        Me.pnlWaitCancel.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.pnlWaitCancel.Controls.Add(Me.btnCancel)
        Me.pnlWaitCancel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlWaitCancel.Location = New System.Drawing.Point(1, 81)
        Me.pnlWaitCancel.Name = "pnlWaitCancel"
        Me.pnlWaitCancel.Size = New System.Drawing.Size(356, 44)
        Me.pnlWaitCancel.TabIndex = 3
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Location = New System.Drawing.Point(250, 11)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'ctrlMainHartScan
        '
        Me.Controls.Add(Me.ctrlFdtScanAsync)
        Me.Controls.Add(Me.ctrlOnlineAsyncronizer)
        Me.Controls.Add(Me.ctrlScanAsync)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlFooter)
        Me.Controls.Add(Me.pnlWaiting)
        Me.Name = "ctrlMainHartScan"
        Me.Size = New System.Drawing.Size(640, 432)
        Me.pnlFooter.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlTopology.ResumeLayout(False)
        Me.tbMain.ResumeLayout(False)
        Me.tabTopology.ResumeLayout(False)
        Me.pnlDTMInfo.ResumeLayout(False)
        Me.tabSettings.ResumeLayout(False)
        Me.pnlSettings.ResumeLayout(False)
        Me.grpCommDtm.ResumeLayout(False)
        Me.grpFoundDevices.ResumeLayout(False)
        Me.grpProject.ResumeLayout(False)
        Me.tabAdvanced.ResumeLayout(False)
        Me.pnlAdvancedSettings.ResumeLayout(False)
        Me.grpAdvanced.ResumeLayout(False)
        Me.tabLog.ResumeLayout(False)
        Me.pnlLog.ResumeLayout(False)
        Me.grpLog.ResumeLayout(False)
        Me.tabAbout.ResumeLayout(False)
        Me.pnlAbout.ResumeLayout(False)
        Me.grpAbout.ResumeLayout(False)
        Me.pnlInfo.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        CType(Me.tmrOnlineIndicator, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlWaiting.ResumeLayout(False)
        Me.pnlWaitCancel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
