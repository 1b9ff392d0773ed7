Partial Class ctrlClipboard
    Inherits PWUtil3.ctrlPWBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Disposed = True
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents imgTree As System.Windows.Forms.ImageList
    Friend WithEvents btPaste As PWUtil3.ButtonLibrary.CommandButton
    Friend WithEvents treeProject As ctrlTreeView
    Friend WithEvents picButtons As PWUtil3.ButtonLibrary.ButtonBar

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctrlClipboard))
        Me.imgTree = New System.Windows.Forms.ImageList(components)
        Me.btPaste = New PWUtil3.ButtonLibrary.CommandButton
        Me.treeProject = New ctrlTreeView
        Me.picButtons = New PWUtil3.ButtonLibrary.ButtonBar
        Me.picButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgTree
        '
        Me.imgTree.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgTree.Images.AddStrip(New System.Drawing.Bitmap(96, 16))
        Me.imgTree.TransparentColor = System.Drawing.Color.Transparent
        '
        'btPaste
        '
        Me.btPaste.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btPaste.Enabled = False
        Me.btPaste.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPaste.Location = New System.Drawing.Point(308, 6)
        Me.btPaste.Name = "btPaste"
        Me.btPaste.Size = New System.Drawing.Size(80, 22)
        Me.btPaste.TabIndex = 0
        Me.btPaste.Text = "&Einfügen"
        '
        'treeProject
        '
        Me.treeProject.AllowDrop = True
        Me.treeProject.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.treeProject.HideSelection = False
        Me.treeProject.ImageList = Me.imgTree
        Me.treeProject.Location = New System.Drawing.Point(0, 0)
        Me.treeProject.Name = "treeProject"
        Me.treeProject.Size = New System.Drawing.Size(396, 352)
        Me.treeProject.TabIndex = 0
        '
        'picButtons
        '
        Me.picButtons.Controls.Add(Me.btPaste)
        Me.picButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.picButtons.Location = New System.Drawing.Point(0, 347)
        Me.picButtons.Name = "picButtons"
        Me.picButtons.Size = New System.Drawing.Size(394, 33)
        Me.picButtons.TabIndex = 2
        '
        'ctrlClipboard
        '
        Me.Controls.Add(Me.picButtons)
        Me.Controls.Add(Me.treeProject)
        Me.Name = "ctrlClipboard"
        Me.Size = New System.Drawing.Size(394, 380)
        Me.picButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
