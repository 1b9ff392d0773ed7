/*
 * Builds the parameter dialog on top of ParameterUIBase. The base Init chooses the edit data set
 * and the views. This class then adds one navigation tree per visible view, and wires the three
 * dialog buttons and the status bar. The wiring depends on whether the edit data set holds online
 * data and whether navigation is read-only. When online data is closed unsaved, the user is asked
 * whether to keep the edits. ConfigureParameterUIForDTM2 reduces the layout to the navigation tree
 * and panel. The two release methods detach handlers and dispose the navigation control before the
 * base cleanup runs.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Ixmetia.Common;
using Ixmetia.DTMKit.Controls.BasicControls;
using Ixmetia.DTMKit.Controls.Navigation;
using Ixmetia.DTMKit.Controls.Parameter;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Util;
using Ixmetia.DTMKit.XML;

namespace Ixmetia.DTMKit.Controls.DTMActiveX
{
	using Localization = Ixmetia.Common.Localization;
	/// <summary>
	/// Parameter dialog control showing the parameter views of a device.
	/// </summary>
	public class ParameterUI : ParameterUIBase
	{
		/// <summary>
		/// Set on the first Dispose call, so later calls skip disposing the components container
		/// but still reach base.Dispose.
		/// </summary>
		private bool mIsAlreadyDisposed = false;

		/// <summary>
		/// Passed to Navigation.LoadParameters for every visible view. It is assigned in the
		/// constructor, so it is set before Init loads the trees.
		/// </summary>
		protected ParameterControlFactory mFactory;
		private System.Windows.Forms.Panel panelButtons;
		private System.Windows.Forms.Panel panelNavigation;
		private System.Windows.Forms.Panel panelIdentificationArea;
		private Ixmetia.DTMKit.Controls.BasicControls.FDTStatusBar mStatusBar;
		private IdentificationArea IdentificationArea;
		private Panel panelUploadButton;
		private FlowLayoutPanel panelDialogButtons;
		protected System.Windows.Forms.Button cmdUpload;
		protected System.Windows.Forms.Button b1;
		protected System.Windows.Forms.Button b2;
		protected System.Windows.Forms.Button b3;
		protected Ixmetia.DTMKit.Controls.Navigation.NavigationControl Navigation;
		protected System.Windows.Forms.Label lblDefaultComport;
		private Ixmetia.Common.Localization.ResourceManagerSetter resourceManagerSetter1;



		/// <summary>
		/// Navigation control shows the parameter structure.
		/// You can define a tree from left to right.
		/// This property returns the navigation control.
		/// </summary>
		public NavigationControl NavigationControl
		{
			get
			{
				return this.Navigation;
			}
		}

		private int mDeviceContainerID = -1;
		public int DeviceContainerID
		{
			get
			{
				return mDeviceContainerID;
			}
			set
			{
				mDeviceContainerID = value;
			}
		}


		/// <summary>
		/// Initializes a parameter control for the passed presentation object.
		/// </summary>
		/// <param name="po"></param>
		/// <param name="factory"></param>
		public ParameterUI( DTMPO po, ParameterControlFactory factory ) : base(po)
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// full size must be assigned before ConfigureParameterUI is called,
			// because we need the correct size for correct splitter position
			mStatusBar = NewStatusBar();
			// The status bar comes from the virtual NewStatusBar, so a subclass can supply its
			// own. It is docked to the bottom. ResumeLayout(false) defers the layout pass instead
			// of forcing one here.
			this.SuspendLayout();
			mStatusBar.Dock = DockStyle.Bottom;
			this.Controls.Add(mStatusBar);
			this.ResumeLayout(false);
			mFactory = factory ;
		}


		/// <summary>
		/// The order matters. base.Init fills mViews, mParameters, mEditDataSet and mParamFunc,
		/// which every later step reads. The trees must exist before ConfigureParameterUI selects
		/// the first tab's control and reads Navigation.ReadOnly.
		/// </summary>
		public override void Init(DTMBObase bo, int functionId)
		{
			base.Init (bo, functionId);

			LoadParametersFromAllViews();
            ConfigureParameterUI();
			HandleVisibilityOfIdentificationArea();
        }

		private void LoadParametersFromAllViews()
		{
			// Each visible view becomes one tree named after its group. AddTree returns the index
			// that LoadParameters then fills. Hidden views get no tree, so with a hidden view the
			// tree indices run ahead of the view order.
			foreach(Ixmetia.DTMKit.DeviceDescription.ParameterView view in mViews.View.Values)
			{
				if( !view.Visible )
					continue;

				int nAdded = Navigation.AddTree( view.Group.Name );
				Navigation.LoadParameters( nAdded, mBO.Kernel, mParameters.Manager , view , mFactory, mEditDataSet,mPO);
			}
		}

		public bool OnDialogClosing()
		{
			// Starts false, so the base rule in OnDialogClosingInternal decides. A return of false
			// tells the caller to keep the dialog open.
			bool parameterSavedInInstanceDataset = false;
			return OnDialogClosingInternal(ref parameterSavedInInstanceDataset);
		}

		protected virtual bool OnDialogClosingInternal(ref bool parameterSavedInInstanceDataset)
		{
			// Asks only when editing online data without periodic update and nothing is flagged as
			// saved. For example, online data with periodic update returns true at once, and the
			// dialog closes without a question.
			if (mEditDataSet.IsOnlineData && !mParamFunc.PeriodicUpdate && !parameterSavedInInstanceDataset)
				return AskForTransferationEdit2InstanceDataSet();
			return true;
		}

		protected void ConfigureParameterUI()
		{
			// Focuses the first control of the first tab. With zero tabs nothing is selected.
			if (Navigation.NTabs > 0)
				Navigation.Tab(0).Controls[0].Select();

			// Online branch: the upload button is shown and the status bar reports the device as
			// the data source. Embedded controls give the status bar the DTM2 data set cast to
			// ParameterDataSet; otherwise it gets the edit copy.
			if ( mEditDataSet.IsOnlineData)
			{
                cmdUpload.Visible = true;
				mStatusBar.DirectModeActive = true;
				mStatusBar.DataSourceState = DataSourceState.Device;
                if (mPO.IsEmbeddedControl)
				{
					mStatusBar.DataSet = (ParameterDataSet)mPO.DTM2DataSet;
				}
				else
				{
					mStatusBar.DataSet = mEditDataSet;
				}
				mEditDataSet.Check();

				// With periodic update the timer set up by the base uploads cyclically, so the
				// manual upload button is hidden again.
				if  ((mParamFunc != null) && mParamFunc.PeriodicUpdate )
				{
					this.cmdUpload.Visible = false;
				}

				// Read-only: b1 only closes and gets the read-only caption, and b2 and b3 are
				// hidden. The early return keeps the editing handlers from being attached.
				if ( Navigation.ReadOnly )
				{
					b1.Click += new EventHandler(Button2ClickEventHandler);
					b1.Text = Localization.Manager.GetResString(Config.DefaultResource + "LBL_PARAM_UI_BUTTON1_READONLY");
					b2.Visible = b3.Visible = false;
					return;
				}
				// Editable online: b1 downloads and then closes, b2 closes, and b3 checks and
				// downloads without closing.
				b2.Visible = b3.Visible = true;
				b3.Enabled = true;
				b1.Text = Localization.Manager.GetResString(Config.DefaultResource + "LBL_PARAM_UI_BUTTON");
				b1.Click += new EventHandler(Button1OnlineClick);
				b2.Click += new EventHandler(Button2ClickEventHandler);
				b3.Click += new EventHandler(Button3OnlineClick);
			}
			else
			{
				// Offline branch: the status bar reports the data set as the source. The instance
				// data set is checked instead of the edit copy.
				cmdUpload.Visible = false;
				mStatusBar.DirectModeActive = false;
				mStatusBar.DataSourceState = DataSourceState.DataSet;
                if (mPO.IsEmbeddedControl)
                {
					mStatusBar.DataSet = (ParameterDataSet)mPO.DTM2DataSet;
                }
				else
				{
					mStatusBar.DataSet = mParameters.Manager.InstanceDataSet;
				}
				mParameters.Manager.InstanceDataSet.Check();



				if ( Navigation.ReadOnly )
				{
					b1.Click += new EventHandler(Button2ClickEventHandler);
					b1.Text = Localization.Manager.GetResString(Config.DefaultResource + "LBL_PARAM_UI_BUTTON1_READONLY");
					b2.Visible = b3.Visible = false;
					return;
				}
				// Editable offline: b1 saves and closes, b2 closes, and b3 saves without closing.
				b1.Text = Localization.Manager.GetResString(Config.DefaultResource + "LBL_PARAM_UI_BUTTON");
				b1.Click += new EventHandler(Button1Click);
				b2.Click += new EventHandler(Button2ClickEventHandler);
				b3.Click += new EventHandler(Button3Click);
			}
		}


		/// <summary>
		/// Here some adjustments are done in the UI to get hybrid DTM.
		/// </summary>
		protected void ConfigureParameterUIForDTM2()
		{
			this.SuspendLayout();

			// Requires the first tab page to hold a TreeView as its first control; otherwise the
			// cast throws InvalidCastException.
			var mTreeView = (TreeView)Navigation.TabControl.TabPages[0].Controls[0];

			ChangeTreeNodeColor(mTreeView.Nodes);

			//Use the navigation control as basis.
			this.Navigation.SuspendLayout();

			//Remove tabcontrol from navigation control because we don't want to have it
			this.Navigation.TabControl.Visible = false;
			// The tree is moved out of the now hidden tab control into the navigation control
			// itself and docked left.
			mTreeView.Dock = DockStyle.Left;
			mTreeView.BorderStyle = BorderStyle.Fixed3D;

			//Add treeview to navigation control
			this.Navigation.Controls.Add(mTreeView);

			mTreeView.Visible = true;

			this.Navigation.Splitter.BackColor = Control.DefaultBackColor;
			this.Navigation.Splitter.AccessibleDescription = null;
			this.Navigation.Splitter.AccessibleName = null;
			this.Navigation.Splitter.BackgroundImage = null;
			this.Navigation.Splitter.Cursor = Cursors.VSplit;
			this.Navigation.Splitter.Font = null;
			this.Navigation.Splitter.TabStop = false;
			this.Navigation.Splitter.MinSize = 0;
			this.Navigation.Splitter.BorderStyle = BorderStyle.None;
			this.Navigation.Splitter.Width = 4;
			this.Navigation.Panel.BorderStyle = BorderStyle.Fixed3D;

			// Docked controls are laid out from the back of the z-order. This sequence places the
			// tree first, then the splitter, then the panel.
			mTreeView.BringToFront();
			this.Navigation.Splitter.BringToFront();
			this.Navigation.Panel.BringToFront();

			//End adjustments to navigation control
			this.Navigation.ResumeLayout(false);

			// The status bar and the button panel are removed from this control, and the buttons
			// are hidden, so only navigation fills the space.
			this.Controls.Remove(mStatusBar);
			this.Controls.Remove(panelButtons);

			Navigation.Dock = DockStyle.Fill;

			b1.Visible = false;
			b2.Visible = false;
			b3.Visible = false;
			cmdUpload.Visible = false;
			this.ResumeLayout();
			this.Refresh();
		}

		/// <summary>
		/// Walks the nodes depth first, recursing into each node's children, so every node at every
		/// level gets white text.
		/// </summary>
		private void ChangeTreeNodeColor(TreeNodeCollection treeNodeCollection)
		{
			foreach (TreeNode node in treeNodeCollection)
			{
				node.ForeColor = Color.White;
				if (node.Nodes != null)
				{
					ChangeTreeNodeColor(node.Nodes);
				}
			}
		}

		/// <summary>
		/// If no function was found, the designed layout is kept. When the area is wanted, it is
		/// filled from the business object and the kernel Tag (cast to string). panelNavigation is
		/// brought to front so it is laid out after the identification panel. Otherwise the panel
		/// is removed, leaving its space to navigation.
		/// </summary>
		private void HandleVisibilityOfIdentificationArea()
		{
			if (mDTMFunction != null)
			{
				if (mDTMFunction.ShowIdentificationArea)
				{
					this.IdentificationArea.ConfigureIdentificationArea((DTMBO)mBO, (string)mBO.Kernel.Tag);
					this.panelNavigation.BringToFront();
				}
				else
				{
					this.Controls.Remove(this.panelIdentificationArea);
				}
			}
		}

		/// <summary>
		/// Detaches the keyboard, upload and button handlers first. It then releases the navigation
		/// contents and disposes navigation and the status bar. Last, the base unsubscribes from
		/// the kernel and stops the timer. Which button handlers are removed depends on
		/// Navigation.ReadOnly. Removing a delegate that was never attached has no effect in C#.
		/// </summary>
		public override void PrepareToRelease()
		{
			KeyDown -= ParameterUI_KeyDown;

			cmdUpload.Click -= ButtonUploadClick;
            if (Navigation.ReadOnly)
            {
                b1.Click -= Button2ClickEventHandler;
            }
            else
            {
                b1.Click -= new EventHandler(Button1OnlineClick);
                b2.Click -= new EventHandler(Button2ClickEventHandler);
                b3.Click -= new EventHandler(Button3OnlineClick);
            }

            //we need to call prepare for release (to release objects in controls)
            Navigation.PrepareToRelease();

            //and one more ui object release
            Navigation.Dispose();

			if (mStatusBar != null)
			{
				mStatusBar.Dispose();
			}
			
			base.PrepareToRelease();
		}

		/// <summary>
		/// Same sequence as PrepareToRelease, except that the status bar is not disposed here.
		/// </summary>
		public override void PrepareToReleaseDTM2()
		{
			KeyDown -= ParameterUI_KeyDown;
			cmdUpload.Click -= ButtonUploadClick;
			if (Navigation.ReadOnly)
			{
				b1.Click -= Button2ClickEventHandler;
			}
			else
			{
				b1.Click -= new EventHandler(Button1OnlineClick);
				b2.Click -= new EventHandler(Button2ClickEventHandler);
				b3.Click -= new EventHandler(Button3OnlineClick);
			}

			//we need to call prepare for release (to release objects in controls)
			Navigation.PrepareToRelease();

			//and one more ui object release
			Navigation.Dispose();	
			
			base.PrepareToReleaseDTM2();
		}

		private bool AskForTransferationEdit2InstanceDataSet()
		{
			string text = Localization.Manager.GetResString(Config.DefaultResource + "MSG_TEXT_ONLINEDIALOG_SAVE");
			string title = Localization.Manager.GetResString(Config.DefaultResource + "MSG_TITLE_ONLINEDIALOG_SAVE");
			// A Yes/No/Cancel question with Yes as the default.
			ResultMessageEnum result = mBO.Kernel.OnPactwareDialog(text, title, MessageTypesEnum.messageQuestion, MessageButtonsEnum.buttonsYesNoCancel, MessageDefaultEnum.buttonYes);

			// Cancel keeps the dialog open. Yes saves through Navigation.Save(true) and closes. No
			// closes without saving.
			if (result == ResultMessageEnum.buttonCancel)
			{
				return false;
			}

			if (result == ResultMessageEnum.buttonYes)
			{
				Navigation.Save(true);
			}
			return true;
		}

		#region Vom Designer angelegt
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			Ixmetia.DTMKit.FDT.AccessRights accessRights1 = new Ixmetia.DTMKit.FDT.AccessRights();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ParameterUI));
			this.Navigation = new Ixmetia.DTMKit.Controls.Navigation.NavigationControl();
			this.b1 = new System.Windows.Forms.Button();
			this.b2 = new System.Windows.Forms.Button();
			this.b3 = new System.Windows.Forms.Button();
			this.panelButtons = new System.Windows.Forms.Panel();
			this.panelUploadButton = new System.Windows.Forms.Panel();
			this.cmdUpload = new System.Windows.Forms.Button();
			this.panelDialogButtons = new System.Windows.Forms.FlowLayoutPanel();
			this.lblDefaultComport = new System.Windows.Forms.Label();
			this.panelNavigation = new System.Windows.Forms.Panel();
			this.panelIdentificationArea = new System.Windows.Forms.Panel();
			this.IdentificationArea = new Ixmetia.DTMKit.Controls.BasicControls.IdentificationArea();
			this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
			System.ComponentModel.ComponentResourceManager resources2 = Ixmetia.Common.Localization.ResourceManagerProvider.GetResourceManager(typeof(ParameterUI));
			this.panelButtons.SuspendLayout();
			this.panelUploadButton.SuspendLayout();
			this.panelDialogButtons.SuspendLayout();
			this.panelNavigation.SuspendLayout();
			this.panelIdentificationArea.SuspendLayout();
			this.SuspendLayout();
			// 
			// Navigation
			// 
			this.Navigation.AccessRights = accessRights1;
			resources2.ApplyResources(this.Navigation, "Navigation");
			this.Navigation.CheckAccessRights = false;
			this.Navigation.GroupColor = System.Drawing.Color.Gray;
			this.Navigation.GroupFontColor = System.Drawing.Color.Black;
			this.Navigation.Name = "Navigation";
			this.Navigation.ShowGroupIdentifier = true;
			this.Navigation.ShowInternalID = true;
			// 
			// b1
			// 
			resources2.ApplyResources(this.b1, "b1");
			this.b1.Name = "b1";
			// 
			// b2
			// 
			resources2.ApplyResources(this.b2, "b2");
			this.b2.Name = "b2";
			// 
			// b3
			// 
			resources2.ApplyResources(this.b3, "b3");
			this.b3.Name = "b3";
			// 
			// panelButtons
			// 
			this.panelButtons.Controls.Add(this.panelUploadButton);
			this.panelButtons.Controls.Add(this.panelDialogButtons);
			resources2.ApplyResources(this.panelButtons, "panelButtons");
			this.panelButtons.Name = "panelButtons";
			// 
			// panelUploadButton
			// 
			resources2.ApplyResources(this.panelUploadButton, "panelUploadButton");
			this.panelUploadButton.Controls.Add(this.cmdUpload);
			this.panelUploadButton.Name = "panelUploadButton";
			// 
			// cmdUpload
			// 
			resources2.ApplyResources(this.cmdUpload, "cmdUpload");
			this.cmdUpload.Name = "cmdUpload";
			this.cmdUpload.Click += new System.EventHandler(this.ButtonUploadClick);
			// 
			// panelDialogButtons
			// 
			resources2.ApplyResources(this.panelDialogButtons, "panelDialogButtons");
			this.panelDialogButtons.Controls.Add(this.b1);
			this.panelDialogButtons.Controls.Add(this.b3);
			this.panelDialogButtons.Controls.Add(this.b2);
			this.panelDialogButtons.Controls.Add(this.lblDefaultComport);
			this.panelDialogButtons.Name = "panelDialogButtons";
			// 
			// lblDefaultComport
			// 
			resources2.ApplyResources(this.lblDefaultComport, "lblDefaultComport");
			this.lblDefaultComport.Name = "lblDefaultComport";
			// 
			// panelNavigation
			// 
			this.panelNavigation.Controls.Add(this.Navigation);
			resources2.ApplyResources(this.panelNavigation, "panelNavigation");
			this.panelNavigation.Name = "panelNavigation";
			// 
			// panelIdentificationArea
			// 
			this.panelIdentificationArea.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panelIdentificationArea.Controls.Add(this.IdentificationArea);
			resources2.ApplyResources(this.panelIdentificationArea, "panelIdentificationArea");
			this.panelIdentificationArea.Name = "panelIdentificationArea";
			// 
			// IdentificationArea
			// 
			this.IdentificationArea.BackColor = System.Drawing.SystemColors.Control;
			this.IdentificationArea.BackgroundColor = System.Drawing.SystemColors.Control;
			this.IdentificationArea.CompanyIcon = null;
			this.IdentificationArea.DeviceIcon = null;
			resources2.ApplyResources(this.IdentificationArea, "IdentificationArea");
			this.IdentificationArea.LabelDeviceDescription = "Device description";
			this.IdentificationArea.LabelDeviceName = "Device name or type";
			this.IdentificationArea.LabelDeviceSpecificInfo = "Device additional infos";
			this.IdentificationArea.Name = "IdentificationArea";
			//
			// ParameterUI
			//
			this.Controls.Add(this.panelIdentificationArea);
			this.Controls.Add(this.panelNavigation);
			this.Controls.Add(this.panelButtons);
			this.Name = "ParameterUI";
			resources2.ApplyResources(this, "$this");
			this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.ParameterUI_KeyDown);
			this.panelButtons.ResumeLayout(false);
			this.panelButtons.PerformLayout();
			this.panelUploadButton.ResumeLayout(false);
			this.panelUploadButton.PerformLayout();
			this.panelDialogButtons.ResumeLayout(false);
			this.panelDialogButtons.PerformLayout();
			this.panelNavigation.ResumeLayout(false);
			this.panelIdentificationArea.ResumeLayout(false);
			this.ResumeLayout(false);

		}	
		#endregion

		/// <summary>
		/// The flag is set even when disposing is false, so a later Dispose(true) skips the
		/// components container.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if(!mIsAlreadyDisposed)
			{
				if( disposing )
				{
					if(components != null)
					{
						components.Dispose();
					}
				}
			}
			mIsAlreadyDisposed = true;

			base.Dispose( disposing );
		}

		
		/// <summary>
		/// Offline b1: saves through the navigation with false, then asks the presentation object
		/// to close.
		/// </summary>
		protected virtual void Button1Click(object sender, System.EventArgs e)
		{
			Navigation.Save(false);

			mPO.CloseRequest();
		}

		/// <summary>
		/// By this button all parameter changes will be downloaded.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected virtual void Button1OnlineClick(object sender, System.EventArgs e)
		{
			//transfer data to device
			Button3OnlineClick(sender, e);

			//Close form
			mPO.CloseRequest();

		}

		/// <summary>
		/// By this button the parameter dialog will be closed.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected virtual void Button2ClickEventHandler(object sender, System.EventArgs e)
		{
			mPO.CloseRequest();
		}

		/// <summary>
		/// Offline b3: saves without closing.
		/// </summary>
		private void Button3Click(object sender, System.EventArgs e)
		{
			Navigation.Save(false);
		}

		/// <summary>
		/// By this button all parameter changes will be downloaded.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void Button3OnlineClick(object sender, System.EventArgs e)
		{
			// Navigation.Check runs before Download, which sends all view parameters from the edit
			// data set.
			Navigation.Check();
			Download();
		}

		private void ParameterUI_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// Return anywhere in the control clicks b3. Button.PerformClick raises Click only when
			// the button can be selected, so a hidden b3 ignores it.
			if (e.KeyCode == Keys.Return)
				b3.PerformClick();
		}




		/// <summary>
		/// DoUpload runs the upload on a new thread, so the UI thread is not blocked.
		/// </summary>
		protected virtual void ButtonUploadClick(object sender, EventArgs e)
		{
			DoUpload();
		}

		/// <summary>
		/// Virtual hook called from the constructor, before mFactory is assigned.
		/// </summary>
		protected virtual FDTStatusBar NewStatusBar()
		{
			return new FDTStatusBar();
		}
	}
}
