Partial Class ctrlChanged
#Region "Windows Form Designer generated code "
	'UPGRADE_NOTE: Dispose wurde aktualisiert, um die Bereinigung benutzerdefinierten Codes zu unterstützen. Klicken Sie hier, um weitere Informationen zu erhalten: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
			m_Language = Nothing
		End If
		MyBase.Dispose(disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlChanged))
		Me.btNo = New System.Windows.Forms.Button
		Me.btHelp = New System.Windows.Forms.Button
		Me.btCancel = New System.Windows.Forms.Button
		Me.btYes = New System.Windows.Forms.Button
		Me.Image1 = New System.Windows.Forms.PictureBox
		Me.lblText0 = New System.Windows.Forms.Label
		Me.lblText1 = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'btNo
		'
		Me.btNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btNo.BackColor = System.Drawing.SystemColors.Control
		Me.btNo.Cursor = System.Windows.Forms.Cursors.Default
		Me.btNo.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btNo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btNo.Location = New System.Drawing.Point(152, 56)
		Me.btNo.Name = "btNo"
		Me.btNo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btNo.Size = New System.Drawing.Size(80, 22)
		Me.btNo.TabIndex = 7
		Me.btNo.Text = "&Nein"
		'
		'btHelp
		'
		Me.btHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btHelp.BackColor = System.Drawing.SystemColors.Control
		Me.btHelp.Cursor = System.Windows.Forms.Cursors.Default
		Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btHelp.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btHelp.Location = New System.Drawing.Point(328, 56)
		Me.btHelp.Name = "btHelp"
		Me.btHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btHelp.Size = New System.Drawing.Size(80, 22)
		Me.btHelp.TabIndex = 9
		Me.btHelp.Text = "&Hilfe"
		'
		'btCancel
		'
		Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btCancel.BackColor = System.Drawing.SystemColors.Control
		Me.btCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btCancel.Location = New System.Drawing.Point(240, 56)
		Me.btCancel.Name = "btCancel"
		Me.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCancel.Size = New System.Drawing.Size(80, 22)
		Me.btCancel.TabIndex = 8
		Me.btCancel.Text = "&Abbruch"
		'
		'btYes
		'
		Me.btYes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btYes.BackColor = System.Drawing.SystemColors.Control
		Me.btYes.Cursor = System.Windows.Forms.Cursors.Default
		Me.btYes.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btYes.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btYes.Location = New System.Drawing.Point(64, 56)
		Me.btYes.Name = "btYes"
		Me.btYes.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btYes.Size = New System.Drawing.Size(80, 22)
		Me.btYes.TabIndex = 6
		Me.btYes.Text = "&Ja"
		'
		'Image1
		'
		Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Image1.Image = New System.Drawing.Bitmap(1, 1) ' blank placeholder: the image resource is not in the source
		Me.Image1.Location = New System.Drawing.Point(8, 8)
		Me.Image1.Name = "Image1"
		Me.Image1.Size = New System.Drawing.Size(32, 32)
		Me.Image1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
		Me.Image1.TabIndex = 11
		Me.Image1.TabStop = False
		'
		'lblText0
		'
		Me.lblText0.BackColor = System.Drawing.SystemColors.Control
		Me.lblText0.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblText0.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblText0.Location = New System.Drawing.Point(56, 8)
		Me.lblText0.Name = "lblText0"
		Me.lblText0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblText0.Size = New System.Drawing.Size(348, 17)
		Me.lblText0.TabIndex = 10
		Me.lblText0.Text = "Sie haben Geräteparameter geändert."
		Me.lblText0.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'lblText1
		'
		Me.lblText1.BackColor = System.Drawing.SystemColors.Control
		Me.lblText1.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblText1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblText1.Location = New System.Drawing.Point(56, 24)
		Me.lblText1.Name = "lblText1"
		Me.lblText1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblText1.Size = New System.Drawing.Size(348, 17)
		Me.lblText1.TabIndex = 12
		Me.lblText1.Text = "Wollen Sie die Daten speichern?"
		Me.lblText1.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'ctrlChanged
		'
		Me.Controls.Add(Me.btNo)
		Me.Controls.Add(Me.btHelp)
		Me.Controls.Add(Me.btCancel)
		Me.Controls.Add(Me.btYes)
		Me.Controls.Add(Me.Image1)
		Me.Controls.Add(Me.lblText0)
		Me.Controls.Add(Me.lblText1)
		Me.Name = "ctrlChanged"
		Me.Size = New System.Drawing.Size(416, 88)
		Me.ResumeLayout(False)

	End Sub
	Public WithEvents btNo As System.Windows.Forms.Button
	Public WithEvents btHelp As System.Windows.Forms.Button
	Public WithEvents btCancel As System.Windows.Forms.Button
	Public WithEvents btYes As System.Windows.Forms.Button
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
	Public WithEvents lblText0 As System.Windows.Forms.Label
	Public WithEvents lblText1 As System.Windows.Forms.Label
#End Region 
End Class
