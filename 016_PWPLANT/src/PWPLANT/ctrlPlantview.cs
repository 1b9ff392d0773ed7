/*
 * Shows the host's plant hierarchy in a C1FlexGrid, either as a tree or as a flat table, and keeps
 * it in step with the host. IPACTwareControl_Initialise subscribes to plant, plant node, project
 * node and kernel events and fills the grid through FillPlantview and AddPlantItem.
 * IPACTwareControl_Unload removes those subscriptions and saves the column layout. Host events may
 * arrive on any thread; they are marshalled with BeginInvoke to DoOn... methods, which find rows
 * by the hidden NODEID or PROJNODEID column and refresh cells through the UpdateProjectNode...
 * helpers. User actions such as adding, removing, moving and renaming nodes call the host, and the
 * rows change when its events come back; shared flags such as m_ChangeBlocked and m_Sorting keep
 * these two directions from feeding each other.
 */
using System;
using System.Resources;
using System.Runtime.InteropServices;
using C1.Win.C1FlexGrid;
using System.Windows.Forms;
using System.Drawing;
using System.Timers;
using PWID;
using PWCommon;
using PWUtil3;
using Microsoft.Win32;

namespace PWPLANT
{
	/// <summary>
	/// Zusammenfassung für ctrlPlantview.
	/// </summary>
	public partial class ctrlPlantview : PWUtil3.ctrlPWBase, IPACTwarePlantEvents3, IPACTwareProjectNodeEvents, IPACTwareProjectNodeEvents3, IPACTwarePlantNodeEvents3, IPACTwareKernelEvents3
	{
		/// <summary>
		/// Names of the grid columns. They must match the Name entries in the designer's
		/// ColumnInfo, because every cell access goes through gridData[row, name]. The *SORT
		/// columns are hidden and hold numeric keys that gridData_BeforeSort sorts by in place of
		/// the image or address columns. TYPE, NODEID and PROJNODEID are hidden bookkeeping columns
		/// that tie each row to its host objects.
		/// </summary>
		private const string CCOL_TAG = "TAG";
		private const string CCOL_DATACHANGED = "DATACHANGED";
		private const string CCOL_DEVICECHANGED = "DEVICECHANGED";
		private const string CCOL_CONNECTED = "CONNECTED";
		private const string CCOL_CHANNEL = "CHANNEL";
		private const string CCOL_ADDRESS = "ADDRESS";
		private const string CCOL_DEVICEDTM = "DEVICEDTM";
		private const string CCOL_DEVICETAG = "DEVICETAG";
		private const string CCOL_DEVICE = "DEVICE";
		private const string CCOL_TYPE = "TYPE";
		private const string CCOL_NODEID = "NODEID";
		private const string CCOL_PROJNODEID = "PROJNODEID";
		private const string CCOL_DATACHANGEDSORT = "DATACHANGEDSORT";
		private const string CCOL_DEVICECHANGEDSORT = "DEVICECHANGEDSORT";
		private const string CCOL_CONNECTEDSORT = "CONNECTEDSORT";
		private const string CCOL_ADDRESSSORT = "ADDRESSSORT";
		/// <summary>
		/// Row kind stored in the hidden TYPE column. EMPTYROOT is the placeholder row at the
		/// bottom that creates new top-level nodes when its tag is edited; PLANTNODE is a row shown
		/// for a host plant node.
		/// </summary>
		private enum NODETYPE: int {EMPTYROOT = 0, PLANTNODE = 1};

		/// <summary>
		/// Design-time positions of the nine user-visible columns. They index m_HeaderToolTip and
		/// the header context menu, and GetColnameFromIndex turns them back into names, so they
		/// stay valid after the user reorders columns.
		/// </summary>
		private const int CCOL_ID_TAG = 0;
		private const int CCOL_ID_DATACHANGED = 1;
		private const int CCOL_ID_DEVICECHANGED = 2;
		private const int CCOL_ID_CONNECTED = 3;
		private const int CCOL_ID_CHANNEL = 4;
		private const int CCOL_ID_ADDRESS = 5;
		private const int CCOL_ID_DEVICETAG = 6;
		private const int CCOL_ID_DEVICEDTM = 7;
		private const int CCOL_ID_DEVICE = 8;

		/// <summary>
		/// Names of cell styles. NORMAL also names the grid's built-in normal style, while ONLINE,
		/// ONLINEHIGHLIGHT and SELECTED are custom styles defined in the designer StyleInfo.
		/// </summary>
		private const string CSTYLE_NORMAL = "NORMAL";
		private const string CSTYLE_OFFLINE = "NORMAL";
		private const string CSTYLE_SELECTED = "SELECTED";
		private const string CSTYLE_ONLINE = "ONLINE";
		private const string CSTYLE_ONLINEHIGHLIGHT = "ONLINEHIGHLIGHT";

		/// <summary>
		/// Indexes into the 16×16 image strip of imglstData. The first three are header icons set
		/// in IPACTwareControl_Initialise; the others mark a row's change and online states.
		/// </summary>
		private const int CIMG_ROOTNODE = 0;
		private const int CIMG_DATACHANGED = 1;
		private const int CIMG_DEVICECHANGED = 2;
		private const int CIMG_CONNECT = 3;
		private const int CIMG_EMPTY = 4;
		private const int CIMG_CONNECTED = 5;
		private const int CIMG_NOTCONNECTED = 6;
		private const int CIMG_CHANGED = 7;
		private const int CIMG_UNKNOWN = 8;
		private const int CIMG_CONNECTEDONLINE = 9;

		/// <summary>
		/// Placeholder text of the empty root row. SetLanguage replaces it with the localized text,
		/// and AddEmptyRoot and gridData_ValidateEdit compare the tag cell against it to recognise
		/// that row.
		/// </summary>
		string m_PlantRootName = "##PLANTROOT##";
		string m_TableViewStr;
		string m_TreeViewStr;
		/// <summary>
		/// Column names and default widths in design order, taken in IPACTwareControl_Initialise
		/// before the saved layout moves or resizes columns. Position i therefore lines up with
		/// m_HeaderToolTip[i] and the CCOL_ID_ constants.
		/// </summary>
		string[] m_ColName;
		/// <summary>
		/// One tooltip per user-visible column, indexed by the CCOL_ID_ constants and filled by
		/// SetLanguage. The entries are also the item texts of the header context menu.
		/// </summary>
		string[] m_HeaderToolTip = new string[9];
		int[] m_ColDefSize;
		/// <summary>
		/// Set while rows are inserted programmatically, so that gridData_RowColChange does not
		/// push the grid's shifting selection back to the host.
		/// </summary>
		bool m_ChangeBlocked = false;
		/// <summary>
		/// Set while gridData_BeforeSort pushes a new child order to the host. The resulting
		/// OnMovePlantNode events are then ignored, so rows the grid has already sorted are not
		/// moved again.
		/// </summary>
		bool m_Sorting = false;
		/// <summary>
		/// False shows rows as a tree with node levels; true shows a flat list without node
		/// information. This changes how selection, highlighting and sorting behave.
		/// </summary>
		bool m_TableView = false;
		/// <summary>
		/// Area around a left press on a data row; leaving it with the left button held starts a
		/// drag in gridData_MouseMove. Rectangle.Empty means no drag may start.
		/// </summary>
		System.Drawing.Rectangle m_DragBox = new Rectangle();
		/// <summary>
		/// Button and row kind of the last MouseDown, read by gridData_BeforeDoubleClick to decide
		/// whether a double-click opens the node's configuration.
		/// </summary>
		System.Windows.Forms.MouseButtons m_LastMouseButton = MouseButtons.None;
		bool m_InsideGridClick = false;
		/// <summary>
		/// Pending slow second click on the selected tag cell. It is set in
		/// gridData_BeforeMouseDown; selection change, collapse, drag and double-click clear it;
		/// StartEdit consumes it once m_EditTimer fires.
		/// </summary>
		bool m_StartRowEditor = false;
		/// <summary>
		/// One-shot timer of twice the double-click time. It delays in-place editing so that a
		/// double-click can cancel it first.
		/// </summary>
		System.Timers.Timer m_EditTimer = null;
		/// <summary>
		/// Permission flags from the host user role: entry k is true when the role value is at
		/// least k+1. Entry 2 allows in-place editing and the empty root row; entry 3 allows
		/// deleting and dragging nodes.
		/// </summary>
		bool[] m_UserFlags = new bool[5];
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ToolTip ToolTip;
		private System.Windows.Forms.ImageList imglstData;
		private C1.Win.C1FlexGrid.C1FlexGrid gridData;
		private System.Windows.Forms.TextBox txtEditor;
		/// <summary>
		/// Host window and event sink given to IPACTwareControl_Initialise. Both refer to the same
		/// object, and IPACTwareControl_Unload clears them together with m_Source.
		/// </summary>
		private IPACTwareWindow m_PWWindow;
		private IPACTwareControlEvents m_PWEvent;
		/// <summary>
		/// Add-in object through which this control reaches the host's plant, project, kernel and
		/// language objects.
		/// </summary>
		private clsAddin m_Source;

		private clsControlLanguageHelper m_Language;

		public ctrlPlantview()
		{
			//
			// Erforderlich für die Windows Form-Designerunterstützung
			//
			InitializeComponent();
			// Switches the normal font to Tahoma at its existing size and makes both online styles
			// bold versions of it. Any failure keeps the designer fonts.
			try 
			{
				gridData.Styles["NORMAL"].Font = new System.Drawing.Font("Tahoma", gridData.Styles["NORMAL"].Font.Size);
				gridData.Styles[CSTYLE_ONLINE].Font = new System.Drawing.Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
				gridData.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new System.Drawing.Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
			} 
			catch {}
			// Without a SynchronizingObject the timer raises Elapsed on a worker thread, so
			// m_EditTimer_Elapsed uses BeginInvoke. AutoReset false makes each Start give a single
			// tick; with a 500 ms double-click time the delay is 1000 ms.
			m_EditTimer = new System.Timers.Timer();
			m_EditTimer.Interval = 2 * SystemInformation.DoubleClickTime;
			m_EditTimer.AutoReset = false;
			m_EditTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.m_EditTimer_Elapsed);
		}

		#region Component Designer generated code
		/// <summary>
		/// Freigabe aller verwendeten Ressourcen.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// The timer is disposed only on an explicit dispose; the references are cleared in
			// both cases.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
				m_EditTimer.Dispose();
			}
			m_Language = null;
			m_EditTimer = null;
			base.Dispose( disposing );
		}
		#region Vom Komponenten-Designer generierter Code
		/// <summary>
		/// Erforderliche Methode für die Designerunterstützung.
		/// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctrlPlantview));
			this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
			this.imglstData = new System.Windows.Forms.ImageList(this.components);
			this.gridData = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.txtEditor = new System.Windows.Forms.TextBox();
			((System.ComponentModel.ISupportInitialize)(this.gridData)).BeginInit();
			this.SuspendLayout();
			// 
			// imglstData
			// 
			this.imglstData.ImageSize = new System.Drawing.Size(16, 16);
			this.imglstData.Images.AddStrip(new System.Drawing.Bitmap(160, 16));
			this.imglstData.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// gridData
			// 
			this.gridData.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Both;
			this.gridData.ColumnInfo = "16,0,0,0,0,75,Columns:0{Width:156;Name:\"TAG\";Caption:\"Process tag\";AllowDragging:F" +
				"alse;}\t1{Width:22;Name:\"DATACHANGED\";AllowResizing:False;AllowEditing:False;}\t2" +
				"{Width:22;Name:\"DEVICECHANGED\";AllowResizing:False;AllowEditing:False;}\t3{Width" +
				":22;Name:\"CONNECTED\";AllowResizing:False;AllowEditing:False;}\t4{Width:79;Name:" +
				"\"CHANNEL\";Caption:\"Channel\";AllowEditing:False;}\t5{Width:50;Name:\"ADDRESS\";Caption" +
				":\"Address\";AllowEditing:False;}\t6{Name:\"DEVICETAG\";Caption:\"Tag\";}\t7{Name:\"DEVI" +
				"CEDTM\";Caption:\"Device type (DTM)\";AllowEditing:False;}\t8{Name:\"DEVICE\";Caption" +
				":\"Device\";}\t9{Name:\"DATACHANGEDSORT\";Visible:False;}\t10{Name:\"DEVICECHANGEDSORT\"" +
				";Visible:False;}\t11{Name:\"CONNECTEDSORT\";Visible:False;}\t12{Name:\"TYPE\";Visible" +
				":False;}\t13{Name:\"NODEID\";Visible:False;}\t14{Name:\"PROJNODEID\";Visible:False;}\t1" +
				"5{Name:\"ADDRESSSORT\";Visible:False;}\t";
			this.gridData.Dock = System.Windows.Forms.DockStyle.Fill;
			this.gridData.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
			this.gridData.ExtendLastCol = true;
			this.gridData.Location = new System.Drawing.Point(0, 0);
			this.gridData.Name = "gridData";
			this.gridData.Rows.Count = 1;
			this.gridData.Rows.DefaultSize = 17;
			this.gridData.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
			this.gridData.Size = new System.Drawing.Size(446, 232);
			this.gridData.StyleInfo = "Normal{Font:Microsoft Sans Serif, 8.25pt;}\tAlternate{}\tFixed{BackColor:Control;For" +
				"eColor:ControlText;Border:Flat,1,ControlDark,Both;}\tHighlight{BackColor:Highlig" +
				"ht;ForeColor:HighlightText;}\tFocus{}\tEditor{}\tSearch{BackColor:Highlight;ForeCo" +
				"lor:HighlightText;}\tFrozen{BackColor:LightBlue;}\tNewRow{}\tEmptyArea{BackColor:A" +
				"ppWorkspace;Border:Flat,1,ControlDarkDark,Both;}\tGrandTotal{BackColor:Black;Fore" +
				"Color:White;}\tSubtotal0{BackColor:ControlDarkDark;ForeColor:White;}\tSubtotal1{B" +
				"ackColor:ControlDarkDark;ForeColor:White;}\tSubtotal2{BackColor:ControlDarkDark;F" +
				"oreColor:White;}\tSubtotal3{BackColor:ControlDarkDark;ForeColor:White;}\tSubtotal" +
				"4{BackColor:ControlDarkDark;ForeColor:White;}\tSubtotal5{BackColor:ControlDarkDar" +
				"k;ForeColor:White;}\tONLINEHIGHLIGHT{BackColor:128, 255, 128;}\tSELECTED{BackColor" +
				":Info;}\tONLINE{Font:Microsoft Sans Serif, 8.25pt, style=Bold;}\t";
			this.gridData.TabIndex = 2;
			this.gridData.Tree.Column = 0;
			this.gridData.Tree.LineColor = System.Drawing.Color.FromArgb(((System.Byte)(128)), ((System.Byte)(128)), ((System.Byte)(128)));
			this.gridData.Tree.NodeImageCollapsed = new System.Drawing.Bitmap(9, 9);
			this.gridData.Tree.NodeImageExpanded = new System.Drawing.Bitmap(9, 9);
			this.gridData.Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.CompleteLeaf;
			this.gridData.SetupEditor += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridData_SetupEditor);
			this.gridData.MouseDown += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseDown);
			this.gridData.ValidateEdit += new C1.Win.C1FlexGrid.ValidateEditEventHandler(this.gridData_ValidateEdit);
			this.gridData.DragDrop += new System.Windows.Forms.DragEventHandler(this.gridData_DragDrop);
			this.gridData.MouseMove += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseMove);
			this.gridData.DragOver += new System.Windows.Forms.DragEventHandler(this.gridData_DragOver);
			this.gridData.MouseUp += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseUp);
			this.gridData.BeforeCollapse += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridData_BeforeCollapse);
			this.gridData.BeforeSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.gridData_BeforeSort);
			this.gridData.BeforeDoubleClick += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.gridData_BeforeDoubleClick);
			this.gridData.BeforeMouseDown += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.gridData_BeforeMouseDown);
			this.gridData.RowColChange += new System.EventHandler(this.gridData_RowColChange);
			this.gridData.KeyDown += new System.Windows.Forms.KeyEventHandler(this.gridData_KeyDown);
			// 
			// txtEditor
			// 
			this.txtEditor.Location = new System.Drawing.Point(210, 164);
			this.txtEditor.Name = "txtEditor";
			this.txtEditor.TabIndex = 3;
			this.txtEditor.Text = "";
			this.txtEditor.Visible = false;
			// 
			// ctrlPlantview
			// 
			this.Controls.Add(this.txtEditor);
			this.Controls.Add(this.gridData);
			this.Name = "ctrlPlantview";
			this.Size = new System.Drawing.Size(446, 232);
			((System.ComponentModel.ISupportInitialize)(this.gridData)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion
		#endregion
		
		// Delegates
		private delegate void DoOnRemovePlantNodeDelegate(string refid, IPACTwarePlantNode3 node);
		/// <summary>
		/// Delegate types used with BeginInvoke to run host event handling and delayed editing on
		/// the control's UI thread.
		/// </summary>
		private delegate void DoOnAddPlantNodeDelegate(string refid, IPACTwarePlantNode3 node);
		private delegate void DoOnMovePlantNodeDelegate(string refid, IPACTwarePlantNode3 node);
		private delegate void DoOnDeviceChangeStateDelegate(IPACTwareDescriptor descriptor);
		private delegate void DoOnAddressDelegate(IPACTwareDescriptor descriptor, string newaddress);
		private delegate void DoOnSetTagnameDelegate(IPACTwareDescriptor descriptor, string newtagname);
		private delegate void DoOnIconDelegate(IPACTwareDescriptor descriptor, System.Drawing.Icon icon);
		private delegate void DoOnCaptionDelegate(IPACTwareDescriptor descriptor, string caption);
		private delegate void DoOnChangeStateDelegate(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state);
		private delegate void DoOnOnlineStateDelegate(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state);
		private delegate void DoOnProjectNodeDelegate(IPACTwareDescriptor descriptor, IPACTwareProjectNode node);
		private delegate void SelectProjectNodeDelegate(IPACTwarePlantNode3 node);
		private delegate void EditNodeDelegate();
		private delegate void StartEditDelegate();

		// Events from IPACTwareControl
		public override bool IPACTwareControl_Initialise(IPACTwareControlEvents eventsink, IPACTwareDescriptor srcobj, PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			// The order of steps matters. The design column names and widths are recorded before
			// the saved layout rearranges columns. SetLanguage sets m_PlantRootName before
			// FillPlantview adds the empty root row. The kernel sink is added only after the grid
			// is filled.
			bool success = false;
			modDebug.TraceIn();
			base.IPACTwareControl_Initialise (eventsink, srcobj, typ, typinfo);

			m_PWEvent = eventsink;
			// The event sink is expected to be the host window as well; the cast throws if it is
			// not.
			m_PWWindow = (IPACTwareWindow)eventsink;
			m_Source = (clsAddin)srcobj;
			m_Language = new clsControlLanguageHelper(m_Source.MainLanguage, this, null);
			// Publishes this window's id on the add-in; IPACTwareControl_Unload clears it again.
			m_Source.PlantViewWndId = m_PWWindow.id;
			m_Source.PWBO3.Plant.AddEventSink(this);

			// Grid - Normal Style
			C1.Win.C1FlexGrid.CellStyle style = gridData.Styles.Normal;

			style.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter;
			style.WordWrap = false;

			// Grid - Image Column
			gridData.SetCellImage(0, gridData.Cols[CCOL_CONNECTED].Index, imglstData.Images[CIMG_CONNECT]);
			gridData.SetCellImage(0, gridData.Cols[CCOL_DATACHANGED].Index, imglstData.Images[CIMG_DATACHANGED]);
			gridData.SetCellImage(0, gridData.Cols[CCOL_DEVICECHANGED].Index, imglstData.Images[CIMG_DEVICECHANGED]);

			m_ColName = new string[gridData.Cols.Count];
			m_ColDefSize = new int[gridData.Cols.Count];
			for(int i=0;i<gridData.Cols.Count;i++)
			{
				m_ColDefSize[i] = gridData.Cols[i].Width;
				m_ColName[i] = gridData.Cols[i].Name;
			}

			// Load Width + Visible State from Registry
			string s = (string)clsRegistry.GetRegValue(Registry.CurrentUser, "Software\\PACTware\\PACTware 3.5\\Settings", "{46D40014-EF62-42a1-82D9-83CEF704E978}", "ColWidth", "");
			if(s == "")
				s = (string)clsRegistry.GetRegValue(Registry.LocalMachine, "Software\\PACTware\\PACTware 3.5\\PWADDIN", "{46D40014-EF62-42a1-82D9-83CEF704E978}", "ColWidth", "");
			string help = "";
			string separator = "";
			int index = 0;
			int width = 0;
			string s1 = "";
			string s2 = "";
			bool b = false;
			C1.Win.C1FlexGrid.Column col;
			// Each triple moves the named column to position index, then sets its width and
			// visibility. The first triple with a non-numeric width, an unknown column name or a
			// visibility other than 1 or 0 ends the loop, and the remaining columns keep their
			// designer layout.
			while(s != "")
			{
				col = null;
				help = clsStringUtil.NextString(ref s, "|", ref separator, true); // Column Name
				s1 = clsStringUtil.NextString(ref s, "|", ref separator, true); // Column Width
				s2 = clsStringUtil.NextString(ref s, "|", ref separator, true); // Column Visibility
				if(s1 != "")
					try
					{
						width = Convert.ToInt32(s1,10);
					}
					catch
					{
						s1 = "";
					}
				if(s1 != "")
					gridData.Cols[index].Width = width;
				if(s1 != "")
					if(gridData.Cols.IndexOf(help)<0)
						s1 = "";
					else
						col = gridData.Cols[help];
				if(s2 == "1")
					b = true;
				else if(s2 == "0")
					b = false;
				else
					s2 = "";
				if(s1 == "" || col == null || s2 == "")
					break;
				col.Move(index);
				col.Width = width;
				col.Visible = b;
				index++;
				if(index >= gridData.Cols.Count)
					break;
			}

			// User Rolls
			m_UserFlags[0] = ((int)m_Source.PWBO.UserRole >= 1) ? true : false;
			m_UserFlags[1] = ((int)m_Source.PWBO.UserRole >= 2) ? true : false;
			m_UserFlags[2] = ((int)m_Source.PWBO.UserRole >= 3) ? true : false;
			m_UserFlags[3] = ((int)m_Source.PWBO.UserRole >= 4) ? true : false;
			m_UserFlags[4] = ((int)m_Source.PWBO.UserRole >= 5) ? true : false;
			// SetLanguage runs before FillPlantview because AddEmptyRoot writes m_PlantRootName
			// into the new root row.
			SetLanguage();
			FillPlantview(true);
			m_Source.PWBO3.AddEventSink3(this);
			success = true;
			modDebug.TraceOut();
			return success;
		}

		public override bool IPACTwareControl_Unload()
		{
			// Undoes IPACTwareControl_Initialise. It notifies the host, unsubscribes from the
			// plant, the kernel, every plant node and each plant node's project node, then saves
			// the column layout for the next start.
			bool success = false;
			modDebug.TraceIn();
			if(m_PWEvent != null)
				m_PWEvent.OnUnload();
			if(m_Source != null)
			{
				m_Source.PlantViewWndId = "";
				// Events abbestellen
				m_Source.PWBO3.Plant.RemoveEventSink(this);
				m_Source.PWBO3.RemoveEventSink3(this);
				IPACTwarePlantNodeCollection3 list = m_Source.PWBO3.Plant.Collection;
				IPACTwarePlantNode3 node = null;
				IPACTwareProjectNode projnode = null;
				// The host collection is 1-based. A project node shared by several plant nodes is
				// unsubscribed once per plant node.
				for(int i=1;i<=list.Count;i++)
				{
					node = list.Item(i);
					if(node != null)
					{
						node.RemoveEventSink(this);
						projnode = node.ProjectNode;
						if(projnode != null)
						{
							projnode.RemoveEventSink(this);
							if(projnode is IPACTwareProjectNode3)
							{
								((IPACTwareProjectNode3)projnode).RemoveEventSink3(this);
							}
						}
					}
				}


				// Width + Visible State to Registry
				string s = "";
				// Writes every column, hidden ones included, as name|width|1 or 0|, the format
				// that the loop in IPACTwareControl_Initialise reads back.
				for(int i=0;i<gridData.Cols.Count;i++)
				{
					s = s + gridData.Cols[i].Name + "|" + gridData.Cols[i].Width.ToString() + "|" + (gridData.Cols[i].Visible ? "1" : "0") + "|";
				}
				clsRegistry.SetRegValue(Registry.CurrentUser, "Software\\PACTware\\PACTware 3.5\\Settings", "{46D40014-EF62-42a1-82D9-83CEF704E978}", "ColWidth", s);
			}
			m_PWEvent = null;
			m_PWWindow = null;
			m_Source = null;
			success = true;
			modDebug.TraceOut();
			return success;
		}
		public override System.Drawing.Icon IPACTwareInfomation_Icon
		{
			get
			{
				// Loaded from the icon embedded as a resource next to this type.
				return new System.Drawing.Icon(this.GetType(), "PWPLANT.ICO");
			}
		}
		public override string IPACTwareDescriptor_id
		{
			get
			{
				// Fixed identifier string this control reports to the host.
				return "{4220B2E1-129A-4759-B39E-A0AA2295C523}";
			}
		}
		public override int IPACTwareControl_Language
		{
			get
			{
				// Reads the add-in's language when one is available, otherwise the base value. The
				// setter passes the LCID to the add-in's language object and reapplies all texts
				// through SetLanguage.
				if (m_Source != null && m_Source.MainLanguage != null)
					return m_Source.MainLanguage.SelectedLCID;
				else
					return base.IPACTwareControl_Language;
			}
			set
			{
				modDebug.TraceIn();
				base.IPACTwareControl_Language = value;
				if (m_Source != null && m_Source.MainLanguage != null)
					m_Source.MainLanguage.SetLanguageLcid(value, false);
				this.SetLanguage();
				modDebug.TraceOut();
			}
		}

		#region Events from IPACTwarPlanetNodeEvents
		public void OnRemovePlantNode(string refid, IPACTwarePlantNode3 node, bool success)
		{
			modDebug.TraceIn();
			// Host callbacks may arrive on a non-UI thread. BeginInvoke queues the work on the UI
			// thread without blocking the caller, while a call already on the UI thread runs at
			// once. Failed removals and calls after disposal are ignored.
			if(success && !IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnRemovePlantNodeDelegate d = new DoOnRemovePlantNodeDelegate(this.DoOnRemovePlantNode);
					BeginInvoke(d, new object[]{refid, node});
				}
				else
				{
					DoOnRemovePlantNode(refid, node);
				}
			}
			modDebug.TraceOut();
		}
		/// <summary>
		/// Validation callback that accepts every add the host asks about; RemovePlantNodeValid
		/// below does the same for removals.
		/// </summary>
		public bool AddPlantNodeValid(string refid, IPACTwarePlantNode3 parent, IPACTwarePlantNode3 previous, string caption, System.Drawing.Icon icon, IPACTwareProjectNode node)
		{
			return true;
		}
		public bool RemovePlantNodeValid(string refid, IPACTwarePlantNode3 node)
		{
			return true;
		}
		public void OnChanged(bool changed)
		{
		}
		public void OnAddPlantNode(string refid, IPACTwarePlantNode3 node, bool success)
		{
			modDebug.TraceIn();
			if(success && !IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnAddPlantNodeDelegate d = new DoOnAddPlantNodeDelegate(this.DoOnAddPlantNode);
					BeginInvoke(d, new object[]{refid, node});
				}
				else
				{
					DoOnAddPlantNode(refid, node);
				}
			}
			modDebug.TraceOut();
		}
		public void OnMovePlantNode(string refid, IPACTwarePlantNode3 node, bool success)
		{
			modDebug.TraceIn();
			// Moves caused by gridData_BeforeSort are skipped while m_Sorting is set, because the
			// grid already shows that order.
			if(success && !IsDisposed && !m_Sorting)
			{
				if(InvokeRequired)
				{
					DoOnMovePlantNodeDelegate d = new DoOnMovePlantNodeDelegate(this.DoOnMovePlantNode);
					BeginInvoke(d, new object[]{refid, node});
				}
				else
				{
					DoOnMovePlantNode(refid, node);
				}
			}
			modDebug.TraceOut();
		}
		public void OnProjectNode(IPACTwareDescriptor descriptor, IPACTwareProjectNode node)
		{
			modDebug.TraceIn();
			// DoOnProjectNode applies the new project node to the plant node's row, replacing all
			// device cells.
			if(!IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnProjectNodeDelegate d = new DoOnProjectNodeDelegate(this.DoOnProjectNode);
					BeginInvoke(d, new object[]{descriptor, node});
				}
				else
				{
					DoOnProjectNode(descriptor, node);
				}
			}
			modDebug.TraceOut();
		}
		void IPACTwarePlantNodeEvents3.OnChanged(IPACTwareDescriptor descriptor, bool state)
		{
		}
		#endregion

		#region Events from IPACTwareDescriptorEvents
		public void OnIcon(IPACTwareDescriptor descriptor, System.Drawing.Icon icon)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				// The delegate points back to OnIcon, so the queued call passes the InvokeRequired
				// check on the UI thread and then reaches DoOnIcon.
				if(InvokeRequired)
				{
					DoOnIconDelegate d = new DoOnIconDelegate(this.OnIcon);
					BeginInvoke(d, new object[]{descriptor, icon});
				}
				else
				{
					DoOnIcon(descriptor, icon);
				}
			}
			modDebug.TraceOut();
		}
		public void OnVisible(IPACTwareDescriptor descriptor, bool visible)
		{
		}
		public void OnCaption(IPACTwareDescriptor descriptor, string caption)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnCaptionDelegate d = new DoOnCaptionDelegate(this.DoOnCaption);
					BeginInvoke(d, new object[]{descriptor, caption});
				}
				else
				{
					DoOnCaption(descriptor, caption);
				}
			}
			modDebug.TraceOut();
		}
		#endregion

		#region Events from IPACTwareProjectNodeEvents
		public void OnChangeState(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				// As with OnIcon, the queued call re-enters this method on the UI thread;
				// OnOnlineState below works the same way.
				if(InvokeRequired)
				{
					DoOnChangeStateDelegate d = new DoOnChangeStateDelegate(this.OnChangeState);
					BeginInvoke(d, new object[]{descriptor, state});
				}
				else
				{
					DoOnChangeState(descriptor, state);
				}
			}
			modDebug.TraceOut();
		}
		public void OnOnlineState(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnOnlineStateDelegate d = new DoOnOnlineStateDelegate(this.OnOnlineState);
					BeginInvoke(d, new object[]{descriptor, state});
				}
				else
				{
					DoOnOnlineState(descriptor, state);
				}
			}
			modDebug.TraceOut();
		}
		#endregion

		#region Events from IPACTwarProjectNodeEvents3
		public void OnDeviceChangeState(IPACTwareDescriptor descriptor, PACTwareEnumDeviceChangeState oldstate, PACTwareEnumDeviceChangeState newstate)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnDeviceChangeStateDelegate d = new DoOnDeviceChangeStateDelegate(this.DoOnDeviceChangeState);
					// Only the descriptor is passed on; the device change state is read again from
					// the project node when the row is updated.
					BeginInvoke(d, new object[]{descriptor});
				}
				else
				{
					DoOnDeviceChangeState(descriptor);
				}
			}
			modDebug.TraceOut();
		}
		public void OnAddress(IPACTwareDescriptor descriptor, string oldaddress, string newaddress)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnAddressDelegate d = new DoOnAddressDelegate(this.DoOnAddress);
					// Only the new address is needed for the row; the old one is dropped.
					BeginInvoke(d, new object[]{descriptor, newaddress});
				}
				else
				{
					DoOnAddress(descriptor, newaddress);
				}
			}
			modDebug.TraceOut();
		}
		public void OnSetTagname(IPACTwareDescriptor descriptor, string oldtagname, string newtagname, bool success)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				if(InvokeRequired)
				{
					DoOnSetTagnameDelegate d = new DoOnSetTagnameDelegate(this.DoOnSetTagname);
					BeginInvoke(d, new object[]{descriptor, newtagname});
				}
				else
				{
					DoOnSetTagname(descriptor, newtagname);
				}
			}
			modDebug.TraceOut();
		}
		public void OnProejctNodeState(IPACTwareDescriptor descriptor, PACTwareEnumProjectNodeState oldstate, PACTwareEnumProjectNodeState newstate)
		{
		}
		#endregion

		#region Events from IPACTwareKernelEvents3
		/// <summary>
		/// A selection made in the host is mirrored in the grid by SelectPlantNode.
		/// </summary>
		void IPACTwareKernelEvents3.OnSelectPlantNode(IPACTwarePlantNode3 node)
		{
			modDebug.TraceIn();
			if (!IsDisposed)
			{
				if(InvokeRequired)
				{
					SelectProjectNodeDelegate d = new SelectProjectNodeDelegate(SelectPlantNode);
					BeginInvoke(d, new object[] {node});
				}
				else
				{
					SelectPlantNode(node);
				}
			}
			modDebug.TraceOut();
		}
		#endregion

		private void DoOnRemovePlantNode(string refid, IPACTwarePlantNode3 node)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				// Scans from the bottom and removes only the first row with the node's id. Before
				// removing it, the method counts the rows that show the same project node, this
				// row included. A count of 1 means no other row needs that project node, so its
				// event subscriptions are dropped. For example, two plant nodes both linked to one
				// device give a count of 2, and the subscription stays for the other row.
				string nodeid = node.id;
				string projnodeid = "";
				int count = 0;
				IPACTwareProjectNode projnode = null;
				// Knoten entfernen
				for(int i=gridData.Rows.Count-1;i>0;i--)
				{
					if((string)gridData[i,CCOL_NODEID] == nodeid)
					{
						node.RemoveEventSink(this);
						projnodeid = (string)gridData[i,CCOL_PROJNODEID];
						if(projnodeid != "")
						{
							projnode = m_Source.PWBO.Project().GetProjectNode(projnodeid);
							if(projnode != null)
							{
								count = 0;
								for(int i2=1;i2<gridData.Rows.Count;i2++)
								{
									if(projnodeid == (string)gridData[i2,CCOL_PROJNODEID])
									{
										count++;
										if(count > 1)
											break;
									}
								}
								if(count <= 1)
								{
									projnode.RemoveEventSink(this);
									if(projnode is IPACTwareProjectNode3)
									{
										((IPACTwareProjectNode3)projnode).RemoveEventSink3(this);
									}
								}
							}
						}
						gridData.Rows.Remove(i);
						// The removed row may have been part of the highlighted subtree, so the
						// row styles are recomputed.
						UpdateHighlight();
						break;
					}
				}

			}
			modDebug.TraceOut();
		}
		private void DoOnAddPlantNode(string refid, IPACTwarePlantNode3 node)
		{
			// m_ChangeBlocked keeps the selection shifts caused by Rows.Insert from reaching the
			// host.
			m_ChangeBlocked = true;
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int j;
				string nodeid = "";
				int insertidx;
				bool found = false;
				// Insert position: with a previous sibling, after the end of that sibling's
				// subtree; with only a parent, directly below the parent; otherwise at row 1. The
				// search has no break, so the last matching row decides.
				insertidx = 1;
				if(node.Previous != null)
				{
					nodeid = node.Previous.id;
					found = true;
				}
				else if(node.Parent != null)
				{
					nodeid = node.Parent.id;
					found = false;
				}
				if(nodeid != "")
				{
					for(j=1;j<gridData.Rows.Count;j++)
					{
						if((string)gridData[j,CCOL_NODEID] == nodeid)
						{
							insertidx = j;
							if(found)
							{
								// Skips the previous sibling's descendants, which follow it with
								// deeper levels. For example, with the previous sibling at row 3
								// with level 0, rows 4 and 5 at level 1 and row 6 at level 0, the
								// loop stops at 5 and the new row goes to 6.
								while(insertidx < gridData.Rows.Count-1)
								{
									if(gridData.Rows[insertidx+1].Node.Level <= gridData.Rows[j].Node.Level)
										break;
									insertidx++;
								}
							}
							insertidx++;
						}
					}
				}
				gridData.Rows.Insert(insertidx);
				AddRowData(insertidx, node, true);
			}
			modDebug.TraceOut();
			m_ChangeBlocked = false;
		}
		private void DoOnMovePlantNode(string refid, IPACTwarePlantNode3 node)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int j;
				string nodeid = "";
				Node gridnodesrc = null;
				Node gridnodedest = null;

				// Only the grid placement changes; the row's cells stay. With a parent row, the
				// node becomes its child; otherwise it is placed at top level next to the empty
				// root row.
				nodeid = node.id;
				// Source Knoten finden
				j = 1;
				while(j<gridData.Rows.Count)
				{
					if((string)gridData[j,CCOL_NODEID] == nodeid)
					{
						gridnodesrc = gridData.Rows[j].Node;
						break;
					}
					j++;
				}
				if(gridnodesrc != null)
				{
					// Destination Knoten finden
					if(node.Parent != null)
					{
						nodeid = node.Parent.id;
						j = 1;
						while(j<gridData.Rows.Count)
						{
							if((string)gridData[j,CCOL_NODEID] == nodeid)
							{
								gridnodedest = gridData.Rows[j].Node;
								break;
							}
							j++;
						}
					}
					// Bei "Wurzel" - Knoten einfügen
					if(gridnodedest != null)
					{
						gridnodesrc.Move(NodeMoveEnum.ChildOf, gridnodedest);
					}
					else
					{
						// For a top-level move, a temporary row is inserted just above the empty
						// root row. The source node is made its child and moved by the In and Up
						// steps, and the temporary row is removed again. If there is no empty root
						// row, which AddEmptyRoot only adds for users with entry 2 of m_UserFlags,
						// the node stays where it is.
						Row emptyrow = null;
						j = 1;
						while(j<gridData.Rows.Count)
						{
							if((NODETYPE)gridData[j,CCOL_TYPE] == NODETYPE.EMPTYROOT)
							{
								emptyrow = gridData.Rows.Insert(j);
								break;
							}
							j++;
						}
						if(emptyrow != null)
						{
							emptyrow.IsNode = true;
							gridnodesrc.Move(NodeMoveEnum.ChildOf, emptyrow.Node);
							gridnodesrc.Move(NodeMoveEnum.In);
							gridnodesrc.Move(NodeMoveEnum.Up);
							gridData.Rows.Remove(emptyrow);
						}
					}
				}

			}
			modDebug.TraceOut();
		}
		private void DoOnDeviceChangeState(IPACTwareDescriptor descriptor)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				// Several plant nodes can share one project node, so every row with that project
				// node id is updated, not just the first. The address, tag, change and online
				// handlers below loop the same way.
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if((string)gridData[i,CCOL_PROJNODEID] == nodeid)
					{
						UpdateProjectNodeDeviceChangeState(i, (IPACTwareProjectNode)descriptor);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnAddress(IPACTwareDescriptor descriptor, string newaddress)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if((string)gridData[i,CCOL_PROJNODEID] == nodeid)
					{
						UpdateProjectNodeAddress(i, newaddress);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnSetTagname(IPACTwareDescriptor descriptor, string newtagname)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if((string)gridData[i,CCOL_PROJNODEID] == nodeid)
					{
						UpdateProjectNodeTag(i, newtagname);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnIcon(IPACTwareDescriptor descriptor, System.Drawing.Icon icon)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					// Icon events come from plant nodes, so rows are matched on NODEID, unlike the
					// project node events, which match PROJNODEID.
					if((string)gridData[i,CCOL_NODEID] == nodeid)
					{
						UpdateRowIcon(i, (IPACTwarePlantNode3)descriptor);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnCaption(IPACTwareDescriptor descriptor, string caption)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					// The same descriptor id is checked against both id columns, so one loop
					// handles caption changes of project nodes and of plant nodes.
					if((string)gridData[i,CCOL_PROJNODEID] == nodeid)
					{
						UpdateProjectNodeCaption(i, (IPACTwareProjectNode)descriptor);
					}
					// A plant node's own caption goes to its tag cell.
					if((string)gridData[i,CCOL_NODEID] == nodeid)
						gridData[i,CCOL_TAG] = caption;
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnChangeState(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if((string)gridData[i,CCOL_PROJNODEID] == nodeid)
					{
						UpdateProjectNodeChangeState(i, (IPACTwareProjectNode)descriptor);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnOnlineState(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if((string)gridData[i,CCOL_PROJNODEID] == nodeid)
					{
						UpdateProjectNodeConnectState(i, (IPACTwareProjectNode)descriptor);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void DoOnProjectNode(IPACTwareDescriptor descriptor, IPACTwareProjectNode node)
		{
			modDebug.TraceIn();
			if(!IsDisposed)
			{
				int i;
				string nodeid = descriptor.id;
				// Knoten Design ändern
				for(i=1;i<gridData.Rows.Count;i++)
				{
					// Matched on NODEID because the descriptor here is the plant node whose
					// project node changed. Passing updatecallbacks as true moves the event
					// subscription from the old project node to the new one.
					if((string)gridData[i,CCOL_NODEID] == nodeid)
					{
						UpdateRowProjectNode(i, node, true);
					}
				}
			}
			modDebug.TraceOut();
		}
		private void SelectPlantNode(IPACTwarePlantNode3 node)
		{
			if(!IsDisposed)
			{
				string nodeid = "";
				if(node != null)
					nodeid = node.id;
				int i;
				if(m_TableView)
				{
					// Table view may hold several selected rows, so all are cleared before the
					// matching row is selected. In tree view, the node is selected and scrolled
					// into view.
					for(i=1;i<gridData.Rows.Count;i++)
						gridData.Rows[i].Selected = false;
				}
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if((string)gridData[i,CCOL_NODEID] == nodeid)
					{
						if(m_TableView)
						{
							gridData.Rows[i].Selected = true;
						}
						else
						{
							gridData.Rows[i].Node.Select();
							gridData.Rows[i].Node.EnsureVisible();
						}
						break;
					}
				}
			}
		}

		/// <summary>
		/// Returns the column name of grid for column number
		/// </summary>
		/// <param name="index">Index of column</param>
		/// <returns>Column name</returns>
		private string GetColnameFromIndex(int index)
		{
			// Indexes outside 0 to 8 give an empty string, which mnHeaderColumn_Click treats as
			// nothing to toggle.
			string colName = "";
			switch (index) 
			{
				case CCOL_ID_TAG:
					colName = CCOL_TAG;
					break;
				case CCOL_ID_CHANNEL:
					colName = CCOL_CHANNEL;
					break;
				case CCOL_ID_ADDRESS:
					colName = CCOL_ADDRESS;
					break;
				case CCOL_ID_DEVICEDTM:
					colName = CCOL_DEVICEDTM;
					break;
				case CCOL_ID_DATACHANGED:
					colName = CCOL_DATACHANGED;
					break;
				case CCOL_ID_CONNECTED:
					colName = CCOL_CONNECTED;
					break;
				case CCOL_ID_DEVICECHANGED:
					colName = CCOL_DEVICECHANGED;
					break;

				case CCOL_ID_DEVICE:
					colName = CCOL_DEVICE;
					break;
				case CCOL_ID_DEVICETAG:
					colName = CCOL_DEVICETAG;
					break;
				default:
					colName = "";
					break;
			} 
			return colName;
		}
		private void StartEdit()
		{
			// Runs on the UI thread after m_EditTimer fires. Editing starts only if no selection
			// change, collapse, drag or double-click has cleared m_StartRowEditor in the meantime.
			if(m_StartRowEditor)
			{
				m_StartRowEditor = false;
				if(!IsDisposed)
				{
					gridData.StartEditing();
				}
			}
		}
		private void EditNode()
		{
			// Opens the configuration form of the selected row's project node through the host; if
			// the host finds no project node for the row, nothing happens.
			IPACTwareProjectNode node = null;
			if(gridData.RowSel > 0)
			{
				node = m_Source.PWBO.Project().GetProjectNode((string)gridData[gridData.RowSel,CCOL_PROJNODEID]);
				if(node != null)
				{
					((IPACTwareUIKernelAction)m_Source.PWPOUiKernel).DoProjectNodeAction(node, PACTwareEnumUserinterfaceType.PW_FRM_CONFIGURATION, "");
				}
			}
		}
		/// <summary>
		/// Update node highlight
		/// </summary>
		private void UpdateHighlight()
		{
			// Marks the selected plant node and its whole subtree with the SELECTED style and all
			// other rows with NORMAL; in table view, or when no plant node is selected, every row
			// becomes NORMAL. For example, with the selection at row 2 with level 0, rows 3 and 4
			// at level 1 and row 5 at level 0, rows 2 to 4 are marked, and from row 5 on done
			// stays true, so the rest stay normal.
			int i;
			bool done = false;
			gridData.SuspendLayout();
			if(gridData.RowSel > 0)
			{
				// Nur bei Plantnodes das Highlight anzeigen
				NODETYPE type = (NODETYPE)gridData[gridData.RowSel,CCOL_TYPE];
				if(type ==  NODETYPE.PLANTNODE)
				{
					done = true;
				}
			}
			C1.Win.C1FlexGrid.CellStyle normal = gridData.Styles[CSTYLE_NORMAL];
			// Ungültige Zeilen normal darstellen
			if(!done || m_TableView)
			{
				for(i=1;i<gridData.Rows.Count;i++)
				{
					gridData.Rows[i].Style = normal;
				}
			}
			else
			{
				int level = gridData.Rows[gridData.RowSel].Node.Level;
				C1.Win.C1FlexGrid.CellStyle selected = gridData.Styles[CSTYLE_SELECTED];
				done = false;
				for(i=1;i<gridData.Rows.Count;i++)
				{
					if(i<gridData.RowSel || (i>gridData.RowSel && gridData.Rows[i].Node.Level <= level) || done)
					{
						gridData.Rows[i].Style = normal;
					}
					else
					{
						gridData.Rows[i].Style = selected;
					}
					if(!done && i>gridData.RowSel && gridData.Rows[i].Node.Level <= level)
						done = true;
				}
			}
			gridData.ResumeLayout(true);
		}

		private string GetHeaderTooltip(string name)
		{
			// Finds the column's design position in m_ColName and returns that tooltip; unknown
			// names give an empty string.
			string s = "";
			for(int i=0;i<m_ColDefSize.Length;i++)
			{
				if(m_ColName[i] == name)
				{
					s = m_HeaderToolTip[i];
					break;
				}
			}
			return s;
		}
		private int GetDefColWidth(string name)
		{
			// Returns the designer width of one of the nine user-visible columns, so
			// mnHeaderColumn_Click can restore a column that was hidden at a width below 2;
			// unknown names give 0.
			int i = 0;
			for(int i2=0;i2<m_HeaderToolTip.Length;i2++)
			{
				if(m_ColName[i2] == name)
				{
					i = m_ColDefSize[i2];
					break;
				}
			}
			return i;
		}


		/// <summary>
		/// Inserts a plant node's row after placing its parent and previous sibling first, by
		/// recursion. rowcol records every id already handled, and looking up an unknown id returns
		/// the default false. The id is marked before the recursion, so each node is inserted once
		/// even when it is reached again through a parent or a sibling.
		/// </summary>
		private void AddPlantItem(clsCollection rowcol, IPACTwarePlantNode3 node, bool updatecallbacks)
		{
			int parentrow = 0;
			int previousrow = 0;
			string parentid = "";
			string previousid = "";
			string id = "";
			int i = 0;

			id = node.id;
			if((bool)rowcol.Item(id, false))
				return;
			rowcol.Add(true, id, null, null);
			if(node.Parent != null)
			{
				parentid = node.Parent.id;
				if(!((bool)rowcol.Item(parentid, false)))
					AddPlantItem(rowcol, node.Parent, updatecallbacks);
			}
			if(node.Previous != null)
			{
				previousid = node.Previous.id;
				if(!((bool)rowcol.Item(previousid, false)))
					AddPlantItem(rowcol, node.Previous, updatecallbacks);
			}
			// Finds the parent row and the last row of the previous sibling's subtree. The new row
			// goes after that subtree, else directly below the parent, else at row 1. For example,
			// with the parent at row 1 and the previous sibling at row 2 with one child at row 3,
			// previousrow becomes 3 and the row is inserted at 4.
			for(i=0;i<gridData.Rows.Count;i++)
			{
				if((string)gridData[i,CCOL_NODEID] == parentid)
				{
					parentrow = i;
					if(previousrow > 0)
						break;
				}
				if((string)gridData[i,CCOL_NODEID] == previousid)
				{
					previousrow = i;
					while(previousrow < gridData.Rows.Count-1)
					{
						if(gridData.Rows[previousrow+1].Node.Level <= gridData.Rows[i].Node.Level)
							break;
						previousrow++;
					}
					if(parentrow > 0)
						break;
				}
			}
			int insertrow = 0;
			if(previousrow > 0)
			{
				insertrow = previousrow + 1;
			}
			else if(parentrow > 0)
			{
				insertrow = parentrow + 1;
			}
			else
			{
				insertrow = 1;
			}
			gridData.Rows.Insert(insertrow);
			AddRowData(insertrow, node, updatecallbacks);
		}

		private void FillPlantview(bool updatecallbacks)
		{
			int i;
			IPACTwarePlantNode3 node;

			// m_ChangeBlocked keeps the row insertions from changing the host's selection, and the
			// empty root row is added after all nodes so that it is last. updatecallbacks false is
			// used when rows are rebuilt for nodes that are still subscribed.
			clsCollection nodelist = new clsCollection();

			m_ChangeBlocked = true;
			this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
			gridData.SuspendLayout();

			// Nodes are taken in the host collection's 1-based order. Because AddPlantItem pulls
			// in parents and previous siblings on demand, the collection order does not decide the
			// tree order.
			for(i=1;i<=m_Source.PWBO3.Plant.Collection.Count;i++)
			{
				node = m_Source.PWBO3.Plant.Collection.Item(i);
				AddPlantItem(nodelist, node, updatecallbacks);
			}
			AddEmptyRoot(true);

			m_ChangeBlocked = false;
			UpdateHighlight();

			gridData.ResumeLayout();
			this.Cursor = null;

		}
		private void UpdateRowProjectNode(int row, IPACTwareProjectNode projnode, bool updatecallbacks)
		{
			string projectnodeid = "";
			IPACTwareProjectNode projectnode = null;
			// Each project node gets one event subscription, however many rows show it. Before the
			// row changes its project node, the old one is unsubscribed if this row is the only
			// one showing it. The count includes the row itself, so a count of 1 means no other
			// row needs it.
			if(updatecallbacks)
			{
				projectnodeid = (string)gridData[row,CCOL_PROJNODEID];
				if(projectnodeid != "")
				{
					projectnode = m_Source.PWBO.Project().GetProjectNode(projectnodeid);
					if(projectnode != null)
					{
						int count = 0;
						for(int i2=1;i2<gridData.Rows.Count;i2++)
						{
							if(projectnodeid == (string)gridData[i2,CCOL_PROJNODEID])
							{
								count++;
								if(count > 1)
									break;
							}
						}
						if(count <= 1)
						{
							projectnode.RemoveEventSink(this);
							if(projectnode is IPACTwareProjectNode3)
							{
								((IPACTwareProjectNode3)projectnode).RemoveEventSink3(this);
							}
						}
					}
				}
			}
			// A plant node without a project node keeps only its tag; all device cells, images and
			// the connected cell style are cleared.
			if(projnode == null)
			{
				CellRange cell = gridData.GetCellRange(row, gridData.Cols[CCOL_CONNECTED].Index);
				cell.Style = gridData.Styles[CSTYLE_NORMAL];
				gridData.SetCellImage(row, gridData.Cols[CCOL_CONNECTED].Index, null);
				gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, null);
				gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, null);
				gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICEDTM].Index, null);
				gridData[row,CCOL_CHANNEL] = "";
				gridData[row,CCOL_ADDRESS] = "";
				gridData[row,CCOL_DEVICEDTM] = "";
				gridData[row,CCOL_PROJNODEID] = "";
				return;
			}
			projectnodeid = projnode.id;
			gridData[row,CCOL_PROJNODEID] = projectnodeid;
			// Counted after this row's id is written, so a count of 1 means this row is the first
			// to show the project node, and the subscription is added here. Later rows find a
			// count of 2 and add none.
			if(updatecallbacks)
			{
				int count = 0;
				for(int i2=1;i2<gridData.Rows.Count;i2++)
				{
					if(projectnodeid == (string)gridData[i2,CCOL_PROJNODEID])
					{
						count++;
						if(count > 1)
							break;
					}
				}
				if(count <= 1)
				{
					projnode.AddEventSink(this);
					if(projnode is IPACTwareProjectNode3)
					{
						((IPACTwareProjectNode3)projnode).AddEventSink3(this);
					}
				}
			}

			{
				System.Drawing.Image image = null;
				// The grid needs an Image. Adding the icon to imglstData renders it at the list's
				// 16×16 size; the resulting image is read back and the temporary entry is removed
				// again, so the list keeps only its strip.
				if(projnode.Icon != null)
				{
					imglstData.Images.Add(projnode.Icon);
					image = imglstData.Images[imglstData.Images.Count-1];
					imglstData.Images.RemoveAt(imglstData.Images.Count-1);
				}
				gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICEDTM].Index, image);
			}
			string s = "";
			// The channel column shows the caption of the project node's first parent, if it has
			// any.
			if(projnode.Parents != null && projnode.Parents.Count > 0)
				s = projnode.Parents.Item(1).Caption;
			gridData[row,CCOL_CHANNEL] = s;
			s = "";
			if(projnode is IPACTwareProjectNode3)
				s = ((IPACTwareProjectNode3)projnode).Address;
			UpdateProjectNodeAddress(row, s);
			s = projnode.Tagname;
			// Address and tag go through the same helpers that the OnAddress and OnSetTagname
			// events use, so the address sort key is filled here as well.
			UpdateProjectNodeTag(row, s);
			if(projnode.CatalogueObject != null)
				s = projnode.CatalogueObject.Name;
			else
				s = "";
			gridData[row,CCOL_DEVICEDTM] = s;

			// Caption and the three state columns are filled last, by the same helpers that the
			// change events use.
			UpdateProjectNodeCaption(row, projnode);
			UpdateProjectNodeConnectState(row, projnode);
			UpdateProjectNodeChangeState(row, projnode);
			UpdateProjectNodeDeviceChangeState(row, projnode);
		}
		private void UpdateProjectNodeAddress(int row, string newaddress)
		{
			gridData[row,CCOL_ADDRESS] = newaddress;
			try
			{
				// ADDRESSSORT holds a number for sorting. "12" gives 12, while text such as "A1"
				// or a value too large for an int gives -1, so such addresses sort before every
				// non-negative address. A null address gives 0.
				gridData[row,CCOL_ADDRESSSORT] = Convert.ToInt32(newaddress);
			}
			catch(System.ArgumentException)
			{
				gridData[row,CCOL_ADDRESSSORT] = -1;
			}
			catch(System.FormatException)
			{
				gridData[row,CCOL_ADDRESSSORT] = -1;
			}
			catch(System.OverflowException)
			{
				gridData[row,CCOL_ADDRESSSORT] = -1;
			}

		}
		private void UpdateProjectNodeCaption(int row, IPACTwareProjectNode projnode)
		{
			gridData[row,CCOL_DEVICE] = projnode.Caption;
		}
		private void UpdateProjectNodeTag(int row, string tagname)
		{
			gridData[row,CCOL_DEVICETAG] = tagname;
		}
		private void UpdateProjectNodeChangeState(int row, IPACTwareProjectNode projnode)
		{
			// Persistent and transient modifications both show the changed icon with sort key 1;
			// any other state clears the icon and gives 0.
			PACTwareEnumNodeChangeState state = projnode.ChangeState;
			switch(state)
			{
				case PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED:
				case PACTwareEnumNodeChangeState.ID_PSTATE_TRANSIENTMODIFIED:
					gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, this.imglstData.Images[CIMG_CHANGED]);
					gridData[row,CCOL_DATACHANGEDSORT] = 1;
					break;
				default:
					gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, null);
					gridData[row,CCOL_DATACHANGEDSORT] = 0;
					break;
			}
		}
		private void UpdateProjectNodeDeviceChangeState(int row, IPACTwareProjectNode projnode)
		{
			// Sort keys are 1 for changed, 2 for unknown and 0 otherwise, so an ascending sort
			// puts unchanged first, then changed, then unknown. Project nodes without the extended
			// interface count as unchanged.
			if(projnode is IPACTwareProjectNode3)
			{
				PACTwareEnumDeviceChangeState state = ((IPACTwareProjectNode3)projnode).DeviceChangeState;
				switch(state)
				{
					case PACTwareEnumDeviceChangeState.ID_DSTATE_CHANGED:
						gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, this.imglstData.Images[CIMG_CHANGED]);
						gridData[row,CCOL_DEVICECHANGEDSORT] = 1;
						break;
					case PACTwareEnumDeviceChangeState.ID_DSTATE_UNKNOWN:
						gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, this.imglstData.Images[CIMG_UNKNOWN]);
						gridData[row,CCOL_DEVICECHANGEDSORT] = 2;
						break;
					default:
						gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, null);
						gridData[row,CCOL_DEVICECHANGEDSORT] = 0;
						break;
				}
			}
			else
			{
				gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, null);
				gridData[row,CCOL_DEVICECHANGEDSORT] = 0;
			}
		}
		private void UpdateProjectNodeConnectState(int row, IPACTwareProjectNode projnode)
		{
			// Sets the icon and the CONNECTEDSORT key: 3 for connected online, 2 for connected
			// offline, 1 for no connection and 0 otherwise. Two cells are styled: the connected
			// cell is highlighted only when online, and the DTM cell is bold in both connected
			// states.
			int colindex = gridData.Cols[CCOL_CONNECTED].Index;
			CellRange cell = gridData.GetCellRange(row,colindex);
			CellRange cell2 = gridData.GetCellRange(row,gridData.Cols[CCOL_DEVICEDTM].Index);
			switch(projnode.OnlineState)
			{
				case PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE:
					cell.Style = gridData.Styles[CSTYLE_ONLINEHIGHLIGHT];
					cell2.Style = gridData.Styles[CSTYLE_ONLINE];
					gridData.SetCellImage(row, colindex, this.imglstData.Images[CIMG_CONNECTEDONLINE]);
					gridData[row,CCOL_CONNECTEDSORT] = 3;
					break;
				case PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE:
					cell.Style = gridData.Styles[CSTYLE_NORMAL];
					cell2.Style = gridData.Styles[CSTYLE_ONLINE];
					gridData.SetCellImage(row, colindex, this.imglstData.Images[CIMG_CONNECTED]);
					gridData[row,CCOL_CONNECTEDSORT] = 2;
					break;
				case PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION:
					cell.Style = gridData.Styles[CSTYLE_NORMAL];
					cell2.Style = gridData.Styles[CSTYLE_NORMAL];
					gridData.SetCellImage(row, colindex, this.imglstData.Images[CIMG_NOTCONNECTED]);
					gridData[row,CCOL_CONNECTEDSORT] = 1;
					break;
				default:
					cell.Style = gridData.Styles[CSTYLE_NORMAL];
					cell2.Style = gridData.Styles[CSTYLE_NORMAL];
					gridData.SetCellImage(row, colindex, null);
					gridData[row,CCOL_CONNECTEDSORT] = 0;
					break;
			}
		}
		private void UpdateRowIcon(int row, IPACTwarePlantNode3 node)
		{
			// Uses the same temporary image list conversion as UpdateRowProjectNode; a node
			// without an icon clears the tag cell image.
			System.Drawing.Image image = null;
			if(node.Icon != null)
			{
				imglstData.Images.Add(node.Icon);
				image = imglstData.Images[imglstData.Images.Count-1];
				imglstData.Images.RemoveAt(imglstData.Images.Count-1);
			}
			gridData.SetCellImage(row, gridData.Cols[CCOL_TAG].Index, image);
		}
		private void AddRowData(int row, IPACTwarePlantNode3 node, bool updatecallbacks)
		{

			// The level is the number of ancestors; for example, a node under a top-level node
			// gets level 1. In table view, rows stay flat and the level is not applied;
			// mnHeaderTableView_Click rebuilds the rows through FillPlantview when the tree
			// returns.
			int level = 0;
			IPACTwarePlantNode3 parent;
			for(parent = node.Parent;parent != null;parent = parent.Parent)
				level++;
			Row r = gridData.Rows[row];
			if(!m_TableView)
			{
				r.IsNode = true;
				r.Node.Level = level;
				r.Node.Expanded = true;
			}
			UpdateRowIcon(row, node);
			UpdateRowProjectNode(row, node.ProjectNode, updatecallbacks);
			gridData[row,CCOL_NODEID] = node.id;
			gridData[row,CCOL_TAG] = node.Caption;
			r.Style = gridData.Styles[CSTYLE_NORMAL];
			if(updatecallbacks)
			{
				// The plant node sink is added for every row. The project node sink is added only
				// in UpdateRowProjectNode, once per project node.
				node.AddEventSink(this);
			}
			// Event handlers, sorting and drag and drop read TYPE to tell node rows from the empty
			// root row.
			gridData[row,CCOL_TYPE] = NODETYPE.PLANTNODE;
			// Workaround Zellenedit für jede Zelle setzen
			r.Editor = txtEditor;
		}
		private void SetLanguage()
		{
			// Rereads every localized text: the empty root placeholder, header captions and
			// tooltips, the table and tree menu texts and the window caption. The English strings
			// are the fallbacks when a key is missing.
			if (m_Language == null) return; //language handling is not available
			int i;
			string longtooltip = "";
			string colname = "";

			//Update language
			m_Language.Update();

			m_PlantRootName = m_Language.GetString("PlantRootName", "<New root entry>");

			// text for root entry
			for(i=gridData.Rows.Count-1;i>0;i--)
			{
				// Searches from the bottom because the empty root row is added last.
				if((NODETYPE)gridData[i,CCOL_TYPE] == NODETYPE.EMPTYROOT)
				{
					gridData[i,CCOL_TAG] = m_PlantRootName;
					break;
				}
			}
			// Header (text and tooptip)
			for(i=0;i<m_HeaderToolTip.Length;i++)
			{
				// Text columns show their name as header caption. The three icon columns get an
				// empty caption and carry their meaning only in the tooltip, which also serves as
				// their header menu text.
				switch(i)
				{
					case CCOL_ID_TAG:
						m_HeaderToolTip[i] = "Process tag";
						longtooltip = m_HeaderToolTip[i];
						colname = CCOL_TAG;
						break;
					case CCOL_ID_CHANNEL:
						m_HeaderToolTip[i] = "Channel";
						longtooltip = m_HeaderToolTip[i];
						colname = CCOL_CHANNEL;
						break;
					case CCOL_ID_ADDRESS:
						m_HeaderToolTip[i] = "Address";
						longtooltip = m_HeaderToolTip[i];
						colname = CCOL_ADDRESS;
						break;
					case CCOL_ID_DEVICETAG:
						m_HeaderToolTip[i] = "Tag";
						longtooltip = m_HeaderToolTip[i];
						colname = CCOL_DEVICETAG;
						break;
					case CCOL_ID_DEVICE:
						m_HeaderToolTip[i] = "Device";
						longtooltip = m_HeaderToolTip[i];
						colname = CCOL_DEVICE;
						break;
					case CCOL_ID_DEVICEDTM:
						m_HeaderToolTip[i] = "Device type (DTM)";
						longtooltip = m_HeaderToolTip[i];
						colname = CCOL_DEVICEDTM;
						break;
					case CCOL_ID_DATACHANGED:
						m_HeaderToolTip[i] = "Data changed in project";
						longtooltip = "";
						colname = CCOL_DATACHANGED;
						break;
					case CCOL_ID_CONNECTED:
						m_HeaderToolTip[i] = "Online state";
						longtooltip = "";
						colname = CCOL_CONNECTED;
						break;
					case CCOL_ID_DEVICECHANGED:
						m_HeaderToolTip[i] = "Data changed in device";
						longtooltip = "";
						colname = CCOL_DEVICECHANGED;
						break;
					default:
						colname = "";
						break;
				}
				if(colname != "")
				{
					// Keys are built from the design position; for example, HeaderTooltip3 and
					// gridData3 belong to the online state column.
					m_HeaderToolTip[i] = m_Language.GetString("HeaderTooltip" + i.ToString(), m_HeaderToolTip[i]);
					gridData[0,colname] = m_Language.GetString("gridData" + i.ToString(), longtooltip);
				}
			}

			// Other:
			m_TableViewStr = m_Language.GetString("TableView", "&Tableview");
			m_TreeViewStr = m_Language.GetString("TreeView", "&Treeview");
			if (m_PWWindow != null)
				m_PWWindow.Caption = m_Language.GetString("ctrlPlantView", "Plant view");
		}
		private void AddEmptyRoot(bool force)
		{
			// Appends the placeholder row only for users with entry 2 of m_UserFlags. Without
			// force, no row is added when the last row already carries the placeholder text. The
			// row is a tree node with level -1 and type EMPTYROOT, and editing its tag in
			// gridData_ValidateEdit creates new top-level nodes.
			int row = gridData.Rows.Count;
			if(!force && row > 1 && (string)gridData[row-1,CCOL_TAG] == m_PlantRootName)
				row = 0;
			if(m_UserFlags[2] && row >= 1)
			{
				gridData.Rows.Add();
				Row r = gridData.Rows[row];
				r.IsNode = true;
				r.Node.Level = -1;
				gridData[row,CCOL_TAG] = m_PlantRootName;
				gridData[row,CCOL_TYPE] = NODETYPE.EMPTYROOT;
			}
		}

		#region Events
		private void gridData_BeforeCollapse(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// Collapsing a node cancels a pending delayed edit.
			m_StartRowEditor = false;
		}
		private void gridData_BeforeMouseDown(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
		{
			C1.Win.C1FlexGrid.HitTestInfo hit;
			IPACTwarePlantNode3 node = null;

			// A left press on the tag column of the row that is already the host's selected node
			// schedules in-place editing. The timer delay lets a following double-click cancel it.
			hit = gridData.HitTest(new Point(e.X,e.Y));
			if(e.Button == MouseButtons.Left &&
				hit.Row > 0 && hit.Column == 0)
			{
				node = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]);
				if(node == m_Source.PWBO3.SelectedPlantNode)
				{
					m_StartRowEditor = true;
					m_EditTimer.Start();
				}
			}
		}
		private void gridData_BeforeDoubleClick(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
		{
			m_StartRowEditor = false;
			// Seems that DoubleClicks don't fireback same MouseDown events but oposite button
			// Up == Down && Down == Up
			if(m_LastMouseButton == MouseButtons.Left &&
				m_InsideGridClick)
			{
				// Opening the configuration is queued with BeginInvoke, so it runs after the grid
				// finishes its mouse handling. The grid's own double-click action is cancelled.
				BeginInvoke(new EditNodeDelegate(this.EditNode));
				e.Cancel = true;
			}
		}
		private void gridData_BeforeSort(object sender, C1.Win.C1FlexGrid.SortColEventArgs e)
		{
			// Custom sorting applies only when a plant node row is selected; otherwise the event
			// is left unhandled. Image and address columns are sorted by their hidden numeric key
			// columns.
			if(gridData.RowSel > 0)
			{
				NODETYPE type = (NODETYPE)gridData[gridData.RowSel,CCOL_TYPE];
				if(type != NODETYPE.PLANTNODE)
					return;
				int c = 0;
				string s = "";
				switch(gridData.Cols[e.Col].Name)
				{
					case CCOL_DATACHANGED:
						c = gridData.Cols[CCOL_DATACHANGEDSORT].Index;
						break;
					case CCOL_CONNECTED:
						c = gridData.Cols[CCOL_CONNECTEDSORT].Index;
						break;
					case CCOL_DEVICECHANGED:
						c = gridData.Cols[CCOL_DEVICECHANGEDSORT].Index;
						break;
					case CCOL_ADDRESS:
						c = gridData.Cols[CCOL_ADDRESSSORT].Index;
						break;
					default:
						c = e.Col;
						break;
				}
				// m_Sorting makes OnMovePlantNode ignore the host's move events caused below.
				m_Sorting = true;
				if(m_TableView)
				{
					// Table view sorts all rows and then puts the empty root row back at the
					// bottom.
					gridData.Sort(e.Order, c);
					// Emptyroot nach ganz unten
					for(int i=1;i<gridData.Rows.Count;i++)
					{
						if((NODETYPE)gridData[i,CCOL_TYPE] == NODETYPE.EMPTYROOT)
						{
							gridData.Rows[i].Move(gridData.Rows.Count-1);
							break;
						}
					}
				}
				else
				{
					// Tree view sorts only the children of the selected node and then tells the
					// host the new order. Each direct child is moved behind the previous one,
					// starting with prev null for the first.
					gridData.Rows[gridData.RowSel].Node.Sort(e.Order, c, c);
					int parentlevel = gridData.Rows[gridData.RowSel].Node.Level;
					IPACTwarePlantNode3 parent = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[gridData.RowSel,CCOL_NODEID]);
					IPACTwarePlantNode3 prev = null;
					IPACTwarePlantNode3 child;
					for(int i=gridData.RowSel+1;i<gridData.Rows.Count;i++)
					{
						if(gridData.Rows[i].Node.Level <= parentlevel)
						{
							break;
						}
						if(gridData.Rows[i].Node.Level == parentlevel + 1)
						{
							child = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[i,CCOL_NODEID]);
							m_Source.PWBO3.Plant.MovePlantNode(parent, prev, child, ref s);
							prev = child;
						}
					}
				}
				m_Sorting = false;
				// Handled keeps the grid from sorting again after this handler.
				e.Handled = true;
			}
		}
		private void gridData_SetupEditor(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// Selects all text when the column's editor is a TextBox, so typing replaces the old
			// value.
			if(!IsDisposed)
			{
				System.Windows.Forms.TextBox txt = gridData.Cols[e.Col].Editor as System.Windows.Forms.TextBox;

				if(txt != null)
				{
					txt.SelectAll();
				}
			}
		}
		private void gridData_RowColChange(object sender, System.EventArgs e)
		{
			// A selection change cancels a pending delayed edit. Unless rows are being inserted,
			// it also tells the host which plant node is selected: the empty root row or no row
			// clears the host selection. The highlight then follows the new selection.
			m_StartRowEditor = false;
			if(!m_ChangeBlocked)
			{
				if(gridData.RowSel > 0)
				{
					NODETYPE type = (NODETYPE)gridData[gridData.RowSel,CCOL_TYPE];
					switch(type)
					{
						case NODETYPE.EMPTYROOT:
							m_Source.PWBO3.SelectedPlantNode = null;
							break;
						case NODETYPE.PLANTNODE:
							m_Source.PWBO3.SelectedPlantNode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[gridData.RowSel,CCOL_NODEID]);
							break;
					}
				}
				else
				{
					m_Source.PWBO3.SelectedPlantNode = null;
				}
				UpdateHighlight();
			}
		}
		private void gridData_KeyDown(object sender, KeyEventArgs e)
		{
			// Deleting needs entry 3 of m_UserFlags and a yes/no confirmation. The row itself is
			// removed later by DoOnRemovePlantNode, when the host reports success.
			if(m_UserFlags[3])
			{
				if(e.KeyCode == Keys.Delete)
				{
					IPACTwarePlantNode3 node = m_Source.PWBO3.SelectedPlantNode;
					if(node != null)
					{
						if(modMessage.ShowMessage(m_Source.MainLanguage, m_Source.PWPOUiKernel, 501, PACTwareEnumMessageTypes.ID_MSG_YESNO, node.Caption) == PACTwareEnumMessageReturn.ID_MSGRC_YES)
						{
							string reqid = "";
							m_Source.PWBO3.Plant.RemovePlantNode(node, ref reqid);
						}
					}
				}
			}
		}
		private void gridData_DragOver(object sender, DragEventArgs e)
		{
			DragDropEffects b = DragDropEffects.None;
			m_StartRowEditor = false;

			// Only tree view accepts drops. Text data is an id: a project node that is not a
			// channel may be dropped on any row, and a plant node only where gridData_DragDrop can
			// move it. A file drop is accepted on a plant node row if its first file loads as an
			// icon.
			if(!m_TableView)
			{
				Point p;
				string clipboard = "";
				IPACTwarePlantNode3 sourcenode = null;
				IPACTwarePlantNode3 destnode = null;
				IPACTwareProjectNode sourceprojnode = null;
				C1.Win.C1FlexGrid.HitTestInfo hit;
				if(e.Data.GetDataPresent(DataFormats.Text))
				{
					clipboard = (string)e.Data.GetData(DataFormats.Text);
					try
					{
						// The dragged text may not be a known id, so lookup errors are treated as
						// not found.
						sourceprojnode = m_Source.PWBO.Project().GetProjectNode(clipboard);
					} 
					catch 
					{
						sourceprojnode = null;
					}
					if(sourceprojnode == null)
					{
						try
						{
							sourcenode = m_Source.PWBO3.Plant.GetPlantNode(clipboard);
						} 
						catch 
						{
							sourcenode = null;
						}
					}
					if(sourceprojnode != null)
					{
						if(sourceprojnode.Typ != PACTwareEnumProjectNodeTyp.ID_CHANNEL)
							b = DragDropEffects.Copy;
					}
					else if(sourcenode != null)
					{
						// Dragging the node of row 1 is refused when no other top-level row lies
						// between row 2 and the second-last row, so a lone top-level node cannot
						// be moved.
						if(clipboard == (string)gridData[1,CCOL_NODEID])
						{
							int i=0;
							bool found = false;
							for(i=2;i<gridData.Rows.Count-1;i++)
							{
								if(gridData.Rows[i].Node.Level == 0)
								{
									found = true;
									break;
								}
							}
							if(!found)
								sourcenode = null;
						}
						if(sourcenode != null)
						{
							p = gridData.PointToClient(new Point(e.X, e.Y));
							hit = gridData.HitTest(p);
							if(hit.Row > 0)
							{
								NODETYPE desttype = (NODETYPE)gridData[hit.Row,CCOL_TYPE];
								switch(desttype)
								{
									case NODETYPE.EMPTYROOT:
										b = DragDropEffects.Copy;
										break;
									case NODETYPE.PLANTNODE:
										destnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]);
										b = DragDropEffects.Copy;
										// Walks up from the target to the top. Dropping a node on
										// itself or on one of its descendants is refused, since it
										// would make the node its own ancestor.
										while(destnode != null)
										{
											if(destnode == sourcenode)
											{
												b = DragDropEffects.None;
												break;
											}
											destnode = destnode.Parent;
										}
										break;
								}
							}
						}
					}
				}
				else if(e.Data.GetDataPresent(DataFormats.FileDrop))
				{
					string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);
					System.Drawing.Icon icon = null;
					try
					{
						// A file that cannot be loaded as an icon leaves the effect at None.
						icon = new System.Drawing.Icon(files[0]);
					} 
					catch 
					{
					}
					if(icon != null)
					{
						p = gridData.PointToClient(new Point(e.X, e.Y));
						hit = gridData.HitTest(p);
						if(hit.Row > 0)
						{
							NODETYPE desttyp = (NODETYPE)gridData[hit.Row,CCOL_TYPE];
							if(desttyp == NODETYPE.PLANTNODE)
								b = DragDropEffects.Copy;
						}
					}
				}
			}

			e.Effect = b;
		}
		private void gridData_DragDrop(object sender, DragEventArgs e)
		{
			// Carries out a drop that gridData_DragOver accepted. The rows change later, through
			// the host's add, move, project node and icon events.
			string separator = "";
			string head = "";
			string clipboard = "";
			IPACTwarePlantNode3 sourcenode = null;
			IPACTwarePlantNode3 destnode = null;
			IPACTwarePlantNode3 prevnode = null;
			IPACTwareProjectNode sourceprojnode = null;
			string reqid = "";
			C1.Win.C1FlexGrid.HitTestInfo hit;
			bool addmultiple = false;
			int top=0;


			m_StartRowEditor = false;
			if(e.Data.GetDataPresent(DataFormats.Text))
			{
				hit = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
				if(hit.Row > 0)
				{
					clipboard = (string)e.Data.GetData(DataFormats.Text);
					// The text may hold several ids separated by ';'. head is the first one, and
					// clipboard keeps the rest.
					head = clsStringUtil.NextString(ref clipboard, ";", ref separator, true);
					try
					{
						sourceprojnode = m_Source.PWBO.Project().GetProjectNode(head);
					} 
					catch 
					{
						sourceprojnode = null;
					}
					if(sourceprojnode == null)
					{
						try
						{
							sourcenode = m_Source.PWBO3.Plant.GetPlantNode(head);
						} 
						catch 
						{
							sourcenode = null;
						}
					}
					if(sourceprojnode != null)
					{
						switch((NODETYPE)gridData[hit.Row,CCOL_TYPE])
						{
							// On a plant node row, dropping on the tag column or dropping several
							// ids adds new child nodes. A single id on any other column links the
							// project node to the existing plant node instead.
							case NODETYPE.PLANTNODE:
								if(gridData.Cols[hit.Column].Name == CCOL_TAG || clipboard != "") // Wenn auf Tag Kopie eines Knoten
								{
									addmultiple = true;
									destnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]);
									prevnode = null;
								}
								else
								{
									destnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]);
									if(destnode != null)
									{
										destnode.ProjectNode = sourceprojnode;
									}
								}
								break;
							case NODETYPE.EMPTYROOT:
								// On the empty root row, new nodes go to top level after the last
								// top-level row. The loop keeps the last level-0 row from row 1 to
								// the second-last row.
								if(hit.Row > 1)
								{
									top = 0;
									for(int i=1;i<gridData.Rows.Count-1;i++)
									{
										if(gridData.Rows[i].Node.Level == 0)
										{
											top = i;
										}
									}
									if(top > 0)
										prevnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[top,CCOL_NODEID]);
								}
								addmultiple = true;
								break;
						}
						if(addmultiple)
						{
							clsCollection projnodelist = new clsCollection();
							projnodelist.Add(sourceprojnode, null, null, null);
							while(clipboard != "")
							{
								head = clsStringUtil.NextString(ref clipboard, ";", ref separator, true);
								sourceprojnode = m_Source.PWBO.Project().GetProjectNode(head);
								if(sourceprojnode != null)
								{
									projnodelist.Add(sourceprojnode, null, null, null);
								}
							}
							// Adds run from the last id to the first, all with the same parent and
							// previous node. The first failed add stops the rest.
							for(int i=(int)projnodelist.Count;i>=1;i--)
							{
								if(!m_Source.PWBO3.Plant.AddPlantNode(destnode, prevnode, null, null, (IPACTwareProjectNode)projnodelist.Item(i, null), ref reqid))
								{
									break;
								}
							}
						}
					}
					else if(sourcenode != null)
					{
						// A plant node dropped on the empty root row moves to top level behind the
						// last top-level row.
						if((NODETYPE)gridData[hit.Row,CCOL_TYPE] == NODETYPE.EMPTYROOT)
						{
							top = 0;
							for(int i=1;i<gridData.Rows.Count-1;i++)
							{
								if(gridData.Rows[i].Node.Level == 0)
								{
									top = i;
								}
							}
							if(top > 0)
								prevnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[top,CCOL_NODEID]);
							m_Source.PWBO3.Plant.MovePlantNode(null, prevnode, sourcenode, ref reqid);
						}
						else
						{
							destnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]);
							if(destnode != null)
							{
								// The node goes after the target's last other child, where
								// DoOnMovePlantNode shows it.
								int level = gridData.Rows[hit.Row].Node.Level;
								for(int i=hit.Row+1;i<gridData.Rows.Count && gridData.Rows[i].Node.Level > level;i++)
								{
									if(gridData.Rows[i].Node.Level == level+1 && (string)gridData[i,CCOL_NODEID] != sourcenode.id)
										prevnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[i,CCOL_NODEID]);
								}
								m_Source.PWBO3.Plant.MovePlantNode(destnode, prevnode, sourcenode, ref reqid);
							}
						}
					}
				}
			}
			else if(e.Data.GetDataPresent(DataFormats.FileDrop))
			{
				// A dropped icon file replaces the plant node's icon; the host's OnIcon event then
				// updates the row.
				string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);
				System.Drawing.Icon icon = null;
				try
				{
					icon = new System.Drawing.Icon(files[0]);
				} 
				catch 
				{
				}
				if(icon != null)
				{
					hit = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
					if(hit.Row > 0)
					{
						NODETYPE desttyp = (NODETYPE)gridData[hit.Row,CCOL_TYPE];
						switch(desttyp)
						{
							case NODETYPE.PLANTNODE:
								destnode = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]);
								if(destnode != null)
								{
									destnode.Icon = icon;
								}
								break;
							default:
								return;
						}
					}
				}
			}
		}

		private void gridData_MouseMove(object sender, MouseEventArgs e)
		{
			// The tooltip shows the column tooltip over the header and the device caption over
			// data cells other than the tag. It is set only when the text differs from the current
			// one.
			Point p = new Point(e.X, e.Y);
			HitTestInfo hit = gridData.HitTest(p);
			string s = "";
			if(hit.Row == 0 && hit.Column > -1)
			{
				s = this.GetHeaderTooltip(gridData.Cols[hit.Column].Name);
			}
			else if(hit.Row > 0)
			{
				string col = gridData.Cols[hit.Column].Name;
				if(col != CCOL_TAG)
				{
					s = (string)gridData[hit.Row,CCOL_DEVICE];
				}
			}
			if(ToolTip.GetToolTip(gridData) != s)
			{
				ToolTip.SetToolTip(gridData, s);
			}
			// Start Edit Drag
			if(m_UserFlags[3] &&
				e.Button == MouseButtons.Left &&
				m_DragBox != System.Drawing.Rectangle.Empty &&
				!m_DragBox.Contains(e.X, e.Y))
			{
				// The drag carries the plant node id as text, which gridData_DragOver and
				// gridData_DragDrop resolve back to the node. The empty root row cannot be
				// dragged.
				if(hit.Row > 0)
				{
					NODETYPE type = (NODETYPE)gridData[hit.Row,CCOL_TYPE];
					if(type != NODETYPE.PLANTNODE)
						return;
					gridData.DoDragDrop((string)gridData[hit.Row,CCOL_NODEID], DragDropEffects.Copy);
				}
			}
		}
		private void gridData_MouseUp(object sender, MouseEventArgs e)
		{
			// Releasing the button rules out starting a drag until the next left press on a row.
			m_DragBox = System.Drawing.Rectangle.Empty;
		}
		/// <summary>
		/// Remembers the button for the double-click edit and, for a left press on a row, the drag
		/// box that gridData_MouseMove leaves to drag the node out. A right click on the header
		/// offers the column and table view menu, on a plant node row the plant node menu.
		/// </summary>
		private void gridData_MouseDown(object sender, MouseEventArgs e)
		{
			HitTestInfo hit = gridData.HitTest(new Point(e.X, e.Y));
			m_LastMouseButton = e.Button;
			m_InsideGridClick = hit.Row > 0;
			if(e.Button == MouseButtons.Left && hit.Row > 0)
			{
				// The drag box is centred on the press point; with a 4×4 drag size, it starts two
				// pixels left of and above the point.
				Size size = SystemInformation.DragSize;
				m_DragBox = new Rectangle(new Point(e.X - size.Width/2, e.Y - size.Height/2), size);
			}
			else
				m_DragBox = System.Drawing.Rectangle.Empty;
			if(e.Button != MouseButtons.Right)
				return;
			if(hit.Row == 0)
			{
				// The header menu holds one item per user-visible column, checked when the column
				// is shown, followed by a separator and the switch between table and tree view.
				ContextMenu menu = new ContextMenu();
				// The item index is the CCOL_ID_ of the column, as mnHeaderColumn_Click expects.
				for(int i=0;i<m_HeaderToolTip.Length;i++)
					menu.MenuItems.Add(m_HeaderToolTip[i], new EventHandler(this.mnHeaderColumn_Click)).Checked = gridData.Cols[GetColnameFromIndex(i)].Visible;
				menu.MenuItems.Add("-");
				menu.MenuItems.Add(m_TableView ? m_TreeViewStr : m_TableViewStr, new EventHandler(this.mnHeaderTableView_Click));
				menu.Show(gridData, new Point(e.X, e.Y));
			}
			else if(hit.Row > 0 && (NODETYPE)gridData[hit.Row,CCOL_TYPE] == NODETYPE.PLANTNODE && m_Source.PWPOUiKernel3 != null)
			{
				// The host shows its own context menu for the plant node under the cursor.
				m_Source.PWPOUiKernel3.ShowPlantNodeMenu(m_Source.PWBO3.Plant.GetPlantNode((string)gridData[hit.Row,CCOL_NODEID]));
			}
		}

		private void gridData_ValidateEdit(object sender, C1.Win.C1FlexGrid.ValidateEditEventArgs arg)
		{
			if(!IsDisposed)
			{
				// Only tag edits are handled. On the empty root row, a changed text creates a new
				// top-level node with that caption after the nearest top-level node above, and the
				// editor text is reset so the row keeps its placeholder. On a plant node row, a
				// changed text renames the node in the host.
				if(gridData.Cols[arg.Col].Name == CCOL_TAG)
				{
					if((NODETYPE)gridData[arg.Row,CCOL_TYPE] == NODETYPE.EMPTYROOT)
					{
						if((string)gridData[arg.Row,CCOL_TAG] == m_PlantRootName && gridData.Editor.Text != m_PlantRootName)
						{
							string reqid = "";
							IPACTwarePlantNode3 previousnode = null;
							if(arg.Row > 1)
							{
								// Walks upward past child rows until it reaches a node without a
								// parent.
								for(int i=arg.Row-1;i>0 && previousnode == null;i--)
								{
									IPACTwarePlantNode3 candidate = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[i,CCOL_NODEID]);
									if(candidate != null && candidate.Parent == null)
										previousnode = candidate;
								}
							}
							m_Source.PWBO3.Plant.AddPlantNode(null, previousnode, gridData.Editor.Text, null, null, ref reqid);
							gridData.Editor.Text = m_PlantRootName;
						}
					}
					else
					{
						if(gridData.Editor.Text != (string)gridData[arg.Row,CCOL_TAG])
						{
							IPACTwarePlantNode3 node = m_Source.PWBO3.Plant.GetPlantNode((string)gridData[arg.Row,CCOL_NODEID]);
							if(node != null)
							{
								node.Caption = gridData.Editor.Text;
							}
						}
					}
				}
			}

		}
		private void mnHeaderColumn_Click(object sender, System.EventArgs e)
		{
			modDebug.TraceIn();
			MenuItem item = (MenuItem)sender;
			string colName = "";
			// Toggles the column's visibility. A column shown again after being hidden at a width
			// below 2 gets its designer width back.
			colName = GetColnameFromIndex(item.Index);
			if(colName != "")
			{
				gridData.Cols[colName].Visible = !(gridData.Cols[colName].Visible);
				if(gridData.Cols[colName].Visible && gridData.Cols[colName].Width < 2) // Hidden col has Width < 2
				{
					gridData.Cols[colName].Width = GetDefColWidth(gridData.Cols[colName].Name);
				}
			}
			modDebug.TraceOut();
		}

		private void mnHeaderTableView_Click(object sender, System.EventArgs e)
		{
			modDebug.TraceIn();
			// Switching to table view only drops the tree structure of the existing rows.
			// Switching back discards all data rows, the empty root row included, and rebuilds
			// them with FillPlantview. updatecallbacks is false there because the nodes are still
			// subscribed from the first fill.
			m_TableView = !m_TableView;
			if(m_TableView)
			{
				this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
				int i;
				C1.Win.C1FlexGrid.CellStyle normal = gridData.Styles[CSTYLE_NORMAL];
				gridData.SuspendLayout();
				for(i=1;i<gridData.Rows.Count;i++)
				{
					gridData.Rows[i].Style = normal;
					gridData.Rows[i].IsNode = false;
				}
				gridData.ResumeLayout();
				this.Cursor = null;
			}
			else
			{
				gridData.Rows.RemoveRange(1, gridData.Rows.Count-1);
				FillPlantview(false);
			}
			modDebug.TraceOut();
		}
		
		#endregion

		private void m_EditTimer_Elapsed(object sender, ElapsedEventArgs e)
		{
			// Runs on a timer thread, so StartEdit is queued on the UI thread. Users without entry
			// 2 of m_UserFlags never get the in-place editor.
			if(m_UserFlags[2] && !IsDisposed)
			{
				BeginInvoke(new StartEditDelegate(this.StartEdit));
			}
		}
	}
}
