<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlParameter
#Region "Vom Windows Form-Designer generierter Code "
	Inherits PWUtil3.ctrlPWBase
	
	'Das Formular überschreibt den Löschvorgang der Basisklasse und reinigt die Komponentenliste.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
			m_Language = Nothing
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	'Wird vom Windows Form-Designer benötigt.
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lblModuleDesc As System.Windows.Forms.Label
    Public WithEvents lblModule As System.Windows.Forms.Label
	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblModuleDesc = New System.Windows.Forms.Label()
        Me.lblModule = New System.Windows.Forms.Label()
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
        'ctrlParameter
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Name = "ctrlParameter"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(382, 178)

    End Sub
#End Region 
End Class
