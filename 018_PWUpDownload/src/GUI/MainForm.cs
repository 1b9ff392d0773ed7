/*
 * A dialog that shows the host's protocols and a tree of project nodes in two C1FlexGrid grids,
 * and runs the Manager's connect, disconnect, download and upload node functions over the nodes
 * the user has ticked. The constructor fills the protocol grid, then walks the Manager's root
 * recursively into the tree grid, then localizes texts and gates the download and upload buttons
 * by user role. While a node function runs, LockDuringExecution disables the grids and buttons and
 * sets the host's showDialogOnDeviceError parameter to "0", restoring it on finish or abort.
 * Manager events may arrive on other threads and are marshalled to the UI thread with BeginInvoke.
 * The global error behaviour is set by the radio buttons, shown on Load and written to the
 * registry on Closing.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Windows.Forms;
using System.Drawing;
using PWUpDownload.BusinessObjects;

using C1.Win.C1FlexGrid;
using System.Xml;

using Node = PWUpDownload.BusinessObjects.Node;
using NodeFunctions = PWUpDownload.BusinessObjects.NodeFunctions;

namespace PWUpDownload.GUI
{
	public class MainForm : System.Windows.Forms.Form
	{
		#region Enums
		/// <summary>
		/// Grid column indices shared by both grids; column 0 is hidden in both ColumnInfo strings,
		/// and fgProtocols only has columns up to NAME.
		/// </summary>
		enum Columns : int
		{
			SELECTED=  1,
			NAME=      2,
			ADDRESS=   3,
			ONLINESTATE=4,
			OPERATIONSTATE=5
		}
		#endregion

		#region InstanceVariables
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Panel panelButtons;
		private System.Windows.Forms.Button bClose;
		private System.Windows.Forms.GroupBox groupBoxProtocols;
		private System.Windows.Forms.GroupBox groupBoxTreeDisplay;
		private C1FlexGrid fgProtocols;
		private C1FlexGrid fgTree;
		private System.Windows.Forms.Button bAbort;
		private System.Windows.Forms.GroupBox gbAction;
		private System.Windows.Forms.Button bUpload;
		private System.Windows.Forms.Button bDownload;
		private System.Windows.Forms.Button bDisconnect;
		private System.Windows.Forms.Button bConnect;
		private System.Windows.Forms.GroupBox gbSelection;
		private System.Windows.Forms.Button bSelectNone;
		private System.Windows.Forms.Button bSelectAll;

		private System.Windows.Forms.GroupBox gbErrBehaviour;
		private System.Windows.Forms.RadioButton rbErrStop;
		private System.Windows.Forms.RadioButton rbErrContinue;

		private Traversable mRootNode;
		private Manager mManager;

		/// <summary>
		/// True only while ReselectProtocol ticks a protocol cell, so fgProtocols_CellChanged
		/// records the selection without re-selecting nodes by protocol.
		/// </summary>
		private bool OnGoingReselection=false;

		private AddinBase mAddinBase;

		private string mErrorBehaviourNotificationString;
		private string mOperationState_Error_String;
		private string mOperationState_Active_String;
		private string mOperationState_Success_String;

		/// <summary>
		/// Cumulative role thresholds, indices 0 to 4 from observer to administrator; index 2 gates
		/// download and index 1 gates upload, here and in LockDuringExecution.
		/// </summary>
		bool[] m_UserFlags = new bool[5];

		/// <summary>
		/// Holds the host's showDialogOnDeviceError value between locking and unlocking, so it can
		/// be written back after a run.
		/// </summary>
		string mShowDialogOnDevice_OriginalValue="0";

		/// <summary>
		/// Online-state texts; these initial values stay in use until SetLanguage replaces them.
		/// </summary>
		private string mStateConnectedOffline = "Connected - Offline";
		private string mStateConnectedOnline =  "Connected - Online";
		private string mStateNoConnection =     "No Connection";
		private string mStateUnknown =          "Unknown";
		#endregion


		public MainForm(Manager mgr, AddinBase addinBase)
		{
			mAddinBase = addinBase;
			mManager = mgr;
			mRootNode = mManager.RootNode;
			InitializeComponent();

			this.Font=new Font(SystemInformation.MenuFont, FontStyle.Regular);
			SetupFlexGrids();
			ShowProtocols();
			ShowTree(mRootNode, 1, 0);

			SetLanguage();

			// Each flag is true when the role is at least that level; for example a maintenance
			// role sets indices 0 to 2, enabling both download and upload.
			m_UserFlags[0] = addinBase.PWBO.UserRole>=PWID.PACTwareEnumUserRole.ID_USER_OBSERVER;
			m_UserFlags[1] = addinBase.PWBO.UserRole>=PWID.PACTwareEnumUserRole.ID_USER_OPERATOR;
			m_UserFlags[2] = addinBase.PWBO.UserRole>=PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE;
			m_UserFlags[3] = addinBase.PWBO.UserRole>=PWID.PACTwareEnumUserRole.ID_USER_PLANNINGENGINEER;
			m_UserFlags[4] = addinBase.PWBO.UserRole>=PWID.PACTwareEnumUserRole.ID_USER_ADMINISTRATOR;

			bDownload.Enabled = m_UserFlags[2];
			bUpload.Enabled   = m_UserFlags[1];

		}

		private void SetupFlexGrids()
		{
			// A count of 1 leaves only the header row, so row indices of added data rows start at
			// 1.
			this.fgProtocols.Rows.Count=1;
			this.fgProtocols.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox;

			this.fgTree.Rows.Count=1;
			this.fgTree.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox;

			// Draws the tree outline in the NAME column of the tree grid.
			this.fgTree.Tree.Column=2;
		}

		private void ShowProtocols()
		{
			// Detached so that writing false into the check cells does not run
			// fgProtocols_CellChanged and push selections to the Manager during filling.
			this.fgProtocols.CellChanged -= new RowColEventHandler(this.fgProtocols_CellChanged);

			foreach (PWID.IPACTwareProtocol p in mManager.CollectedProtocols)
			{
				// The count before Add is the index the new row gets, e.g. 1 for the first
				// protocol after the header.
				int ind = this.fgProtocols.Rows.Count;
				Row r;

				r=this.fgProtocols.Rows.Add();
				r.UserData=p;
				this.fgProtocols[ind, (int)Columns.SELECTED]=false;
				this.fgProtocols[ind, (int)Columns.NAME]=p.Name;
			}

			this.fgProtocols.CellChanged += new RowColEventHandler(this.fgProtocols_CellChanged);
		}

		void StartNodeFunction(NodeFunctions.NodeFunction nF)
		{
			// Does nothing when no tree checkbox is ticked; NodesSelected reads the grid cells,
			// not Node.Selected.
			if(NodesSelected())
			{
				// Subscribed per run and removed again in OnNodeFunctionFinished, so each run
				// unlocks the form once when it ends.
				nF.NodeFunctionFinishedEvent +=
					new NodeFunctions.NodeFunction.NodeFunctionFinishedEventHandler(OnNodeFunctionFinished);

				// The UI is locked and node states reset before Run, so rows refreshed during the
				// run start from a clean state.
				LockDuringExecution(true);
				mManager.ResetNodeStates(mRootNode);
				nF.Run(mRootNode);
			}	
		}


		void OnNodeFunctionFinished(NodeFunctions.NodeFunction nF)
		{
			// Removing a new delegate instance works because delegates compare equal by target and
			// method.
			nF.NodeFunctionFinishedEvent -=
				new NodeFunctions.NodeFunction.NodeFunctionFinishedEventHandler(OnNodeFunctionFinished);

			LockDuringExecution(false);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing)
				if(components!=null)
					components.Dispose();
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(MainForm));
            this.panelButtons = new System.Windows.Forms.Panel();
            this.gbErrBehaviour = new System.Windows.Forms.GroupBox();
            this.rbErrStop = new System.Windows.Forms.RadioButton();
            this.rbErrContinue = new System.Windows.Forms.RadioButton();
            this.gbSelection = new System.Windows.Forms.GroupBox();
            this.bSelectNone = new System.Windows.Forms.Button();
            this.bSelectAll = new System.Windows.Forms.Button();
            this.gbAction = new System.Windows.Forms.GroupBox();
            this.bUpload = new System.Windows.Forms.Button();
            this.bDownload = new System.Windows.Forms.Button();
            this.bDisconnect = new System.Windows.Forms.Button();
            this.bConnect = new System.Windows.Forms.Button();
            this.bAbort = new System.Windows.Forms.Button();
            this.bClose = new System.Windows.Forms.Button();
            this.groupBoxProtocols = new System.Windows.Forms.GroupBox();
            this.fgProtocols = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.groupBoxTreeDisplay = new System.Windows.Forms.GroupBox();
            this.fgTree = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.panelButtons.SuspendLayout();
            this.gbErrBehaviour.SuspendLayout();
            this.gbSelection.SuspendLayout();
            this.gbAction.SuspendLayout();
            this.groupBoxProtocols.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.fgProtocols)).BeginInit();
            this.groupBoxTreeDisplay.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.fgTree)).BeginInit();
            this.SuspendLayout();
            // 
            // panelButtons
            // 
            this.panelButtons.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right) 
            | System.Windows.Forms.AnchorStyles.Bottom)));
            this.panelButtons.Controls.Add(this.gbErrBehaviour);
            this.panelButtons.Controls.Add(this.gbSelection);
            this.panelButtons.Controls.Add(this.gbAction);
            this.panelButtons.Controls.Add(this.bAbort);
            this.panelButtons.Controls.Add(this.bClose);
            this.panelButtons.Location = new System.Drawing.Point(0, 278);
            this.panelButtons.Name = "panelButtons";
            this.panelButtons.Size = new System.Drawing.Size(812, 80);
            this.panelButtons.TabIndex = 0;
            // 
            // gbErrBehaviour
            // 
            this.gbErrBehaviour.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.gbErrBehaviour.Controls.Add(this.rbErrStop);
            this.gbErrBehaviour.Controls.Add(this.rbErrContinue);
            this.gbErrBehaviour.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbErrBehaviour.Location = new System.Drawing.Point(340, 4);
            this.gbErrBehaviour.Name = "gbErrBehaviour";
            this.gbErrBehaviour.Size = new System.Drawing.Size(151, 72);
            this.gbErrBehaviour.TabIndex = 12;
            this.gbErrBehaviour.TabStop = false;
            this.gbErrBehaviour.Text = "On error";
            // 
            // rbErrStop
            // 
            this.rbErrStop.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.rbErrStop.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.rbErrStop.Location = new System.Drawing.Point(8, 44);
            this.rbErrStop.Name = "rbErrStop";
            this.rbErrStop.Size = new System.Drawing.Size(138, 15);
            this.rbErrStop.TabIndex = 1;
            this.rbErrStop.TabStop = true;
            this.rbErrStop.Text = "Stop";
            this.rbErrStop.Click += new System.EventHandler(this.rbErrStop_Click);
            // 
            // rbErrContinue
            // 
            this.rbErrContinue.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.rbErrContinue.Location = new System.Drawing.Point(8, 20);
            this.rbErrContinue.Name = "rbErrContinue";
            this.rbErrContinue.Size = new System.Drawing.Size(138, 15);
            this.rbErrContinue.TabIndex = 0;
            this.rbErrContinue.TabStop = true;
            this.rbErrContinue.Text = "Continue ";
            this.rbErrContinue.Click += new System.EventHandler(this.rbErrContinue_Click);
            // 
            // gbSelection
            // 
            this.gbSelection.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.gbSelection.Controls.Add(this.bSelectNone);
            this.gbSelection.Controls.Add(this.bSelectAll);
            this.gbSelection.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbSelection.Location = new System.Drawing.Point(496, 4);
            this.gbSelection.Name = "gbSelection";
            this.gbSelection.Size = new System.Drawing.Size(128, 72);
            this.gbSelection.TabIndex = 11;
            this.gbSelection.TabStop = false;
            this.gbSelection.Text = "Nodes Selection";
            // 
            // bSelectNone
            // 
            this.bSelectNone.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bSelectNone.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.bSelectNone.Location = new System.Drawing.Point(8, 44);
            this.bSelectNone.Name = "bSelectNone";
            this.bSelectNone.Size = new System.Drawing.Size(110, 22);
            this.bSelectNone.TabIndex = 1;
            this.bSelectNone.Text = "None";
            this.bSelectNone.Click += new System.EventHandler(this.bSelectNone_Click);
            // 
            // bSelectAll
            // 
            this.bSelectAll.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bSelectAll.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.bSelectAll.Location = new System.Drawing.Point(8, 16);
            this.bSelectAll.Name = "bSelectAll";
            this.bSelectAll.Size = new System.Drawing.Size(110, 22);
            this.bSelectAll.TabIndex = 0;
            this.bSelectAll.Text = "All";
            this.bSelectAll.Click += new System.EventHandler(this.bSelectAll_Click);
            // 
            // gbAction
            // 
            this.gbAction.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.gbAction.Controls.Add(this.bUpload);
            this.gbAction.Controls.Add(this.bDownload);
            this.gbAction.Controls.Add(this.bDisconnect);
            this.gbAction.Controls.Add(this.bConnect);
            this.gbAction.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbAction.Location = new System.Drawing.Point(4, 4);
            this.gbAction.Name = "gbAction";
            this.gbAction.Size = new System.Drawing.Size(332, 72);
            this.gbAction.TabIndex = 10;
            this.gbAction.TabStop = false;
            this.gbAction.Text = "Action";
            // 
            // bUpload
            // 
            this.bUpload.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bUpload.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bUpload.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.bUpload.Location = new System.Drawing.Point(4, 44);
            this.bUpload.Name = "bUpload";
            this.bUpload.Size = new System.Drawing.Size(159, 22);
            this.bUpload.TabIndex = 7;
            this.bUpload.Text = "In Geräte schreiben";
            this.bUpload.Click += new System.EventHandler(this.bUpload_Click);
            // 
            // bDownload
            // 
            this.bDownload.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bDownload.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bDownload.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.bDownload.Location = new System.Drawing.Point(168, 44);
            this.bDownload.Name = "bDownload";
            this.bDownload.Size = new System.Drawing.Size(159, 22);
            this.bDownload.TabIndex = 6;
            this.bDownload.Text = "Aus Geräten lesen";
            this.bDownload.Click += new System.EventHandler(this.bDownload_Click);
            // 
            // bDisconnect
            // 
            this.bDisconnect.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bDisconnect.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bDisconnect.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.bDisconnect.Location = new System.Drawing.Point(168, 16);
            this.bDisconnect.Name = "bDisconnect";
            this.bDisconnect.Size = new System.Drawing.Size(159, 22);
            this.bDisconnect.TabIndex = 5;
            this.bDisconnect.Text = "Disconnect";
            this.bDisconnect.Click += new System.EventHandler(this.bDisconnect_Click);
            // 
            // bConnect
            // 
            this.bConnect.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bConnect.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bConnect.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.bConnect.Location = new System.Drawing.Point(4, 16);
            this.bConnect.Name = "bConnect";
            this.bConnect.Size = new System.Drawing.Size(159, 22);
            this.bConnect.TabIndex = 4;
            this.bConnect.Text = "Connect";
            this.bConnect.Click += new System.EventHandler(this.bConnect_Click);
            // 
            // bAbort
            // 
            this.bAbort.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bAbort.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bAbort.Location = new System.Drawing.Point(633, 48);
            this.bAbort.Name = "bAbort";
            this.bAbort.Size = new System.Drawing.Size(80, 22);
            this.bAbort.TabIndex = 5;
            this.bAbort.Text = "Abort";
            this.bAbort.Visible = false;
            this.bAbort.Click += new System.EventHandler(this.bAbort_Click);
            // 
            // bClose
            // 
            this.bClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bClose.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bClose.Location = new System.Drawing.Point(721, 48);
            this.bClose.Name = "bClose";
            this.bClose.Size = new System.Drawing.Size(80, 22);
            this.bClose.TabIndex = 4;
            this.bClose.Text = "Close";
            this.bClose.Click += new System.EventHandler(this.bClose_Click);
            // 
            // groupBoxProtocols
            // 
            this.groupBoxProtocols.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBoxProtocols.Controls.Add(this.fgProtocols);
            this.groupBoxProtocols.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.groupBoxProtocols.Location = new System.Drawing.Point(4, 4);
            this.groupBoxProtocols.Name = "groupBoxProtocols";
            this.groupBoxProtocols.Size = new System.Drawing.Size(804, 126);
            this.groupBoxProtocols.TabIndex = 2;
            this.groupBoxProtocols.TabStop = false;
            this.groupBoxProtocols.Text = "Protocol Selection";
            // 
            // fgProtocols
            // 
            this.fgProtocols.ColumnInfo = "3,1,0,0,0,85,Columns:0{Visible:False;}\t1{Width:25;AllowDragging:False;DataType:Sy" +
                "stem.Boolean;ImageAlign:CenterCenter;}\t2{Width:500;Name:\"NAME\";Caption:\"Name\";" +
                "AllowDragging:False;AllowEditing:False;}\t";
            this.fgProtocols.Dock = System.Windows.Forms.DockStyle.Fill;
            this.fgProtocols.ExtendLastCol = true;
            this.fgProtocols.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never;
            this.fgProtocols.Location = new System.Drawing.Point(3, 16);
            this.fgProtocols.Name = "fgProtocols";
            this.fgProtocols.Rows.DefaultSize = 17;
            this.fgProtocols.Size = new System.Drawing.Size(798, 107);
            this.fgProtocols.TabIndex = 0;
            this.fgProtocols.Click += new System.EventHandler(this.fgProtocols_Click);
            this.fgProtocols.CellChanged += new RowColEventHandler(this.fgProtocols_CellChanged);
            // 
            // groupBoxTreeDisplay
            // 
            this.groupBoxTreeDisplay.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBoxTreeDisplay.Controls.Add(this.fgTree);
            this.groupBoxTreeDisplay.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.groupBoxTreeDisplay.Location = new System.Drawing.Point(4, 132);
            this.groupBoxTreeDisplay.Name = "groupBoxTreeDisplay";
            this.groupBoxTreeDisplay.Size = new System.Drawing.Size(804, 144);
            this.groupBoxTreeDisplay.TabIndex = 4;
            this.groupBoxTreeDisplay.TabStop = false;
            this.groupBoxTreeDisplay.Text = "Substructure";
            // 
            // fgTree
            // 
            this.fgTree.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this.fgTree.ColumnInfo = "6,1,0,0,0,85,Columns:0{Visible:False;}\t1{Width:28;AllowDragging:False;DataType:Sy" +
                "stem.Boolean;ImageAlign:CenterCenter;}\t2{Width:381;Name:\"NAME\";Caption:\"Name\";" +
                "AllowDragging:False;AllowEditing:False;DataType:System.String;TextAlign:LeftCen" +
                "ter;}\t3{Width:82;Name:\"ADDRESS\";Caption:\"Address\";AllowDragging:False;AllowEdit" +
                "ing:False;}\t4{Width:123;Name:\"ONLINESTATE\";Caption:\"Online Status\";AllowDraggi" +
                "ng:False;AllowEditing:False;}\t5{AllowDragging:False;AllowEditing:False;}\t";
            this.fgTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.fgTree.ExtendLastCol = true;
            this.fgTree.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never;
            this.fgTree.Location = new System.Drawing.Point(3, 16);
            this.fgTree.Name = "fgTree";
            this.fgTree.Rows.DefaultSize = 17;
            this.fgTree.ShowCellLabels = true;
            this.fgTree.Size = new System.Drawing.Size(798, 125);
            this.fgTree.TabIndex = 1;
            this.fgTree.CellChanged += new RowColEventHandler(this.fgTree_CellChanged);
            // 
            // MainForm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(812, 358);
            this.Controls.Add(this.groupBoxTreeDisplay);
            this.Controls.Add(this.groupBoxProtocols);
            this.Controls.Add(this.panelButtons);
            this.Icon = System.Drawing.SystemIcons.Application;
            this.MinimumSize = new System.Drawing.Size(752, 335);
            this.Name = "MainForm";
            this.ShowInTaskbar = false;
            this.Text = "Up-/Download-Manager";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.MainForm_Closing);
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.panelButtons.ResumeLayout(false);
            this.gbErrBehaviour.ResumeLayout(false);
            this.gbSelection.ResumeLayout(false);
            this.gbAction.ResumeLayout(false);
            this.groupBoxProtocols.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.fgProtocols)).EndInit();
            this.groupBoxTreeDisplay.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.fgTree)).EndInit();
            this.ResumeLayout(false);

		}
		#endregion

		#region Buttonactions
		private void bConnect_Click(object sender, System.EventArgs e)
		{	
			StartNodeFunction(mManager.NodeFunctions.ConnectNF);
		}

		private void bDisconnect_Click(object sender, System.EventArgs e)
		{
			StartNodeFunction(mManager.NodeFunctions.DisconnectNF);
		}

		private void bDownload_Click(object sender, System.EventArgs e)
		{
			StartNodeFunction(mManager.NodeFunctions.DownloadNF);
		}

		private void bUpload_Click(object sender, System.EventArgs e)
		{
			StartNodeFunction(mManager.NodeFunctions.UploadNF);
		}

		private void bClose_Click(object sender, System.EventArgs e)
		{
			// Stops any running node function before the form closes.
			mManager.NodeFunctions.Abort();
			Close();
		}

		private void bAbort_Click(object sender, System.EventArgs e)
		{
			mManager.NodeFunctions.Abort();
			// Unlocks right away instead of waiting for the finished event, restoring the
			// device-error dialog parameter.
			LockDuringExecution(false);
		}

		private void rbErrContinue_Click(object sender, System.EventArgs e)
		{
			// The notice is shown on each click, before the global behaviour changes.
			ShowErrorBehaviourNotification();
			GlobalVariables.ErrorBehaviour=ErrorBehaviourEnum.CONTINUE;
		}

		private void rbErrStop_Click(object sender, System.EventArgs e)
		{
			GlobalVariables.ErrorBehaviour=ErrorBehaviourEnum.ABORT;
		}
		#endregion

		private void MainForm_Load(object sender, System.EventArgs e)
		{
			// Attached before LoadPersistentData, so any refresh or reselect event raised while
			// loading reaches this form.
			mManager.DoRefreshEvent         += new Manager.RefreshNecessaryHandler(RefreshRow);
			mManager.ReselectProtocolEvent  += new Manager.ReselectProtocolHandler(ReselectProtocol);
			mManager.LoadPersistentData();
			SetErrBehaviourRadioButtons();
		}

		private void MainForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			mManager.SavePersistentData();
			SaveErrorBehaviour();
			// Detaching stops the Manager from calling into the form after it closes.
			mManager.DoRefreshEvent			-= new Manager.RefreshNecessaryHandler(RefreshRow);
			mManager.ReselectProtocolEvent	-= new Manager.ReselectProtocolHandler(ReselectProtocol);
		}

		private void fgTree_CellChanged(object sender, RowColEventArgs e)
		{
			int row = e.Row;
			int col = e.Col;

			// Only checkbox edits matter; changes to other columns are ignored.
			if(col!=(int)Columns.SELECTED)
				return;
			
			Row r;

			r = this.fgTree.Rows[row];
			
			Node n;

			n = r.UserData as Node;

			// Rows without a Node in UserData, such as the header, are skipped.
			if(n!=null)
			{
				CheckEnum chk;

				chk = this.fgTree.GetCellCheck(row, col);

				// Any check state other than Checked or Unchecked leaves Node.Selected unchanged.
				switch (chk)
				{
					case CheckEnum.Checked:
						n.Selected=true;
						break;
					case CheckEnum.Unchecked:
						n.Selected=false;
						break;
				}
			}
		}

		private void fgProtocols_CellChanged(object sender, RowColEventArgs e)
		{
			// The full ticked list is rebuilt on every change, so the Manager always sees the
			// grid's current set.
			mManager.SelectedProtocols=GetSelectedProtocols();
			if(!OnGoingReselection)
				mManager.SelectByProtocol(mManager.SelectedProtocols, mRootNode);
		}

		private void bSelectAll_Click(object sender, System.EventArgs e)
		{
			Node n;

			// Sets only Node.Selected; the grid checkbox cells are not written here.
			foreach(Row r in this.fgTree.Rows)
			{	
				n = r.UserData as Node;
				
				if(n!=null)
					n.Selected=true;
			}
		}

		private void bSelectNone_Click(object sender, System.EventArgs e)
		{
			Node n;

			foreach(Row r in this.fgTree.Rows)
			{
				n = r.UserData as Node;

				if(n!=null)
					n.Selected=false;
			}
		}

		/// <summary>
		/// Linear search by reference equality; returns the first matching row, or null when no row
		/// holds the object.
		/// </summary>
		private Row GetRowForUserData(C1FlexGrid fg, object o)
		{
			Row retVal=null;

			foreach(Row r in fg.Rows)
			{
				if(r.UserData==o)
				{
					retVal=r;
					break;
				}
			}
			return retVal;
		}

		private void LockDuringExecution(bool onoff)
		{
			// Grids and connect/disconnect follow the lock directly; download and upload also need
			// their role flags when unlocked.
			this.fgProtocols.Enabled=!onoff;
			this.fgTree.Enabled=!onoff;
			bConnect.Enabled=!onoff;
			bDisconnect.Enabled=!onoff;

			bDownload.Enabled=!onoff && m_UserFlags[2];
			bUpload.Enabled  =!onoff && m_UserFlags[1];

			bAbort.Visible=onoff;

			// ShowDialogOnDeviceError preset 0 ?

			PWID.IPACTwareProgramParameter parm = mAddinBase.PWBO.UserInterface() as PWID.IPACTwareProgramParameter;

			// The parameter is changed only when the host UI exposes IPACTwareProgramParameter and
			// its XML has the ShowDialogOnDeviceError element with that attribute; otherwise
			// nothing is written.
			if(parm != null)
			{
				string xmlStr = parm.GetParameter();

				PWUtil3.clsXml clsMyXML = new PWUtil3.clsXml();

				clsMyXML.XmlStream = xmlStr;

				XmlElement NodeElement = clsMyXML.GetFirstElement("x:PACTware/x:Parameters/x:ShowDialogOnDeviceError", null);

				if(NodeElement!=null && NodeElement.HasAttribute("showDialogOnDeviceError"))
				{
					// Example: attribute "1" is saved and replaced by "0" on lock; on unlock "1"
					// is written back.
					if(onoff)
					{
						mShowDialogOnDevice_OriginalValue = NodeElement.Attributes["showDialogOnDeviceError"].Value;
						NodeElement.Attributes["showDialogOnDeviceError"].Value="0";
					}
					else
						NodeElement.Attributes["showDialogOnDeviceError"].Value = mShowDialogOnDevice_OriginalValue;

					// The whole document is written back, not just the changed attribute.
					parm.SetParameter(clsMyXML.DocumentElement.OuterXml);
				}
			}
		}

		private ArrayList GetSelectedProtocols()
		{
			ArrayList retVal=new ArrayList(); ;
			PWID.IPACTwareProtocol p;
			
			// Every row is scanned; a ticked row adds its UserData cast to a protocol, in grid
			// order.
			foreach(Row r in fgProtocols.Rows)
			{
				CheckEnum chk = fgProtocols.GetCellCheck(r.Index, (int)Columns.SELECTED);

				if(chk==CheckEnum.Checked)
				{
					p = r.UserData as PWID.IPACTwareProtocol;
					retVal.Add(p);
				}
			}
			return retVal;
		}

		private bool NodesSelected()
		{
			bool retVal=false;
			CheckEnum chk;

			foreach(Row r in fgTree.Rows)
			{
				// Row 0 is the header and has no node checkbox.
				if(r.Index != 0) // Headerrow?
				{
					chk=fgTree.GetCellCheck(r.Index, (int)Columns.SELECTED);

					// Stops at the first ticked row, since one is enough.
					if(chk==CheckEnum.Checked)
					{
						retVal = true;
						break;
					}
				}
			}
			return retVal;
		}

		private void SetLanguage()
		{

			// Each text is looked up in section "MainForm" by key, falling back to the given
			// default.
			string section; 
            string key;     
			string Default; 

			section = "MainForm";

			key = "bConnect";
			Default = "Connect";
			this.bConnect.Text = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "bDisconnect";
			Default = "Disconnect";
			this.bDisconnect.Text = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "bDownload";
			Default = "Download";
			this.bDownload.Text = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "bUpload";
			Default = "Upload";
			this.bUpload.Text = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "bAbort";
			Default = "Abort";
			this.bAbort.Text = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "bClose";
			Default = "Close";
			this.bClose.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "NameColumn";
			Default = "Name";
			this.fgTree.Cols["NAME"].Caption = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "AddressColumn";
			Default = "Address";
			this.fgTree.Cols["ADDRESS"].Caption = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "OnlineStateColumn";
			Default = "Online Status";
			this.fgTree.Cols["ONLINESTATE"].Caption = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "ProtocolNameColumn";
			Default = "Name";
			this.fgProtocols.Cols["NAME"].Caption = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "groupBoxTreeDisplay";
			Default = "Structure";
			this.groupBoxTreeDisplay.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "groupBoxProtocols";
			Default ="Protocol selection";
			this.groupBoxProtocols.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "gbAction";
			Default ="Action";
			this.gbAction.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "gbSelection";
			Default ="Selection";
			this.gbSelection.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "bSelectAll";
			Default ="all";
			this.bSelectAll.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "bSelectNone";
			Default="none";
			this.bSelectNone.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "gbErrBehaviour";
			Default ="Errorbehaviour";
			this.gbErrBehaviour.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			key = "rbErrContinue";
			Default ="Continue";
			this.rbErrContinue.Text = mAddinBase.MainLanguage.GetString(section, key, Default);

			this.rbErrStop.Text = mAddinBase.MainLanguage.GetString(section, "rbErrStop", "Stop");

			key = "ErrorBehaviourNotification";
			Default ="Please deactivate Error Messages in options to prevent unintended stops on errors.";
			mErrorBehaviourNotificationString = mAddinBase.MainLanguage.GetString(section, key, Default);

			// Operation-state texts used later by SetOperationState; before this runs these fields
			// are null.
			key = "OperationState_Error";
			Default ="Error";
			mOperationState_Error_String = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "OperationState_Active";
			Default ="Active";
			mOperationState_Active_String = mAddinBase.MainLanguage.GetString(section, key, Default);
			key = "OperationState_Success";
			Default ="Success";
			mOperationState_Success_String = mAddinBase.MainLanguage.GetString(section, key, Default);

			// Online-state texts; rows filled by ShowTree before SetLanguage in the constructor
			// keep the earlier values until refreshed.
			this.mStateConnectedOffline = this.mAddinBase.MainLanguage.GetString(section, "stateConnectedOffline", "Connected - Offline");
			this.mStateConnectedOnline = this.mAddinBase.MainLanguage.GetString(section, "stateConnectedOnline", "Connected - Online");
			this.mStateNoConnection = this.mAddinBase.MainLanguage.GetString(section, "stateNoConnection", "No Connection");
			this.mStateUnknown = this.mAddinBase.MainLanguage.GetString(section, "stateUnknown", "Unknown");
		}

		private void ShowErrorBehaviourNotification()
		{
			MessageBox.Show(mErrorBehaviourNotificationString, "",  MessageBoxButtons.OK);
		}

		private void SaveErrorBehaviour()
		{
			try
			{
				// Any failure, including a missing key, is swallowed and nothing is saved.
				Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\PACTware\PACTware 3.5\");
				if (key!=null)
				{
					string s = (GlobalVariables.ErrorBehaviour==ErrorBehaviourEnum.CONTINUE) ?
						"CONTINUE":
						"ABORT";
					bool b = PWUtil3.clsRegistry.SetRegValue(key, "PWADDIN", "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}", "ErrorBehaviour", s);
					if(b)
						return;
				}
			}
			catch{}
		}

		private void SetErrBehaviourRadioButtons()
		{
			// Any other value leaves both radio buttons as the designer set them.
			switch (GlobalVariables.ErrorBehaviour)
			{
				case ErrorBehaviourEnum.CONTINUE:
					rbErrContinue.Checked=true;
					rbErrStop.Checked=false;
					break;
				case ErrorBehaviourEnum.ABORT:
					rbErrContinue.Checked=false;
					rbErrStop.Checked=true;
					break;
			}
		}

		private void ShowTree(Traversable t, int rownr, int level)
		{
			Node pn = t as Node;

			// Only nodes with type value 0 get a grid row; other nodes are passed through so that
			// their children are still shown.
			if(pn!=null && pn.Type==(PWID.PACTwareEnumProjectNodeTyp) 0) // Type device only
			{
				C1.Win.C1FlexGrid.Node n = InsertNode(t, rownr, level);
				FillColumns(n.Row, t);
			}

			// Children are appended at the current row count, so rows appear in depth-first order.
			if(t.Childs!=null && t.Childs.Length>0)
			{
				for(int i=0;i<t.Childs.Length;i++)				
				{
					// The level grows only below a shown node; e.g. a hidden root called with
					// level 0 puts its shown children at level 0 and their shown children at level
					// 1.
					if(pn!=null && pn.Type==(PWID.PACTwareEnumProjectNodeTyp) 0) // Type device only
						ShowTree(t.Childs[i], this.fgTree.Rows.Count, level+1);
					else
						ShowTree(t.Childs[i], this.fgTree.Rows.Count, level);
				}
			}
		}

		private C1.Win.C1FlexGrid.Node InsertNode(Traversable t, int rownr, int level)
		{
			// The Traversable is stored in UserData so RefreshRow and the selection handlers can
			// map rows back to nodes.
			C1.Win.C1FlexGrid.Node n = this.fgTree.Rows.InsertNode(rownr, level);
			n.Row.Height=18;
			n.Row.UserData=t;
			return n;
		}
		
		private void FillColumns(Row r, Traversable t)
		{
			Node n = t as Node;

			try
			{
				if(n!=null)
				{
					SetRowColor(r, n.NodeState);
					SetCheckbox(r, n.Selected);
					SetName(r, n.Name);
					SetAddress(r, n.Address);
					SetOnlineState(r, n.OnlineState);
					SetOperationState(r, n.NodeState);

					// The icon is scaled to 16x16 to fit the 18-pixel row height.
					if(n.NodeIcon!=null)
						r.Node.Image=new Bitmap(n.NodeIcon.ToBitmap(), 16, 16);
				}
			}
			catch(Exception e)
			{

				// Exceptions while filling a row are reported to the global error handler with the
				// node instead of being thrown.
				GlobalVariables.PWErrorHandler.Add(n, "PWUpDownload MainForm.FillColumns() threw an exception: " 
					+ Environment.NewLine +e.ToString());
			}
		}

		private void SetRowColor(Row r, NodeState nodeState)
		{
			// StyleNew gives the row its own style, so the colour affects only this row.
			CellStyle cs=r.StyleNew;
			switch (nodeState)
			{
				case NodeState.ACTIVE:
					cs.ForeColor=Color.Blue;
					break;
				case NodeState.ERROR:
					cs.ForeColor=Color.Red;
					break;
				case NodeState.SUCCESS:
					cs.ForeColor=Color.Green;
					break;
				default:
					cs.ForeColor=Color.Black;
					break;
			}
		}

		delegate void RefreshRowGuiInvoker(Node n);

		void RefreshRow(Node n)
		{
			Row r;

			// Called from Manager events that may run on worker threads; BeginInvoke queues the
			// same call on the UI thread and returns without waiting.
			if(this.InvokeRequired)
			{
				RefreshRowGuiInvoker d = new RefreshRowGuiInvoker(this.RefreshRow);
				this.BeginInvoke(d, new object[]{n});
				return;
			}
			// The row is found by the node reference stored in UserData by InsertNode.
			r=GetRowForUserData(this.fgTree, n);
			FillColumns(r, r.UserData as Node);
		}


		delegate void ReselectProtocolGuiInvoker(PWID.IPACTwareProtocol p);

		void ReselectProtocol(PWID.IPACTwareProtocol prot)
		{
			Row r;

			if(this.InvokeRequired)
			{
				ReselectProtocolGuiInvoker d = new ReselectProtocolGuiInvoker(this.ReselectProtocol);
				this.BeginInvoke(d, new object[]{prot});
				return;
			}

			// Set before ticking the cell, because the tick raises fgProtocols_CellChanged
			// synchronously.
			OnGoingReselection=true;
			r=GetRowForUserData(this.fgProtocols, prot);

			r[(int)Columns.SELECTED]=true;

			OnGoingReselection=false;
		}
		
		void SetCheckbox(Row r, bool check)
		{
			r[(int)Columns.SELECTED]=check;
		}

		void SetName(Row r, string name)
		{
			if(name!=null)
				r[(int)Columns.NAME]=name;
		}

		void SetAddress(Row r, string address)
		{
			if(address!=null)
				r[(int)Columns.ADDRESS]=address;
		}

		void SetProtocol(Row r, string prot)
		{

		}

		void SetOnlineState(Row r, PWID.PACTwareEnumNodeOnlineState onlineState)
		{
			// Any state not listed leaves the cell's previous text in place.
			switch (onlineState)
			{
				case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE:
					r[(int)Columns.ONLINESTATE]=this.mStateConnectedOffline;
					break;
				case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE:
					r[(int)Columns.ONLINESTATE]=this.mStateConnectedOnline;
					break;
				case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION:
					r[(int)Columns.ONLINESTATE]=this.mStateNoConnection;
					break;
				case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN:
					r[(int)Columns.ONLINESTATE]=this.mStateUnknown;
					break;
			}
		}

		void SetOperationState(Row r, NodeState nodeState)
		{
			switch (nodeState)
			{
				case NodeState.ACTIVE:
					r[(int)Columns.OPERATIONSTATE]=mOperationState_Active_String;
					break;
				case NodeState.ERROR:
					r[(int)Columns.OPERATIONSTATE]=mOperationState_Error_String;
					break;
				case NodeState.SUCCESS:
					r[(int)Columns.OPERATIONSTATE]=mOperationState_Success_String;
					break;
				// Any other state clears the cell.
				default:
					r[(int)Columns.OPERATIONSTATE]="";
					break;
			}
		}

		private void fgProtocols_Click(object sender, System.EventArgs e)
		{
		
		}
	}
}
