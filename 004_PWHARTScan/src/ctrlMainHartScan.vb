' Declares the state of a Windows Forms user control derived from ctrlPWBase. It holds WithEvents
' fields for its child controls: tabs, panels, list views, a tree view, timers, image lists, file
' dialogs and three asynchronizer components. Integer constants number the context-menu entries,
' match and info icons, tree node kinds, list-view columns and layout sizes. Private fields hold
' IPACTwareWindow, IPACTwareControlEvents, clsAddin and clsBO references together with scan and
' window flags. Because the child and business-object fields are WithEvents, reassigning one moves
' any Handles-bound handlers to the new object.
Imports System.ComponentModel
Imports System.Threading
Imports PWID
Imports PWDotNetMagic

#Region "Main Control"

Partial Public Class ctrlMainHartScan
	Inherits ctrlPWBase

#Region "Controls"

	''' <summary>
	''' Being Friend, these fields can be reached from anywhere in the same assembly, not only from
	''' this class.
	''' </summary>
	Friend WithEvents rtfXml As System.Windows.Forms.RichTextBox
	Friend WithEvents chComments As System.Windows.Forms.ColumnHeader
	Friend WithEvents chOnlineScanData As System.Windows.Forms.ColumnHeader
	Friend WithEvents pnlWaiting As System.Windows.Forms.Panel
	Friend WithEvents chkAdditionalScan As System.Windows.Forms.CheckBox
	Friend WithEvents lblWaitingText As System.Windows.Forms.Label
	Friend WithEvents hlpMain As System.Windows.Forms.HelpProvider
	Friend WithEvents tabLog As System.Windows.Forms.TabPage
	Friend WithEvents pnlLog As System.Windows.Forms.Panel
	Friend WithEvents grpLog As System.Windows.Forms.GroupBox
	Friend WithEvents btnLoadXml As System.Windows.Forms.Button
	Friend WithEvents tabAdvanced As System.Windows.Forms.TabPage
	Friend WithEvents btnClearLog As System.Windows.Forms.Button
	Friend WithEvents rtfLog As System.Windows.Forms.RichTextBox
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents pnlWaitCancel As System.Windows.Forms.Panel
	Friend WithEvents lblTitle As System.Windows.Forms.Label
	Friend WithEvents picIcon As System.Windows.Forms.PictureBox
	Friend WithEvents picManufacturer As System.Windows.Forms.PictureBox
	Friend WithEvents chScanInfo As System.Windows.Forms.ColumnHeader
	Friend WithEvents chDTMInfo As System.Windows.Forms.ColumnHeader
	Friend WithEvents imgList As System.Windows.Forms.ImageList
	''' <summary>
	''' Each asynchronizer is a separate WithEvents field, so each can carry its own handlers
	''' independently of the other two.
	''' </summary>
	Friend WithEvents ctrlFdtScanAsync As AsynchronizerLibrary.ctrlAsynchronizer
	Friend WithEvents ctrlOnlineAsyncronizer As AsynchronizerLibrary.ctrlAsynchronizer
	Friend WithEvents ctrlScanAsync As AsynchronizerLibrary.ctrlAsynchronizer
	Friend WithEvents btnHelp As System.Windows.Forms.Button
	Friend WithEvents tabAbout As System.Windows.Forms.TabPage
	Friend WithEvents grpAbout As System.Windows.Forms.GroupBox
	Friend WithEvents txtAboutText As System.Windows.Forms.TextBox
	Friend WithEvents pnlAbout As System.Windows.Forms.Panel
	''' <summary>
	''' The numbered column headers keep the names they were given; nothing in their names ties them
	''' to a particular list view.
	''' </summary>
	Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
	Friend WithEvents imgMenu As System.Windows.Forms.ImageList
	Friend WithEvents imgOnlineIndicator As System.Windows.Forms.ImageList
	''' <summary>
	''' Unlike tmrEffect and tmrTimeOut, this is a System.Timers.Timer. Its Elapsed event runs on a
	''' thread-pool thread unless SynchronizingObject is set, so a handler that touches controls
	''' must marshal back to the UI thread.
	''' </summary>
	Friend WithEvents tmrOnlineIndicator As System.Timers.Timer
	Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
	Friend WithEvents tabTopology As System.Windows.Forms.TabPage
	Friend WithEvents picOnlineIndicator As System.Windows.Forms.PictureBox
	Friend WithEvents tabSettings As System.Windows.Forms.TabPage
	Friend WithEvents grpAdvanced As System.Windows.Forms.GroupBox
	Friend WithEvents pnlAdvancedSettings As System.Windows.Forms.Panel
	Friend WithEvents lblHeader As System.Windows.Forms.Label
	Friend WithEvents pnlSettings As System.Windows.Forms.Panel
	Friend WithEvents grpProject As System.Windows.Forms.GroupBox
	Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
	Friend WithEvents btnStop As System.Windows.Forms.Button
	Friend WithEvents btnStart As System.Windows.Forms.Button
	Friend WithEvents pnlInfo As System.Windows.Forms.Panel
	Friend WithEvents tbMain As System.Windows.Forms.TabControl
	Friend WithEvents lstInfo As System.Windows.Forms.ListView
	Friend WithEvents pnlHeader As System.Windows.Forms.Panel
	Friend WithEvents pnlFooter As System.Windows.Forms.Panel
	Friend WithEvents pnlMain As System.Windows.Forms.Panel
	Friend WithEvents imgContextMenu As System.Windows.Forms.ImageList
	Friend WithEvents pnlTopology As System.Windows.Forms.Panel
	Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
	Friend WithEvents grpFoundDevices As System.Windows.Forms.GroupBox
	Friend WithEvents btnSavePath As System.Windows.Forms.Button
	''' <summary>
	''' A System.Windows.Forms.Timer raises Tick on the UI thread, so its handlers can update
	''' controls directly.
	''' </summary>
	Friend WithEvents tmrEffect As System.Windows.Forms.Timer
	Friend WithEvents imgTree As System.Windows.Forms.ImageList
	Friend WithEvents Properties As System.Windows.Forms.ColumnHeader
	Friend WithEvents cbxDTMs As System.Windows.Forms.ComboBox
	Friend WithEvents lstDTMInfo As System.Windows.Forms.ListView
	Friend WithEvents pnlDTMInfo As System.Windows.Forms.Panel
	Friend WithEvents trTopology As System.Windows.Forms.TreeView
	Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
	Friend WithEvents btnApply As System.Windows.Forms.Button
	Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
	Friend WithEvents btnMatch As System.Windows.Forms.Button
	Friend WithEvents lblAction As System.Windows.Forms.Label
	Friend WithEvents txtProjectName As System.Windows.Forms.TextBox
	Friend WithEvents lblProgressMessage As System.Windows.Forms.Label
	Friend WithEvents grpCommDtm As System.Windows.Forms.GroupBox
	Friend WithEvents picHeader As System.Windows.Forms.PictureBox
	Friend WithEvents picTimeOut As System.Windows.Forms.PictureBox
	Friend WithEvents chkAutoScan As System.Windows.Forms.CheckBox
	Friend WithEvents imgTimeOut As System.Windows.Forms.ImageList
	Friend WithEvents tmrTimeOut As System.Windows.Forms.Timer
	Friend WithEvents dlgOpenXml As System.Windows.Forms.OpenFileDialog
	Friend WithEvents btnClearXml As System.Windows.Forms.Button
	Friend WithEvents chkConnectBefore As System.Windows.Forms.CheckBox
	Friend WithEvents chkConnectAfter As System.Windows.Forms.CheckBox
	Friend WithEvents chkUpload As System.Windows.Forms.CheckBox
	Friend WithEvents chkAddFound As System.Windows.Forms.CheckBox
	Friend WithEvents chkCloseWindow As System.Windows.Forms.CheckBox
	Friend WithEvents chkMinimize As System.Windows.Forms.CheckBox
	Friend WithEvents chkSaveAs As System.Windows.Forms.CheckBox

#End Region

#Region "Constants"

	''' <summary>
	''' Constants of the context menus.
	''' </summary>
	Private Const CMENU_EXCLUDE As Integer = 0	'Exclude the device of the match
	''' <summary>
	''' The values run 0, 1, 2 with no gaps. That suits indexing a zero-based collection, but
	''' inserting an entry in the middle would mean shifting every later value.
	''' </summary>
	Private Const CMENU_REMOVE As Integer = 1	'Remove the device from the scan
	Private Const CMENU_ONLINE As Integer = 2	'Start an online scan for this device

	''' <summary>
	''' Constants of the matchinfo.
	''' </summary>
	Private Const CMATCH_BEST As Integer = 3
	''' <summary>
	''' The match values continue from 3 to 7, after the context-menu values 0 to 2, so these two
	''' sets never share a value.
	''' </summary>
	Private Const CMATCH_BAD As Integer = 4
	Private Const CMATCH_NOTFOUND As Integer = 5
	Private Const CMATCH_BESTUNKNOWN As Integer = 6
	Private Const CMATCH_BEST_DEVREVLEV As Integer = 7

	''' <summary>
	''' Constants for the info icons.
	''' </summary>
	Private Const CINFO_EQUAL As Integer = 0
	''' <summary>
	''' These info values restart at 0, as do the tree values below. They collide with the
	''' context-menu numbers, so each set only has meaning against its own list.
	''' </summary>
	Private Const CINFO_NOTEQUAL As Integer = 1
	Private Const CINFO_INFO As Integer = 2
	Private Const CINFO_NOINFO As Integer = 3

	''' <summary>
	''' For the "Project Topology" Treeview.
	''' </summary>
	Private Const CTREE_DRIVER As Integer = 0
	Private Const CTREE_CHANNEL As Integer = 1
	Private Const CTREE_PROJECT As Integer = 2
	Private Const CTREE_DTM As Integer = 3

	''' <summary>
	''' Sizes of the control components.
	''' </summary>
	Private Const CHEADER_HEIGHT As Integer = 80
	''' <summary>
	''' With the documented 4-pixel gap between header and main and between main and footer, the
	''' three panels stack to 80 + 4 + 500 + 4 + 40 = 628 pixels.
	''' </summary>
	Private Const CMAIN_HEIGHT As Integer = 500
	Private Const CVERT_SEPARATOR As Integer = 8
	Private Const CMAIN_VERT_SEPARATOR As Integer = 4
	Private Const CMAIN_PNL_INFO_HEIGHT As Integer = 134
	Private Const CFOOTER_HEIGHT As Integer = 40
	''' <summary>
	''' Adding both 4-pixel margins to this width gives 216 + 4 + 4 = 224 pixels.
	''' </summary>
	Private Const CDTMINFO_WIDTH As Integer = 216
	Private Const CLEFT_MARGIN As Integer = 4
	Private Const CRIGHT_MARGIN As Integer = 4
	''' <summary>
	''' A button placed 10 pixels down in the 40-pixel footer has 30 pixels left for its own height
	''' and any bottom gap.
	''' </summary>
	Private Const CFOOTER_BTN_TOP As Integer = 10
	Private Const CFOOTER_BTN_SEPARATOR As Integer = 10
	Private Const CHEADER_PIC_MARGIN As Integer = 5
	Private Const CSETTINGS_GRP_WIDTH As Integer = 450
	''' <summary>
	''' Gap between the header, main and footer panels and the inner margin of their contents.
	''' </summary>
	Private Const CONTROL_MARGIN As Integer = 4

	''' <summary>
	''' The structure constants of the scan ListView control
	''' </summary>
	Private Const LST_INFO_TAG As Integer = 0
	''' <summary>
	''' The eight columns are numbered 0 to 7. In a ListView, SubItems(0) is the item's own Text, so
	''' index 0 addresses the first column. Inserting a column means renumbering every constant
	''' after it.
	''' </summary>
	Private Const LST_INFO_ADDR As Integer = 1
	Private Const LST_INFO_DEV_TYPE As Integer = 2
	Private Const LST_INFO_MAN_ID As Integer = 3
	Private Const LST_INFO_HW_REV As Integer = 4
	Private Const LST_INFO_SW_REV As Integer = 5
	Private Const LST_INFO_CMD_REV As Integer = 6
	Private Const LST_INFO_DEV_REV_LEV As Integer = 7

	''' <summary>
	''' The structure constants of the DTM information ListView control
	''' </summary>
	Private Const LST_DTM_INFO_MAN_ID As Integer = 0
	''' <summary>
	''' The same zero-based scheme applies here, with eight columns numbered 0 to 7.
	''' </summary>
	Private Const LST_DTM_INFO_DEV_TYPE As Integer = 1
	Private Const LST_DTM_INFO_SUBDEV_TYPE As Integer = 2
	Private Const LST_DTM_INFO_NAME As Integer = 3
	Private Const LST_DTM_INFO_VENDOR As Integer = 4
	Private Const LST_DTM_INFO_DESCR As Integer = 5
	Private Const LST_DTM_INFO_VERSION As Integer = 6
	Private Const LST_DTM_INFO_DEVREVLEV As Integer = 7


#End Region

#Region "Properties"

	Private m_PWWindow As IPACTwareWindow
	Private m_PWEvent As IPACTwareControlEvents
	Private m_Source As clsAddin

	''' <summary>
	''' When this WithEvents field is reassigned, handlers declared with Handles detach from the old
	''' clsBO and attach to the new one. While it is Nothing, none of them fire.
	''' </summary>
	Private WithEvents m_oBusinessObject As clsBO

#End Region

#Region "Fields"

	''' <summary>
	''' System.Drawing.Size is a structure, so this field keeps its own copy of the width and
	''' height.
	''' </summary>
	Private m_DefaultWinSize As System.Drawing.Size

	''' <summary>
	''' These Boolean flags start as False until code sets them.
	''' </summary>
	Private m_bMinimized As Boolean
	Private m_bStarted As Boolean
	Private m_bVDragStarted As Boolean
	Private m_CurrentDevice As clsDevice
	''' <summary>
	''' The field's type is this same control class, so it can refer to another instance of it or to
	''' this one.
	''' </summary>
	Private m_Control As ctrlMainHartScan
	''' <summary>
	''' An enum field defaults to the value 0, so the scan state starts at whichever ScanSteps
	''' member equals 0 until it is assigned.
	''' </summary>
	Private m_enumScanState As ScanSteps
	''' <summary>
	''' These integer fields start at 0 until assigned.
	''' </summary>
	Private m_iApplyMinimization As Integer
	Private m_iTimeOutImagePos As Integer
	Private m_iOnlineIndicatorPos As Integer
	Private m_bWindowClosing As Boolean

	''' <summary>
	''' The container starts as Nothing and holds nothing until code creates and assigns one.
	''' </summary>
	Private components As System.ComponentModel.IContainer


#End Region

End Class

#End Region
