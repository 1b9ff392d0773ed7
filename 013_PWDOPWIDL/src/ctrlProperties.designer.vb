Partial Class ctrlProperties
    Inherits PWUtil3.ctrlPWBase

    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur wird vom Windows Form-Designer benötigt.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlProperties))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblModuleDesc = New System.Windows.Forms.Label
        Me.lblModule = New System.Windows.Forms.Label
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.Panel6 = New System.Windows.Forms.Panel
        Me.btClose = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.tabData = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.pnlCenter = New System.Windows.Forms.Panel
        Me.picDtm = New System.Windows.Forms.PictureBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.lblComponent = New System.Windows.Forms.Label
        Me.lblVendor = New System.Windows.Forms.Label
        Me.lblDtm = New System.Windows.Forms.Label
        Me.btInfo = New System.Windows.Forms.Button
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.txtComponent = New System.Windows.Forms.TextBox
        Me.txtVendor = New System.Windows.Forms.TextBox
        Me.txtDtm = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.pnlHistoryBottom = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.txtDesc = New System.Windows.Forms.TextBox
        Me.Panel5 = New System.Windows.Forms.Panel
        Me.lblComment = New System.Windows.Forms.Label
        Me.pnlHistoryTop = New System.Windows.Forms.Panel
        Me.txtChangeDate = New System.Windows.Forms.TextBox
        Me.txtCreationDate = New System.Windows.Forms.TextBox
        Me.lblProjectOnly = New System.Windows.Forms.Label
        Me.pnlTopRight = New System.Windows.Forms.Panel
        Me.imgCompany = New System.Windows.Forms.PictureBox
        Me.lblLastChanged = New System.Windows.Forms.Label
        Me.lblGenerated = New System.Windows.Forms.Label
        Me.Panel4.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tabData.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.pnlHistoryBottom.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.pnlHistoryTop.SuspendLayout()
        Me.pnlTopRight.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblModuleDesc
        '
        Me.lblModuleDesc.BackColor = System.Drawing.SystemColors.Control
        Me.lblModuleDesc.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblModuleDesc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblModuleDesc.Location = New System.Drawing.Point(12, 21)
        Me.lblModuleDesc.Name = "lblModuleDesc"
        Me.lblModuleDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblModuleDesc.Size = New System.Drawing.Size(85, 17)
        Me.lblModuleDesc.TabIndex = 49
        '
        'lblModule
        '
        Me.lblModule.BackColor = System.Drawing.SystemColors.Control
        Me.lblModule.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblModule.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblModule.Location = New System.Drawing.Point(12, 5)
        Me.lblModule.Name = "lblModule"
        Me.lblModule.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblModule.Size = New System.Drawing.Size(49, 17)
        Me.lblModule.TabIndex = 48
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Panel6)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel4.Location = New System.Drawing.Point(0, 228)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(482, 20)
        Me.Panel4.TabIndex = 8
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.btClose)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel6.Location = New System.Drawing.Point(330, 0)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(152, 20)
        Me.Panel6.TabIndex = 0
        '
        'btClose
        '
        Me.btClose.BackColor = System.Drawing.SystemColors.Control
        Me.btClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClose.Location = New System.Drawing.Point(74, 2)
        Me.btClose.Name = "btClose"
        Me.btClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClose.Size = New System.Drawing.Size(74, 17)
        Me.btClose.TabIndex = 5
        Me.btClose.Text = "&Schließen"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.tabData)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(482, 228)
        Me.Panel1.TabIndex = 9
        '
        'tabData
        '
        Me.tabData.Controls.Add(Me.TabPage1)
        Me.tabData.Controls.Add(Me.TabPage2)
        Me.tabData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabData.Location = New System.Drawing.Point(0, 0)
        Me.tabData.Name = "tabData"
        Me.tabData.SelectedIndex = 0
        Me.tabData.Size = New System.Drawing.Size(482, 228)
        Me.tabData.TabIndex = 8
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.pnlCenter)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(474, 202)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "DTM Info"
        '
        'pnlCenter
        '
        Me.pnlCenter.Controls.Add(Me.picDtm)
        Me.pnlCenter.Controls.Add(Me.lblDescription)
        Me.pnlCenter.Controls.Add(Me.lblComponent)
        Me.pnlCenter.Controls.Add(Me.lblVendor)
        Me.pnlCenter.Controls.Add(Me.lblDtm)
        Me.pnlCenter.Controls.Add(Me.btInfo)
        Me.pnlCenter.Controls.Add(Me.txtDescription)
        Me.pnlCenter.Controls.Add(Me.txtComponent)
        Me.pnlCenter.Controls.Add(Me.txtVendor)
        Me.pnlCenter.Controls.Add(Me.txtDtm)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCenter.Location = New System.Drawing.Point(0, 0)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Size = New System.Drawing.Size(474, 143)
        Me.pnlCenter.TabIndex = 27
        '
        'picDtm
        '
        Me.picDtm.Image = New System.Drawing.Bitmap(32, 32)
        Me.picDtm.Location = New System.Drawing.Point(12, 10)
        Me.picDtm.Name = "picDtm"
        Me.picDtm.Size = New System.Drawing.Size(32, 32)
        Me.picDtm.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picDtm.TabIndex = 27
        Me.picDtm.TabStop = False
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(82, 62)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(78, 18)
        Me.lblDescription.TabIndex = 26
        Me.lblDescription.Text = "Beschreibung"
        '
        'lblComponent
        '
        Me.lblComponent.Location = New System.Drawing.Point(82, 114)
        Me.lblComponent.Name = "lblComponent"
        Me.lblComponent.Size = New System.Drawing.Size(78, 18)
        Me.lblComponent.TabIndex = 25
        Me.lblComponent.Text = "Komponente"
        '
        'lblVendor
        '
        Me.lblVendor.Location = New System.Drawing.Point(82, 35)
        Me.lblVendor.Name = "lblVendor"
        Me.lblVendor.Size = New System.Drawing.Size(76, 18)
        Me.lblVendor.TabIndex = 24
        Me.lblVendor.Text = "Hersteller"
        '
        'lblDtm
        '
        Me.lblDtm.Location = New System.Drawing.Point(82, 12)
        Me.lblDtm.Name = "lblDtm"
        Me.lblDtm.Size = New System.Drawing.Size(76, 18)
        Me.lblDtm.TabIndex = 23
        Me.lblDtm.Text = "Gerät"
        '
        'btInfo
        '
        Me.btInfo.Location = New System.Drawing.Point(6, 114)
        Me.btInfo.Name = "btInfo"
        Me.btInfo.Size = New System.Drawing.Size(62, 18)
        Me.btInfo.TabIndex = 22
        Me.btInfo.Text = "&Info über"
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Control
        Me.txtDescription.Location = New System.Drawing.Point(160, 60)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.Size = New System.Drawing.Size(252, 48)
        Me.txtDescription.TabIndex = 20
        Me.txtDescription.TabStop = False
        Me.txtDescription.Text = ""
        '
        'txtComponent
        '
        Me.txtComponent.BackColor = System.Drawing.SystemColors.Control
        Me.txtComponent.Location = New System.Drawing.Point(160, 112)
        Me.txtComponent.Name = "txtComponent"
        Me.txtComponent.ReadOnly = True
        Me.txtComponent.Size = New System.Drawing.Size(252, 20)
        Me.txtComponent.TabIndex = 19
        Me.txtComponent.TabStop = False
        Me.txtComponent.Text = ""
        '
        'txtVendor
        '
        Me.txtVendor.BackColor = System.Drawing.SystemColors.Control
        Me.txtVendor.Location = New System.Drawing.Point(160, 34)
        Me.txtVendor.Name = "txtVendor"
        Me.txtVendor.ReadOnly = True
        Me.txtVendor.Size = New System.Drawing.Size(252, 20)
        Me.txtVendor.TabIndex = 18
        Me.txtVendor.TabStop = False
        Me.txtVendor.Text = ""
        '
        'txtDtm
        '
        Me.txtDtm.BackColor = System.Drawing.SystemColors.Control
        Me.txtDtm.Location = New System.Drawing.Point(160, 10)
        Me.txtDtm.Name = "txtDtm"
        Me.txtDtm.ReadOnly = True
        Me.txtDtm.Size = New System.Drawing.Size(252, 20)
        Me.txtDtm.TabIndex = 17
        Me.txtDtm.TabStop = False
        Me.txtDtm.Text = ""
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.pnlHistoryBottom)
        Me.TabPage2.Controls.Add(Me.pnlHistoryTop)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(474, 202)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Historie"
        Me.TabPage2.Visible = False
        '
        'pnlHistoryBottom
        '
        Me.pnlHistoryBottom.Controls.Add(Me.Panel3)
        Me.pnlHistoryBottom.Controls.Add(Me.Panel5)
        Me.pnlHistoryBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHistoryBottom.Location = New System.Drawing.Point(0, 82)
        Me.pnlHistoryBottom.Name = "pnlHistoryBottom"
        Me.pnlHistoryBottom.Size = New System.Drawing.Size(474, 120)
        Me.pnlHistoryBottom.TabIndex = 34
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.txtDesc)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(104, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(370, 120)
        Me.Panel3.TabIndex = 35
        '
        'txtDesc
        '
        Me.txtDesc.AcceptsReturn = True
        Me.txtDesc.AutoSize = False
        Me.txtDesc.BackColor = System.Drawing.SystemColors.Window
        Me.txtDesc.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDesc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDesc.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDesc.Location = New System.Drawing.Point(0, 0)
        Me.txtDesc.MaxLength = 0
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDesc.Size = New System.Drawing.Size(370, 120)
        Me.txtDesc.TabIndex = 34
        Me.txtDesc.Text = ""
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.lblComment)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(104, 120)
        Me.Panel5.TabIndex = 34
        '
        'lblComment
        '
        Me.lblComment.BackColor = System.Drawing.SystemColors.Control
        Me.lblComment.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComment.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComment.Location = New System.Drawing.Point(6, 6)
        Me.lblComment.Name = "lblComment"
        Me.lblComment.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComment.Size = New System.Drawing.Size(96, 17)
        Me.lblComment.TabIndex = 18
        Me.lblComment.Text = "Kommentar"
        '
        'pnlHistoryTop
        '
        Me.pnlHistoryTop.Controls.Add(Me.txtChangeDate)
        Me.pnlHistoryTop.Controls.Add(Me.txtCreationDate)
        Me.pnlHistoryTop.Controls.Add(Me.lblProjectOnly)
        Me.pnlHistoryTop.Controls.Add(Me.pnlTopRight)
        Me.pnlHistoryTop.Controls.Add(Me.lblLastChanged)
        Me.pnlHistoryTop.Controls.Add(Me.lblGenerated)
        Me.pnlHistoryTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHistoryTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlHistoryTop.Name = "pnlHistoryTop"
        Me.pnlHistoryTop.Size = New System.Drawing.Size(474, 82)
        Me.pnlHistoryTop.TabIndex = 33
        '
        'txtChangeDate
        '
        Me.txtChangeDate.BackColor = System.Drawing.SystemColors.Control
        Me.txtChangeDate.Location = New System.Drawing.Point(104, 28)
        Me.txtChangeDate.Name = "txtChangeDate"
        Me.txtChangeDate.ReadOnly = True
        Me.txtChangeDate.Size = New System.Drawing.Size(132, 20)
        Me.txtChangeDate.TabIndex = 38
        Me.txtChangeDate.TabStop = False
        Me.txtChangeDate.Text = ""
        '
        'txtCreationDate
        '
        Me.txtCreationDate.BackColor = System.Drawing.SystemColors.Control
        Me.txtCreationDate.Location = New System.Drawing.Point(104, 4)
        Me.txtCreationDate.Name = "txtCreationDate"
        Me.txtCreationDate.ReadOnly = True
        Me.txtCreationDate.Size = New System.Drawing.Size(132, 20)
        Me.txtCreationDate.TabIndex = 37
        Me.txtCreationDate.TabStop = False
        Me.txtCreationDate.Text = ""
        '
        'lblProjectOnly
        '
        Me.lblProjectOnly.BackColor = System.Drawing.SystemColors.Control
        Me.lblProjectOnly.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProjectOnly.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProjectOnly.Location = New System.Drawing.Point(6, 58)
        Me.lblProjectOnly.Name = "lblProjectOnly"
        Me.lblProjectOnly.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProjectOnly.Size = New System.Drawing.Size(400, 18)
        Me.lblProjectOnly.TabIndex = 36
        Me.lblProjectOnly.Text = "Eingaben, die Sie auf dieser Seite machen, werden nicht im Gerät gespeichert."
        Me.lblProjectOnly.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTopRight
        '
        Me.pnlTopRight.Controls.Add(Me.imgCompany)
        Me.pnlTopRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlTopRight.Location = New System.Drawing.Point(414, 0)
        Me.pnlTopRight.Name = "pnlTopRight"
        Me.pnlTopRight.Size = New System.Drawing.Size(60, 82)
        Me.pnlTopRight.TabIndex = 23
        '
        'imgCompany
        '
        Me.imgCompany.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgCompany.Location = New System.Drawing.Point(16, 10)
        Me.imgCompany.Name = "imgCompany"
        Me.imgCompany.Size = New System.Drawing.Size(32, 32)
        Me.imgCompany.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgCompany.TabIndex = 47
        Me.imgCompany.TabStop = False
        '
        'lblLastChanged
        '
        Me.lblLastChanged.BackColor = System.Drawing.SystemColors.Control
        Me.lblLastChanged.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLastChanged.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLastChanged.Location = New System.Drawing.Point(6, 28)
        Me.lblLastChanged.Name = "lblLastChanged"
        Me.lblLastChanged.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLastChanged.Size = New System.Drawing.Size(98, 17)
        Me.lblLastChanged.TabIndex = 19
        Me.lblLastChanged.Text = "Letzte Änderung"
        '
        'lblGenerated
        '
        Me.lblGenerated.BackColor = System.Drawing.SystemColors.Control
        Me.lblGenerated.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblGenerated.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblGenerated.Location = New System.Drawing.Point(6, 8)
        Me.lblGenerated.Name = "lblGenerated"
        Me.lblGenerated.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblGenerated.Size = New System.Drawing.Size(98, 17)
        Me.lblGenerated.TabIndex = 17
        Me.lblGenerated.Text = "Erfasst"
        '
        'ctrlProperties
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel4)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Name = "ctrlProperties"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(482, 248)
        Me.Panel4.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.tabData.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.pnlHistoryBottom.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.pnlHistoryTop.ResumeLayout(False)
        Me.pnlTopRight.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lblModuleDesc As System.Windows.Forms.Label
    Public WithEvents lblModule As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents tabData As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents pnlHistoryBottom As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Public WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents pnlHistoryTop As System.Windows.Forms.Panel
    Public WithEvents lblProjectOnly As System.Windows.Forms.Label
    Friend WithEvents pnlTopRight As System.Windows.Forms.Panel
    Public WithEvents imgCompany As System.Windows.Forms.PictureBox
    Public WithEvents lblLastChanged As System.Windows.Forms.Label
    Public WithEvents lblGenerated As System.Windows.Forms.Label
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Public WithEvents btClose As System.Windows.Forms.Button
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents txtComponent As System.Windows.Forms.TextBox
    Friend WithEvents txtVendor As System.Windows.Forms.TextBox
    Friend WithEvents txtDtm As System.Windows.Forms.TextBox
    Friend WithEvents btInfo As System.Windows.Forms.Button
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblComponent As System.Windows.Forms.Label
    Friend WithEvents lblVendor As System.Windows.Forms.Label
    Friend WithEvents lblDtm As System.Windows.Forms.Label
    Friend WithEvents picDtm As System.Windows.Forms.PictureBox
    Public WithEvents lblComment As System.Windows.Forms.Label
    Friend WithEvents txtCreationDate As System.Windows.Forms.TextBox
    Friend WithEvents txtChangeDate As System.Windows.Forms.TextBox
End Class
