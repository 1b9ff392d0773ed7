Partial Class frmErrorProperties
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    'Das Formular überschreibt den Löschvorgang der Basisklasse und reinigt die Komponentenliste.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(Disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmErrorProperties))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btNext = New System.Windows.Forms.Button
        Me.btPrev = New System.Windows.Forms.Button
        Me.frameData = New System.Windows.Forms.GroupBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.txtNumber = New System.Windows.Forms.TextBox
        Me.txtDate = New System.Windows.Forms.TextBox
        Me.txtSource = New System.Windows.Forms.TextBox
        Me.lblNumber = New System.Windows.Forms.Label
        Me.lblDesc = New System.Windows.Forms.Label
        Me.lblDate = New System.Windows.Forms.Label
        Me.lblSource = New System.Windows.Forms.Label
        Me.btClose = New System.Windows.Forms.Button
        Me.ImageListButtons = New System.Windows.Forms.ImageList(Me.components)
        Me.frameData.SuspendLayout()
        Me.SuspendLayout()
        '
        'btNext
        '
        Me.btNext.BackColor = System.Drawing.SystemColors.Control
        Me.btNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.btNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btNext.ImageIndex = 1
        Me.btNext.ImageList = Me.ImageListButtons
        Me.btNext.Location = New System.Drawing.Point(264, 12)
        Me.btNext.Name = "btNext"
        Me.btNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btNext.Size = New System.Drawing.Size(21, 21)
        Me.btNext.TabIndex = 11
        Me.btNext.TabStop = False
        Me.btNext.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btNext, "Nächster Fehler")
        '
        'btPrev
        '
        Me.btPrev.BackColor = System.Drawing.SystemColors.Control
        Me.btPrev.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPrev.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPrev.ImageIndex = 0
        Me.btPrev.ImageList = Me.ImageListButtons
        Me.btPrev.Location = New System.Drawing.Point(240, 12)
        Me.btPrev.Name = "btPrev"
        Me.btPrev.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPrev.Size = New System.Drawing.Size(21, 21)
        Me.btPrev.TabIndex = 10
        Me.btPrev.TabStop = False
        Me.btPrev.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btPrev, "Vorheriger Fehler")
        '
        'frameData
        '
        Me.frameData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frameData.BackColor = System.Drawing.SystemColors.Control
        Me.frameData.Controls.Add(Me.txtDescription)
        Me.frameData.Controls.Add(Me.btNext)
        Me.frameData.Controls.Add(Me.btPrev)
        Me.frameData.Controls.Add(Me.txtNumber)
        Me.frameData.Controls.Add(Me.txtDate)
        Me.frameData.Controls.Add(Me.txtSource)
        Me.frameData.Controls.Add(Me.lblNumber)
        Me.frameData.Controls.Add(Me.lblDesc)
        Me.frameData.Controls.Add(Me.lblDate)
        Me.frameData.Controls.Add(Me.lblSource)
        Me.frameData.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.frameData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameData.Location = New System.Drawing.Point(8, 8)
        Me.frameData.Name = "frameData"
        Me.frameData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameData.Size = New System.Drawing.Size(428, 297)
        Me.frameData.TabIndex = 2
        Me.frameData.TabStop = False
        Me.frameData.Tag = "NOLANG"
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Control
        Me.txtDescription.Location = New System.Drawing.Point(88, 88)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDescription.Size = New System.Drawing.Size(320, 200)
        Me.txtDescription.TabIndex = 12
        Me.txtDescription.Text = ""
        '
        'txtNumber
        '
        Me.txtNumber.AcceptsReturn = True
        Me.txtNumber.AutoSize = False
        Me.txtNumber.BackColor = System.Drawing.SystemColors.Control
        Me.txtNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtNumber.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtNumber.Location = New System.Drawing.Point(88, 12)
        Me.txtNumber.MaxLength = 0
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.ReadOnly = True
        Me.txtNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtNumber.Size = New System.Drawing.Size(149, 21)
        Me.txtNumber.TabIndex = 9
        Me.txtNumber.TabStop = False
        Me.txtNumber.Text = ""
        '
        'txtDate
        '
        Me.txtDate.AcceptsReturn = True
        Me.txtDate.AutoSize = False
        Me.txtDate.BackColor = System.Drawing.SystemColors.Control
        Me.txtDate.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDate.Location = New System.Drawing.Point(88, 36)
        Me.txtDate.MaxLength = 0
        Me.txtDate.Name = "txtDate"
        Me.txtDate.ReadOnly = True
        Me.txtDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDate.Size = New System.Drawing.Size(149, 21)
        Me.txtDate.TabIndex = 6
        Me.txtDate.TabStop = False
        Me.txtDate.Text = ""
        '
        'txtSource
        '
        Me.txtSource.AcceptsReturn = True
        Me.txtSource.AutoSize = False
        Me.txtSource.BackColor = System.Drawing.SystemColors.Control
        Me.txtSource.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSource.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSource.Location = New System.Drawing.Point(88, 60)
        Me.txtSource.MaxLength = 0
        Me.txtSource.Name = "txtSource"
        Me.txtSource.ReadOnly = True
        Me.txtSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSource.Size = New System.Drawing.Size(321, 21)
        Me.txtSource.TabIndex = 4
        Me.txtSource.TabStop = False
        Me.txtSource.Text = ""
        '
        'lblNumber
        '
        Me.lblNumber.BackColor = System.Drawing.SystemColors.Control
        Me.lblNumber.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNumber.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNumber.Location = New System.Drawing.Point(8, 16)
        Me.lblNumber.Name = "lblNumber"
        Me.lblNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNumber.Size = New System.Drawing.Size(45, 17)
        Me.lblNumber.TabIndex = 8
        Me.lblNumber.Text = "Lfd.Nr."
        '
        'lblDesc
        '
        Me.lblDesc.BackColor = System.Drawing.SystemColors.Control
        Me.lblDesc.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDesc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDesc.Location = New System.Drawing.Point(8, 88)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDesc.Size = New System.Drawing.Size(80, 17)
        Me.lblDesc.TabIndex = 7
        Me.lblDesc.Text = "Beschreibung"
        '
        'lblDate
        '
        Me.lblDate.BackColor = System.Drawing.SystemColors.Control
        Me.lblDate.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDate.Location = New System.Drawing.Point(8, 40)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDate.Size = New System.Drawing.Size(45, 17)
        Me.lblDate.TabIndex = 5
        Me.lblDate.Text = "Datum"
        '
        'lblSource
        '
        Me.lblSource.BackColor = System.Drawing.SystemColors.Control
        Me.lblSource.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSource.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSource.Location = New System.Drawing.Point(8, 64)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSource.Size = New System.Drawing.Size(45, 17)
        Me.lblSource.TabIndex = 3
        Me.lblSource.Text = "Quelle"
        '
        'btClose
        '
        Me.btClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btClose.BackColor = System.Drawing.SystemColors.Control
        Me.btClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClose.Location = New System.Drawing.Point(356, 316)
        Me.btClose.Name = "btClose"
        Me.btClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClose.Size = New System.Drawing.Size(80, 22)
        Me.btClose.TabIndex = 1
        Me.btClose.Text = "&Schließen"
        '
        'ImageListButtons
        '
        Me.ImageListButtons.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListButtons.Images.AddStrip(New System.Drawing.Bitmap(32, 16))
        Me.ImageListButtons.TransparentColor = System.Drawing.Color.Silver
        '
        'frmErrorProperties
        '
        Me.AcceptButton = Me.btClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btClose
        Me.ClientSize = New System.Drawing.Size(442, 344)
        Me.Controls.Add(Me.frameData)
        Me.Controls.Add(Me.btClose)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = System.Drawing.Icon.FromHandle(New System.Drawing.Bitmap(16, 16).GetHicon())
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmErrorProperties"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Fehler Eigenschaften"
        Me.frameData.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents txtDate As System.Windows.Forms.TextBox
    Public WithEvents btNext As System.Windows.Forms.Button
    Public WithEvents frameData As System.Windows.Forms.GroupBox
    Public WithEvents txtSource As System.Windows.Forms.TextBox
    Public WithEvents txtNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Public WithEvents lblDate As System.Windows.Forms.Label
    Public WithEvents btClose As System.Windows.Forms.Button
    Public WithEvents lblNumber As System.Windows.Forms.Label
    Public WithEvents lblSource As System.Windows.Forms.Label
    Public WithEvents btPrev As System.Windows.Forms.Button
    Public WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents ImageListButtons As System.Windows.Forms.ImageList
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Private components As System.ComponentModel.IContainer

#End Region
End Class
