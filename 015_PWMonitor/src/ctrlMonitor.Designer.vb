Partial Class ctrlMonitor
    Inherits PWUtil3.ctrlPWBase

    'UserControl overrides Dispose to clean up the component list.
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        m_Language = Nothing
        m_AddLogDelegate = Nothing
        m_ClearLogsDelegate = Nothing
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents flxComm As C1.Win.C1FlexGrid.C1FlexGrid
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.flxComm = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.cmnComm = New System.Windows.Forms.ContextMenu()
        Me.mnColumnSource = New System.Windows.Forms.MenuItem()
        Me.mnColumnDestination = New System.Windows.Forms.MenuItem()
        Me.mnColumnTimeStamp = New System.Windows.Forms.MenuItem()
        Me.mnColumnMsgClass = New System.Windows.Forms.MenuItem()
        Me.mnColumnMsgText = New System.Windows.Forms.MenuItem()
        Me.btDispMode = New PWUtil3.ButtonLibrary.CommandButton()
        Me.btRecMode = New PWUtil3.ButtonLibrary.CommandButton()
        Me.btClear = New PWUtil3.ButtonLibrary.CommandButton()
        Me.btSave = New PWUtil3.ButtonLibrary.CommandButton()
        Me.btOpen = New PWUtil3.ButtonLibrary.CommandButton()
        Me.btSettings = New PWUtil3.ButtonLibrary.CommandButton()
        Me.comdlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.comdlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.timUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonBar = New PWUtil3.ButtonLibrary.ButtonBar()
        Me.lblSep = New System.Windows.Forms.Label()
        CType(Me.flxComm, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ButtonBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'flxComm
        '
        Me.flxComm.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.flxComm.ColumnInfo = "6,1,0,0,0,85,Columns:0{Width:40;AllowSorting:False;Name:""EntryNr"";AllowEditing:Fa" & _
            "lse;}" & Global.Microsoft.VisualBasic.ChrW(9) & "1{Width:90;Name:""Source"";AllowEditing:False;DataType:System.Str" & _
            "ing;TextAlign:LeftCenter;}" & Global.Microsoft.VisualBasic.ChrW(9) & "2{Width:90;Name:""Destination"";AllowEditing:False;DataType:System." & _
            "String;TextAlign:LeftCenter;}" & Global.Microsoft.VisualBasic.ChrW(9) & "3{Width:140;Name:""TimeStamp"";AllowEditing:False;DataType:System" & _
            ".DateTime;TextAlign:LeftCenter;ImageAlignFixed:RightCenter;}" & Global.Microsoft.VisualBasic.ChrW(9) & "4{Width:80;Name:""MsgClas" & _
            "s"";AllowEditing:False;DataType:System.String;TextAlign:LeftCenter;}" & Global.Microsoft.VisualBasic.ChrW(9) & "5{Width:100;Name:""MsgT" & _
            "ext"";AllowEditing:False;DataType:System.String;TextAlign:LeftCenter;}" & Global.Microsoft.VisualBasic.ChrW(9) & ""
        Me.flxComm.ContextMenu = Me.cmnComm
        Me.flxComm.ExtendLastCol = True
        Me.flxComm.Location = New System.Drawing.Point(0, 0)
        Me.flxComm.Name = "flxComm"
        Me.flxComm.Rows.Count = 1
        Me.flxComm.Rows.DefaultSize = 17
        Me.flxComm.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
        Me.flxComm.Size = New System.Drawing.Size(760, 319)
        Me.flxComm.StyleInfo = "Normal{Font:Microsoft Sans Serif, 8.25pt;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Alternate{}" & Global.Microsoft.VisualBasic.ChrW(9) & _
            "Fixed{BackColor:Control;ForeColor:ControlText;Border:Flat,1,ControlDark,Both;}" & Global.Microsoft.VisualBasic.ChrW(9) & "High" & _
            "light{BackColor:Highlight;ForeColor:HighlightText;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Focus{BackColor:Highlight;Fore" & _
            "Color:HighlightText;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Editor{}" & Global.Microsoft.VisualBasic.ChrW(9) & "Search{BackColor:Highlight;F" & _
            "oreColor:HighlightText;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Frozen{BackColor:Beige;}" & Global.Microsoft.VisualBasic.ChrW(9) & "NewRow{}" & Global.Microsoft.VisualBasic.ChrW(9) & "Emp" & _
            "tyArea{BackColor:AppWorkspace;Border:Flat,1,ControlDarkDark,Both;}" & Global.Microsoft.VisualBasic.ChrW(9) & "GrandTotal{BackColor:Black;" & _
            "ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal0{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal1{BackColo" & _
            "r:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal2{BackColor:ControlDarkDark;ForeColor:Wh" & _
            "ite;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal3{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal4{BackColor:Contro" & _
            "lDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "Subtotal5{BackColor:ControlDarkDark;ForeColor:White;}" & Global.Microsoft.VisualBasic.ChrW(9) & "MsgDebug{For" & _
            "eColor:Green;}" & Global.Microsoft.VisualBasic.ChrW(9) & "MsgError{ForeColor:Red;}" & Global.Microsoft.VisualBasic.ChrW(9) & "MsgFDTCall{ForeColor:Blue;}" & Global.Microsoft.VisualBasic.ChrW(9) & ""
        Me.flxComm.TabIndex = 0
        '
        'cmnComm
        '
        Me.cmnComm.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnColumnSource, Me.mnColumnDestination, Me.mnColumnTimeStamp, Me.mnColumnMsgClass, Me.mnColumnMsgText})
        '
        'mnColumnSource
        '
        Me.mnColumnSource.Checked = True
        Me.mnColumnSource.Index = 0
        Me.mnColumnSource.Text = "Quelle"
        '
        'mnColumnDestination
        '
        Me.mnColumnDestination.Checked = True
        Me.mnColumnDestination.Index = 1
        Me.mnColumnDestination.Text = "Ziel"
        '
        'mnColumnTimeStamp
        '
        Me.mnColumnTimeStamp.Checked = True
        Me.mnColumnTimeStamp.Index = 2
        Me.mnColumnTimeStamp.Text = "Zeitstempel"
        '
        'mnColumnMsgClass
        '
        Me.mnColumnMsgClass.Checked = True
        Me.mnColumnMsgClass.Index = 3
        Me.mnColumnMsgClass.Text = "Klasse"
        '
        'mnColumnMsgText
        '
        Me.mnColumnMsgText.Checked = True
        Me.mnColumnMsgText.Index = 4
        Me.mnColumnMsgText.Text = "Meldungs-Text"
        '
        'btDispMode
        '
        Me.btDispMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btDispMode.BackColor = System.Drawing.SystemColors.Control
        Me.btDispMode.Cursor = System.Windows.Forms.Cursors.Default
        Me.btDispMode.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btDispMode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btDispMode.Location = New System.Drawing.Point(124, 6)
        Me.btDispMode.Name = "btDispMode"
        Me.btDispMode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btDispMode.Size = New System.Drawing.Size(110, 22)
        Me.btDispMode.TabIndex = 2
        Me.btDispMode.Text = "Anzei&gemodus"
        '
        'btRecMode
        '
        Me.btRecMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btRecMode.BackColor = System.Drawing.SystemColors.Control
        Me.btRecMode.Cursor = System.Windows.Forms.Cursors.Default
        Me.btRecMode.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btRecMode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btRecMode.Location = New System.Drawing.Point(8, 6)
        Me.btRecMode.Name = "btRecMode"
        Me.btRecMode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btRecMode.Size = New System.Drawing.Size(110, 22)
        Me.btRecMode.TabIndex = 1
        Me.btRecMode.Text = "Auf&zeichnungsm..."
        '
        'btClear
        '
        Me.btClear.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btClear.BackColor = System.Drawing.SystemColors.Control
        Me.btClear.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClear.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClear.Location = New System.Drawing.Point(664, 6)
        Me.btClear.Name = "btClear"
        Me.btClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClear.Size = New System.Drawing.Size(85, 22)
        Me.btClear.TabIndex = 7
        Me.btClear.Text = "&Löschen"
        '
        'btSave
        '
        Me.btSave.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btSave.BackColor = System.Drawing.SystemColors.Control
        Me.btSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.btSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btSave.Location = New System.Drawing.Point(572, 6)
        Me.btSave.Name = "btSave"
        Me.btSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btSave.Size = New System.Drawing.Size(85, 22)
        Me.btSave.TabIndex = 6
        Me.btSave.Text = "&Speichern"
        '
        'btOpen
        '
        Me.btOpen.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btOpen.BackColor = System.Drawing.SystemColors.Control
        Me.btOpen.Cursor = System.Windows.Forms.Cursors.Default
        Me.btOpen.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btOpen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btOpen.Location = New System.Drawing.Point(476, 6)
        Me.btOpen.Name = "btOpen"
        Me.btOpen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btOpen.Size = New System.Drawing.Size(85, 22)
        Me.btOpen.TabIndex = 5
        Me.btOpen.Text = "&Öffnen"
        '
        'btSettings
        '
        Me.btSettings.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btSettings.BackColor = System.Drawing.SystemColors.Control
        Me.btSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.btSettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btSettings.Location = New System.Drawing.Point(380, 6)
        Me.btSettings.Name = "btSettings"
        Me.btSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btSettings.Size = New System.Drawing.Size(85, 22)
        Me.btSettings.TabIndex = 4
        Me.btSettings.Text = "&Einstellungen"
        '
        'comdlgSave
        '
        Me.comdlgSave.DefaultExt = "LOG"
        Me.comdlgSave.Filter = "Log Files (*.LOG)|*.LOG"
        '
        'comdlgOpen
        '
        Me.comdlgOpen.DefaultExt = "LOG"
        Me.comdlgOpen.Filter = "Log Files (*.LOG)|*.LOG"
        '
        'timUpdate
        '
        Me.timUpdate.Enabled = True
        Me.timUpdate.Interval = 1
        '
        'ButtonBar
        '
        Me.ButtonBar.Controls.Add(Me.lblSep)
        Me.ButtonBar.Controls.Add(Me.btClear)
        Me.ButtonBar.Controls.Add(Me.btSave)
        Me.ButtonBar.Controls.Add(Me.btOpen)
        Me.ButtonBar.Controls.Add(Me.btSettings)
        Me.ButtonBar.Controls.Add(Me.btRecMode)
        Me.ButtonBar.Controls.Add(Me.btDispMode)
        Me.ButtonBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonBar.Location = New System.Drawing.Point(0, 319)
        Me.ButtonBar.Name = "ButtonBar"
        Me.ButtonBar.Size = New System.Drawing.Size(760, 33)
        Me.ButtonBar.TabIndex = 13
        Me.ButtonBar.UseMaxLeftOffset = False
        '
        'lblSep
        '
        Me.lblSep.Location = New System.Drawing.Point(240, 6)
        Me.lblSep.Name = "lblSep"
        Me.lblSep.Size = New System.Drawing.Size(136, 16)
        Me.lblSep.TabIndex = 3
        '
        'ctrlMonitor
        '
        Me.Controls.Add(Me.ButtonBar)
        Me.Controls.Add(Me.flxComm)
        Me.Name = "ctrlMonitor"
        Me.Size = New System.Drawing.Size(760, 352)
        CType(Me.flxComm, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ButtonBar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents btClear As PWUtil3.ButtonLibrary.CommandButton
    Public WithEvents btSave As PWUtil3.ButtonLibrary.CommandButton
    Public WithEvents btSettings As PWUtil3.ButtonLibrary.CommandButton
    Friend WithEvents comdlgSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents comdlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents timUpdate As System.Windows.Forms.Timer
    Public WithEvents btDispMode As PWUtil3.ButtonLibrary.CommandButton
    Public WithEvents btRecMode As PWUtil3.ButtonLibrary.CommandButton
    Public WithEvents btOpen As PWUtil3.ButtonLibrary.CommandButton
    Friend WithEvents cmnComm As System.Windows.Forms.ContextMenu
    Friend WithEvents mnColumnSource As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnDestination As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnTimeStamp As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnMsgClass As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnMsgText As System.Windows.Forms.MenuItem
    Friend WithEvents ButtonBar As PWUtil3.ButtonLibrary.ButtonBar
    Friend WithEvents lblSep As System.Windows.Forms.Label

End Class
