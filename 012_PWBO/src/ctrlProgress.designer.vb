Partial Class ctrlProgress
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
		Me.components = New System.ComponentModel.Container
		Me.lblActionActive = New System.Windows.Forms.Label
		Me.btCancel = New System.Windows.Forms.Button
		Me.lblState = New System.Windows.Forms.Label
		Me.ctrlLedIndicator = New ctrlLEDIndicator
		Me.timIndicator = New System.Windows.Forms.Timer(Me.components)
		Me.SuspendLayout()
		'
		'lblActionActive
		'
		Me.lblActionActive.BackColor = System.Drawing.SystemColors.Control
		Me.lblActionActive.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblActionActive.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblActionActive.Location = New System.Drawing.Point(6, 22)
		Me.lblActionActive.Name = "lblActionActive"
		Me.lblActionActive.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblActionActive.Size = New System.Drawing.Size(294, 28)
		Me.lblActionActive.TabIndex = 13
		Me.lblActionActive.Text = "PACTware Aktion aktiv. Bitte haben Sie einen Moment Geduld."
		Me.lblActionActive.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'btCancel
		'
		Me.btCancel.BackColor = System.Drawing.SystemColors.Control
		Me.btCancel.Cursor = System.Windows.Forms.Cursors.Arrow
		Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btCancel.Location = New System.Drawing.Point(224, 50)
		Me.btCancel.Name = "btCancel"
		Me.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCancel.Size = New System.Drawing.Size(77, 22)
		Me.btCancel.TabIndex = 11
		Me.btCancel.Text = "&Abbruch"
		'
		'lblState
		'
		Me.lblState.BackColor = System.Drawing.SystemColors.Control
		Me.lblState.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblState.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblState.Location = New System.Drawing.Point(6, 6)
		Me.lblState.Name = "lblState"
		Me.lblState.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblState.Size = New System.Drawing.Size(293, 13)
		Me.lblState.TabIndex = 12
		Me.lblState.Text = "Status"
		Me.lblState.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'ctrlLedIndicator
		'
		Me.ctrlLedIndicator.Location = New System.Drawing.Point(6, 50)
		Me.ctrlLedIndicator.Name = "ctrlLedIndicator"
		Me.ctrlLedIndicator.Size = New System.Drawing.Size(32, 24)
		Me.ctrlLedIndicator.TabIndex = 9
		'
		'timIndicator
		'
		Me.timIndicator.Enabled = True
		'
		'ctrlProgress
		'
		Me.Controls.Add(Me.lblActionActive)
		Me.Controls.Add(Me.ctrlLedIndicator)
		Me.Controls.Add(Me.btCancel)
		Me.Controls.Add(Me.lblState)
		Me.Name = "ctrlProgress"
		Me.Size = New System.Drawing.Size(310, 80)
		Me.ResumeLayout(False)

	End Sub
	Public WithEvents lblActionActive As System.Windows.Forms.Label
	Public WithEvents btCancel As System.Windows.Forms.Button
	Public WithEvents lblState As System.Windows.Forms.Label
	Friend WithEvents ctrlLedIndicator As ctrlLEDIndicator
	Friend WithEvents timIndicator As System.Windows.Forms.Timer
#End Region 
End Class
