<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlErrorMonitor
    Inherits PWUtil3.ctrlPWBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            DoDispose()
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
	Friend WithEvents comdlgSave As System.Windows.Forms.SaveFileDialog
	Friend WithEvents lsvData As PWUtil3.ctrlListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Public WithEvents btClear As PWUtil3.ButtonLibrary.CommandButton
    Public WithEvents btSave As PWUtil3.ButtonLibrary.CommandButton
    Public WithEvents btAcknowledge As PWUtil3.ButtonLibrary.CommandButton
    Friend WithEvents ButtonBar As PWUtil3.ButtonLibrary.ButtonBar
    Public WithEvents lblError As System.Windows.Forms.Label
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.comdlgSave = New System.Windows.Forms.SaveFileDialog
        Me.btClear = New PWUtil3.ButtonLibrary.CommandButton
        Me.btSave = New PWUtil3.ButtonLibrary.CommandButton
        Me.btAcknowledge = New PWUtil3.ButtonLibrary.CommandButton
        Me.lsvData = New PWUtil3.ctrlListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ButtonBar = New PWUtil3.ButtonLibrary.ButtonBar
        Me.lblError = New System.Windows.Forms.Label
        Me.ButtonBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'comdlgSave
        '
        Me.comdlgSave.DefaultExt = "LOG"
        Me.comdlgSave.Filter = "Log Files (*.LOG)|*.LOG"
        '
        'btClear
        '
        Me.btClear.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btClear.BackColor = System.Drawing.SystemColors.Control
        Me.btClear.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClear.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClear.Location = New System.Drawing.Point(580, 6)
        Me.btClear.Name = "btClear"
        Me.btClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClear.Size = New System.Drawing.Size(80, 22)
        Me.btClear.TabIndex = 4
        Me.btClear.Text = "&Löschen"
        '
        'btSave
        '
        Me.btSave.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btSave.BackColor = System.Drawing.SystemColors.Control
        Me.btSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.btSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btSave.Location = New System.Drawing.Point(492, 6)
        Me.btSave.Name = "btSave"
        Me.btSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btSave.Size = New System.Drawing.Size(80, 22)
        Me.btSave.TabIndex = 3
        Me.btSave.Text = "&Speichern"
        '
        'btAcknowledge
        '
        Me.btAcknowledge.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btAcknowledge.BackColor = System.Drawing.SystemColors.Control
        Me.btAcknowledge.Cursor = System.Windows.Forms.Cursors.Default
        Me.btAcknowledge.Enabled = False
        Me.btAcknowledge.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btAcknowledge.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btAcknowledge.Location = New System.Drawing.Point(404, 6)
        Me.btAcknowledge.Name = "btAcknowledge"
        Me.btAcknowledge.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btAcknowledge.Size = New System.Drawing.Size(80, 22)
        Me.btAcknowledge.TabIndex = 2
        Me.btAcknowledge.Text = "&Aktualisieren"
        '
        'lsvData
        '
        Me.lsvData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lsvData.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.lsvData.FullRowSelect = True
        Me.lsvData.GridLines = True
        Me.lsvData.HideSelection = False
        Me.lsvData.Location = New System.Drawing.Point(0, 0)
        Me.lsvData.MultiSelect = False
        Me.lsvData.Name = "lsvData"
        Me.lsvData.Size = New System.Drawing.Size(668, 300)
        Me.lsvData.TabIndex = 0
        Me.lsvData.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Lfd.Nr."
        Me.ColumnHeader1.Width = 53
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Datum"
        Me.ColumnHeader2.Width = 115
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Quelle"
        Me.ColumnHeader3.Width = 109
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Text"
        Me.ColumnHeader4.Width = 387
        '
        'ButtonBar
        '
        Me.ButtonBar.Controls.Add(Me.lblError)
        Me.ButtonBar.Controls.Add(Me.btAcknowledge)
        Me.ButtonBar.Controls.Add(Me.btSave)
        Me.ButtonBar.Controls.Add(Me.btClear)
        Me.ButtonBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonBar.Location = New System.Drawing.Point(0, 299)
        Me.ButtonBar.Name = "ButtonBar"
        Me.ButtonBar.Size = New System.Drawing.Size(668, 33)
        Me.ButtonBar.TabIndex = 7
        Me.ButtonBar.UseMaxLeftOffset = False
        '
        'lblError
        '
        Me.lblError.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblError.BackColor = System.Drawing.Color.Transparent
        Me.lblError.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblError.ForeColor = System.Drawing.Color.Red
        Me.lblError.Location = New System.Drawing.Point(8, 6)
        Me.lblError.Name = "lblError"
        Me.lblError.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblError.Size = New System.Drawing.Size(388, 22)
        Me.lblError.TabIndex = 1
        Me.lblError.Tag = "NOLANG"
        Me.lblError.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ctrlErrorMonitor
        '
        Me.Controls.Add(Me.ButtonBar)
        Me.Controls.Add(Me.lsvData)
        Me.Name = "ctrlErrorMonitor"
        Me.Size = New System.Drawing.Size(668, 332)
        Me.ButtonBar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
