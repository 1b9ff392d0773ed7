Partial Class ctrlAbout
    Inherits PWUtil3.ctrlPWBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents frameData As System.Windows.Forms.GroupBox
    Friend WithEvents picDtm As System.Windows.Forms.PictureBox
    Friend WithEvents lblDtm As System.Windows.Forms.Label
    Friend WithEvents txtDtm As System.Windows.Forms.TextBox
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Public WithEvents btOk As System.Windows.Forms.Button
    Public WithEvents btInfo As System.Windows.Forms.Button
    Friend WithEvents txtComponent As System.Windows.Forms.TextBox
    Friend WithEvents lblComponent As System.Windows.Forms.Label
    Friend WithEvents txtVendor As System.Windows.Forms.TextBox
    Friend WithEvents lblVendor As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlAbout))
        Me.frameData = New System.Windows.Forms.GroupBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.txtComponent = New System.Windows.Forms.TextBox
        Me.lblComponent = New System.Windows.Forms.Label
        Me.txtVendor = New System.Windows.Forms.TextBox
        Me.lblVendor = New System.Windows.Forms.Label
        Me.txtDtm = New System.Windows.Forms.TextBox
        Me.lblDtm = New System.Windows.Forms.Label
        Me.picDtm = New System.Windows.Forms.PictureBox
        Me.pnlButtons = New System.Windows.Forms.Panel
        Me.btOk = New System.Windows.Forms.Button
        Me.btInfo = New System.Windows.Forms.Button
        Me.frameData.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'frameData
        '
        Me.frameData.Controls.Add(Me.txtDescription)
        Me.frameData.Controls.Add(Me.lblDescription)
        Me.frameData.Controls.Add(Me.txtComponent)
        Me.frameData.Controls.Add(Me.lblComponent)
        Me.frameData.Controls.Add(Me.txtVendor)
        Me.frameData.Controls.Add(Me.lblVendor)
        Me.frameData.Controls.Add(Me.txtDtm)
        Me.frameData.Controls.Add(Me.lblDtm)
        Me.frameData.Controls.Add(Me.picDtm)
        Me.frameData.Location = New System.Drawing.Point(4, 2)
        Me.frameData.Name = "frameData"
        Me.frameData.Size = New System.Drawing.Size(382, 140)
        Me.frameData.TabIndex = 0
        Me.frameData.TabStop = False
        Me.frameData.Tag = "NOLANG"
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Control
        Me.txtDescription.Location = New System.Drawing.Point(122, 62)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.Size = New System.Drawing.Size(252, 48)
        Me.txtDescription.TabIndex = 8
        Me.txtDescription.TabStop = False
        Me.txtDescription.Text = ""
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(48, 64)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(74, 18)
        Me.lblDescription.TabIndex = 7
        Me.lblDescription.Text = "Beschreibung"
        '
        'txtComponent
        '
        Me.txtComponent.BackColor = System.Drawing.SystemColors.Control
        Me.txtComponent.Location = New System.Drawing.Point(122, 114)
        Me.txtComponent.Name = "txtComponent"
        Me.txtComponent.ReadOnly = True
        Me.txtComponent.Size = New System.Drawing.Size(252, 20)
        Me.txtComponent.TabIndex = 6
        Me.txtComponent.TabStop = False
        Me.txtComponent.Text = ""
        '
        'lblComponent
        '
        Me.lblComponent.Location = New System.Drawing.Point(48, 116)
        Me.lblComponent.Name = "lblComponent"
        Me.lblComponent.Size = New System.Drawing.Size(74, 18)
        Me.lblComponent.TabIndex = 5
        Me.lblComponent.Text = "Komponente"
        '
        'txtVendor
        '
        Me.txtVendor.BackColor = System.Drawing.SystemColors.Control
        Me.txtVendor.Location = New System.Drawing.Point(122, 36)
        Me.txtVendor.Name = "txtVendor"
        Me.txtVendor.ReadOnly = True
        Me.txtVendor.Size = New System.Drawing.Size(252, 20)
        Me.txtVendor.TabIndex = 4
        Me.txtVendor.TabStop = False
        Me.txtVendor.Text = ""
        '
        'lblVendor
        '
        Me.lblVendor.Location = New System.Drawing.Point(48, 38)
        Me.lblVendor.Name = "lblVendor"
        Me.lblVendor.Size = New System.Drawing.Size(54, 18)
        Me.lblVendor.TabIndex = 3
        Me.lblVendor.Text = "Hersteller"
        '
        'txtDtm
        '
        Me.txtDtm.BackColor = System.Drawing.SystemColors.Control
        Me.txtDtm.Location = New System.Drawing.Point(122, 12)
        Me.txtDtm.Name = "txtDtm"
        Me.txtDtm.ReadOnly = True
        Me.txtDtm.Size = New System.Drawing.Size(252, 20)
        Me.txtDtm.TabIndex = 2
        Me.txtDtm.TabStop = False
        Me.txtDtm.Text = ""
        '
        'lblDtm
        '
        Me.lblDtm.Location = New System.Drawing.Point(48, 14)
        Me.lblDtm.Name = "lblDtm"
        Me.lblDtm.Size = New System.Drawing.Size(54, 18)
        Me.lblDtm.TabIndex = 1
        Me.lblDtm.Text = "Gerät"
        '
        'picDtm
        '
        Me.picDtm.Image = New System.Drawing.Bitmap(32, 32)
        Me.picDtm.Location = New System.Drawing.Point(8, 14)
        Me.picDtm.Name = "picDtm"
        Me.picDtm.Size = New System.Drawing.Size(32, 32)
        Me.picDtm.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picDtm.TabIndex = 0
        Me.picDtm.TabStop = False
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btOk)
        Me.pnlButtons.Controls.Add(Me.btInfo)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 146)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(390, 28)
        Me.pnlButtons.TabIndex = 1
        '
        'btOk
        '
        Me.btOk.BackColor = System.Drawing.SystemColors.Control
        Me.btOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.btOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btOk.Location = New System.Drawing.Point(300, 4)
        Me.btOk.Name = "btOk"
        Me.btOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btOk.Size = New System.Drawing.Size(85, 21)
        Me.btOk.TabIndex = 11
        Me.btOk.Text = "&OK"
        '
        'btInfo
        '
        Me.btInfo.BackColor = System.Drawing.SystemColors.Control
        Me.btInfo.Cursor = System.Windows.Forms.Cursors.Default
        Me.btInfo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btInfo.Location = New System.Drawing.Point(216, 4)
        Me.btInfo.Name = "btInfo"
        Me.btInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btInfo.Size = New System.Drawing.Size(85, 21)
        Me.btInfo.TabIndex = 12
        Me.btInfo.Text = "&Info  über"
        '
        'ctrlAbout
        '
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.frameData)
        Me.Name = "ctrlAbout"
        Me.Size = New System.Drawing.Size(390, 174)
        Me.frameData.ResumeLayout(False)
        Me.pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
