<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlHartScanAbout
	Inherits ctrlPWBase

	'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents pnlPW4 As System.Windows.Forms.Panel
    Friend WithEvents pnlPW5 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents pnlPW As System.Windows.Forms.Panel
    Friend WithEvents pnlTitle As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtPWAbout As System.Windows.Forms.TextBox
    Friend WithEvents picIcon As System.Windows.Forms.PictureBox
    Friend WithEvents pnlCW1 As System.Windows.Forms.Panel
    Friend WithEvents pnlPW3 As System.Windows.Forms.Panel
    Friend WithEvents pnlCW2 As System.Windows.Forms.Panel
    Friend WithEvents txtCWAbout As System.Windows.Forms.TextBox
    Friend WithEvents picManufacturer As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
         Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlHartScanAbout))
        Me.btnClose = New System.Windows.Forms.Button
        Me.pnlPW4 = New System.Windows.Forms.Panel
        Me.pnlPW5 = New System.Windows.Forms.Panel
        Me.pnlPW = New System.Windows.Forms.Panel
        Me.txtPWAbout = New System.Windows.Forms.TextBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.pnlCW1 = New System.Windows.Forms.Panel
        Me.pnlPW3 = New System.Windows.Forms.Panel
        Me.pnlCW2 = New System.Windows.Forms.Panel
        Me.txtCWAbout = New System.Windows.Forms.TextBox
        Me.picManufacturer = New System.Windows.Forms.PictureBox
        Me.pnlTitle = New System.Windows.Forms.Panel
        Me.lblTitle = New System.Windows.Forms.Label
        Me.picIcon = New System.Windows.Forms.PictureBox
        Me.pnlPW4.SuspendLayout()
        Me.pnlPW5.SuspendLayout()
        Me.pnlPW.SuspendLayout()
        Me.pnlCW1.SuspendLayout()
        Me.pnlPW3.SuspendLayout()
        Me.pnlCW2.SuspendLayout()
        Me.pnlTitle.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnClose.Location = New System.Drawing.Point(436, 320)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 22)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Close"
        '
        'pnlPW4
        '
        Me.pnlPW4.BackColor = System.Drawing.Color.DarkGray
        Me.pnlPW4.Controls.Add(Me.pnlPW5)
        Me.pnlPW4.DockPadding.All = 1
        Me.pnlPW4.Location = New System.Drawing.Point(8, 40)
        Me.pnlPW4.Name = "pnlPW4"
        Me.pnlPW4.Size = New System.Drawing.Size(507, 272)
        Me.pnlPW4.TabIndex = 4
        '
        'pnlPW5
        '
        Me.pnlPW5.BackColor = System.Drawing.SystemColors.Control
        Me.pnlPW5.Controls.Add(Me.pnlPW)
        Me.pnlPW5.Controls.Add(Me.PictureBox1)
        Me.pnlPW5.Controls.Add(Me.pnlCW1)
        Me.pnlPW5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPW5.Location = New System.Drawing.Point(1, 1)
        Me.pnlPW5.Name = "pnlPW5"
        Me.pnlPW5.Size = New System.Drawing.Size(505, 270)
        Me.pnlPW5.TabIndex = 0
        '
        'pnlPW
        '
        Me.pnlPW.BackColor = System.Drawing.Color.Silver
        Me.pnlPW.Controls.Add(Me.txtPWAbout)
        Me.pnlPW.DockPadding.All = 1
        Me.pnlPW.Location = New System.Drawing.Point(88, 8)
        Me.pnlPW.Name = "pnlPW"
        Me.pnlPW.Size = New System.Drawing.Size(408, 144)
        Me.pnlPW.TabIndex = 7
        '
        'txtPWAbout
        '
        Me.txtPWAbout.AcceptsReturn = True
        Me.txtPWAbout.AcceptsTab = True
        Me.txtPWAbout.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPWAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPWAbout.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPWAbout.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPWAbout.Location = New System.Drawing.Point(1, 1)
        Me.txtPWAbout.Multiline = True
        Me.txtPWAbout.Name = "txtPWAbout"
        Me.txtPWAbout.ReadOnly = True
        Me.txtPWAbout.Size = New System.Drawing.Size(406, 142)
        Me.txtPWAbout.TabIndex = 3
        Me.txtPWAbout.Text = ""
        Me.txtPWAbout.WordWrap = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Image = New System.Drawing.Bitmap(16, 16)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(68, 68)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'pnlCW1
        '
        Me.pnlCW1.BackColor = System.Drawing.Color.DarkGray
        Me.pnlCW1.Controls.Add(Me.pnlPW3)
        Me.pnlCW1.Location = New System.Drawing.Point(0, 168)
        Me.pnlCW1.Name = "pnlCW1"
        Me.pnlCW1.Size = New System.Drawing.Size(507, 100)
        Me.pnlCW1.TabIndex = 8
        '
        'pnlPW3
        '
        Me.pnlPW3.BackColor = System.Drawing.SystemColors.Control
        Me.pnlPW3.Controls.Add(Me.pnlCW2)
        Me.pnlPW3.Controls.Add(Me.picManufacturer)
        Me.pnlPW3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPW3.Location = New System.Drawing.Point(0, 0)
        Me.pnlPW3.Name = "pnlPW3"
        Me.pnlPW3.Size = New System.Drawing.Size(507, 100)
        Me.pnlPW3.TabIndex = 0
        '
        'pnlCW2
        '
        Me.pnlCW2.BackColor = System.Drawing.Color.Silver
        Me.pnlCW2.Controls.Add(Me.txtCWAbout)
        Me.pnlCW2.DockPadding.All = 1
        Me.pnlCW2.Location = New System.Drawing.Point(88, 8)
        Me.pnlCW2.Name = "pnlCW2"
        Me.pnlCW2.Size = New System.Drawing.Size(408, 77)
        Me.pnlCW2.TabIndex = 6
        '
        'txtCWAbout
        '
        Me.txtCWAbout.AcceptsReturn = True
        Me.txtCWAbout.AcceptsTab = True
        Me.txtCWAbout.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtCWAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCWAbout.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCWAbout.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCWAbout.Location = New System.Drawing.Point(1, 1)
        Me.txtCWAbout.Multiline = True
        Me.txtCWAbout.Name = "txtCWAbout"
        Me.txtCWAbout.ReadOnly = True
        Me.txtCWAbout.Size = New System.Drawing.Size(406, 75)
        Me.txtCWAbout.TabIndex = 3
        Me.txtCWAbout.Text = ""
        Me.txtCWAbout.WordWrap = False
        '
        'picManufacturer
        '
        Me.picManufacturer.BackColor = System.Drawing.SystemColors.Window
        Me.picManufacturer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picManufacturer.Image = New System.Drawing.Bitmap(16, 16)
        Me.picManufacturer.Location = New System.Drawing.Point(8, 8)
        Me.picManufacturer.Name = "picManufacturer"
        Me.picManufacturer.Size = New System.Drawing.Size(68, 77)
        Me.picManufacturer.TabIndex = 4
        Me.picManufacturer.TabStop = False
        '
        'pnlTitle
        '
        Me.pnlTitle.BackColor = System.Drawing.Color.DarkGray
        Me.pnlTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlTitle.Controls.Add(Me.lblTitle)
        Me.pnlTitle.Controls.Add(Me.picIcon)
        Me.pnlTitle.DockPadding.All = 1
        Me.pnlTitle.Location = New System.Drawing.Point(8, 8)
        Me.pnlTitle.Name = "pnlTitle"
        Me.pnlTitle.Size = New System.Drawing.Size(507, 32)
        Me.pnlTitle.TabIndex = 5
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblTitle.Location = New System.Drawing.Point(27, 1)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(477, 28)
        Me.lblTitle.TabIndex = 5
        Me.lblTitle.Text = "  HART Scan Addin"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picIcon
        '
        Me.picIcon.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.picIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.picIcon.Image = New System.Drawing.Bitmap(16, 16)
        Me.picIcon.Location = New System.Drawing.Point(1, 1)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(26, 28)
        Me.picIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picIcon.TabIndex = 6
        Me.picIcon.TabStop = False
        '
        'ctrlHartScanAbout
        '
        Me.Controls.Add(Me.pnlTitle)
        Me.Controls.Add(Me.pnlPW4)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "ctrlHartScanAbout"
        Me.Size = New System.Drawing.Size(522, 352)
        Me.pnlPW4.ResumeLayout(False)
        Me.pnlPW5.ResumeLayout(False)
        Me.pnlPW.ResumeLayout(False)
        Me.pnlCW1.ResumeLayout(False)
        Me.pnlPW3.ResumeLayout(False)
        Me.pnlCW2.ResumeLayout(False)
        Me.pnlTitle.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
