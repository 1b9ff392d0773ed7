/*
 * Shows device-tool state in a WinForms status bar whose seven panels are built once, in the
 * constructor, by CreateStatusBarPanels. After that each state property writes to its own fixed
 * panel: index 2 holds the data source state, 3 the data set state, 4 changes on the device and 5
 * direct mode. Each panel gets text plus an icon, loaded by the resource name
 * Config.DefaultIconResource + FDTStateIcon name + ".ico". Assigning DataSet subscribes to its
 * state changes, and clicking panel 3 shows that data set's validity text.
 */
using System;
using System.Text;
using System.Windows.Forms;
using Ixmetia.Common;
using Ixmetia.Common.Localization;
using Ixmetia.DTMKit.Controls;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Localisation;

namespace Ixmetia.DTMKit.Controls.BasicControls
{
	using Manager = Ixmetia.Common.Localization.Manager;
	/// <summary>
	/// StatusBar widget control
	/// </summary>
	public class FDTStatusBar : StatusBar
	{
		
		/// <summary>
		/// Makes the unsubscribing and panel clearing in Dispose run only once, even when Dispose
		/// is called repeatedly.
		/// </summary>
		private bool mIsAlreadyDisposed;

		private DataSourceState mDataSourceState;

		/// <summary>
		/// Panel 2 gets the enum name split into words, so DataSetLocked becomes " Data Set
		/// Locked", and the icon from GetStateIcon, here ValuesWithPassword. Nothing is drawn while
		/// fewer than three panels exist.
		/// </summary>
		virtual public DataSourceState DataSourceState
		{
			get { return mDataSourceState; }
			set
			{
				mDataSourceState = value;

				//panels have to be definded in CreateStatusBarPanels()
				if (this.Panels != null && this.Panels.Count > 2)
				{
					this.Panels[2].Text = SplitCamelCased(value.ToString());
					
					string rIcon = Config.DefaultIconResource + GetStateIcon(value) + ".ico";
					this.Panels[2].Icon = Manager.GetResIcon(rIcon, false);
				}
			}
		}
		
		private IParameterDataSetBase mDataSet;

		/// <summary>
		/// The handler is detached from the previous data set before it is attached to the new one,
		/// so no data set calls back twice. The current state is then copied, so the panel is
		/// correct at once. A null value only detaches.
		/// </summary>
		public IParameterDataSetBase DataSet
		{
			get { return mDataSet; }
			set
			{
				if (mDataSet != null)
				{
					mDataSet.DataSetStateChangedEvent -= OnDataSetStateChanged;
				}

				if (value != null)
				{
					mDataSet = value;
					mDataSet.DataSetStateChangedEvent += OnDataSetStateChanged;
					DataSetState = mDataSet.DataSetState;
				}
			}
		}

		
		private DataSetState mDataSetState;

		/// <summary>
		/// Panel 3 gets the split state name and an icon from GetDataSetStateIcon. When a data set
		/// is assigned, its ValidityInfo also becomes the panel's tooltip.
		/// </summary>
		public DataSetState DataSetState
		{
			get { return mDataSetState; }
			set
			{
				mDataSetState = value;

				//panels have to be definded in CreateStatusBarPanels()
				if (this.Panels != null && this.Panels.Count > 2)
				{
					this.Panels[3].Text = SplitCamelCased(value.ToString());

					string rIcon = Config.DefaultIconResource + GetDataSetStateIcon(value) + ".ico";
					this.Panels[3].Icon = Manager.GetResIcon(rIcon, false);

					ShowTooltip(mDataSet);
				}
			}
		}

		private void ShowTooltip(IParameterDataSetBase dataSet)
		{
			if(dataSet != null)
			{
				this.Panels[3].ToolTipText = dataSet.ValidityInfo;
			}
		}

		private bool mChangesOnDevice=false;

        /// <summary>
        /// Writes panel 4 with no panel-count check, so the panels from CreateStatusBarPanels must
        /// already exist. False clears the text and loads the None icon.
        /// </summary>
        public bool ChangesOnDevice
		{
			get { return mChangesOnDevice; }
			set
			{
				mChangesOnDevice = value;
				string textValue = "";
				FDTStateIcon fdtStateIcon;
			
				if(value)
				{
					textValue = "Changes On Device";
					fdtStateIcon = FDTStateIcon.StoreValuesToDevice;
				}
				else
				{
					fdtStateIcon = FDTStateIcon.None;
				}
				//panels have to be definded in CreateStatusBarPanels()
				this.Panels[4].Text = textValue;
					
				string rIcon = Config.DefaultIconResource + fdtStateIcon + ".ico";
				this.Panels[4].Icon = Manager.GetResIcon(rIcon, false);
			}
		}

		protected bool mDirectModeActive = false;

        /// <summary>
        /// Relies on panel 5 existing. True shows the DirectMode icon and false shows the None
        /// icon.
        /// </summary>
        virtual public bool DirectModeActive
		{
			get{ return mDirectModeActive; }
			set
			{
				mDirectModeActive = value;
				string textValue = "";
				
				if(value)
				{
					textValue = "Direct Mode Active";
				}

                this.Panels[5].Text = textValue;

				string rIcon = Config.DefaultIconResource + GetStateIcon(value) + ".ico";
				this.Panels[5].Icon = Manager.GetResIcon(rIcon, false);

				
			}
				
		}


		/// <summary>
		/// Constructor
		/// </summary>
		public FDTStatusBar()
		{
			CreateStatusBarPanels();
			this.PanelClick += FDTStatusBar_PanelClick;
		}
		

		/// <summary>
		/// Makes seven panels sized to their contents with a 35 pixel minimum width; the seventh
		/// springs to fill the remaining width. Overrides must keep panels 2 to 5 at these indices,
		/// because the state properties address them by number.
		/// </summary>
		virtual protected void CreateStatusBarPanels()
		{
			int numberStatusBarPanes = 7;

			for (int i = 0; i < numberStatusBarPanes; i++)
			{
                // by default the last panel begins the spring property
				StatusBarPanel statusBarPane = new StatusBarPanel();
				
				if (i == numberStatusBarPanes - 1)
				{
					
					statusBarPane.AutoSize = StatusBarPanelAutoSize.Spring;
				}
				else
				{
					statusBarPane.AutoSize = StatusBarPanelAutoSize.Contents;
                }
				statusBarPane.MinWidth = 35;

				this.Panels.Add(statusBarPane);
			}

			this.ShowPanels = true;
            // Disable SizingGrip, is not neccessary because no menu strip is used and the status bar should stick bottom --> anchor properties set
            // Docking is not an alternativ because grey status bar background gets all the remaining space. Issue with forms with menu strip only.
            this.SizingGrip = false;

		}


		private void FDTStatusBar_PanelClick(object sender, StatusBarPanelClickEventArgs e)
		{
			// Reacts only to panel 3, and only when a data set is assigned and its validity text
			// is not empty.
			if(e.StatusBarPanel == this.Panels[3] && mDataSet != null && mDataSet.ValidityInfo.Length>0)
			{
				string text = mDataSet.ValidityInfo;
				string warning = Manager.GetResString(Config.DefaultResource+"MSG_TITLE_STATUSBAR_INVALIDPARAMETERS");
				MessageBox.Show(this,text, warning); 
			}
		}


		protected override void Dispose(bool disposing)
		{		
			if(!mIsAlreadyDisposed)
			{
				if(mDataSet != null)
				{
					mDataSet.DataSetStateChangedEvent -= OnDataSetStateChanged;
				}

				this.PanelClick -= FDTStatusBar_PanelClick;
				this.Panels.Clear();
		
			}

			mIsAlreadyDisposed = true;
			base.Dispose(disposing);
		}


		/// <summary>
		/// Split CamelCased string
		/// </summary>
		/// <param name="val"></param>
		/// <returns></returns>
		private string SplitCamelCased(String val)
		{
			// Puts a space before every uppercase letter, including the first one when the string
			// is longer than one character. So "DeviceLocked" becomes " Device Locked", while a
			// lone "A" stays "A".
			StringBuilder myString = new StringBuilder("");

			int i = 0;
			foreach (char c in val.ToCharArray())
			{
				if (Char.IsUpper(c))
				{
					if (i > 0 || i < val.Length - 1)
					{
						myString.Append(' ');
					}
				}
				myString.Append(c);
				i += 1;
			}

			return myString.ToString();
		}


		/// <summary>
		/// Data set, locked data set, device and locked device each have their own icon. Any other
		/// state, DataSetDevice included, gets None.
		/// </summary>
		protected FDTStateIcon GetStateIcon(DataSourceState _dataSourceState)
		{
			switch (_dataSourceState)
			{
				case DataSourceState.DataSet:
					return FDTStateIcon.ValuesFromDatabase;
				case DataSourceState.DataSetLocked:
					return FDTStateIcon.ValuesWithPassword;
				case DataSourceState.Device:
					return FDTStateIcon.ValuesFromDevice;
				case DataSourceState.DeviceLocked:
					return FDTStateIcon.ValuesFromDeviceWithPassword;
				case DataSourceState.DataSetDevice:					//not used currently
					return FDTStateIcon.None;
				default:
					return FDTStateIcon.None;
			}
		}

		/// <summary>
		/// Only the two modified states get an icon: changed-by-user for a valid value and
		/// invalid-value for an invalid one.
		/// </summary>
		private FDTStateIcon GetDataSetStateIcon(DataSetState _dataSetState)
		{
			switch (_dataSetState)
			{
				case DataSetState.ValidModified:
					return FDTStateIcon.ValueIsChangedByUser;
				case DataSetState.InvalidModified:
					return FDTStateIcon.InvalidValue;
				default:
					return FDTStateIcon.None;
			}
		}

		private FDTStateIcon GetOnlineDataSetStateIcon(DataSetState _dataSetState)
		{
			switch (_dataSetState)
			{
				case DataSetState.ValidModified:
					return FDTStateIcon.ValueIsChangedByUser;
				case DataSetState.InvalidModified:
					return FDTStateIcon.InvalidValue;
				default:
					return FDTStateIcon.None;
			}
		}

		private FDTStateIcon GetStateIcon(DTMConnectionState _connectionState)
		{
			switch (_connectionState)
			{
				case DTMConnectionState.Connected:
					return FDTStateIcon.Connected;
				case DTMConnectionState.Disconnected:
					return FDTStateIcon.NoConnection;
				default:
					return FDTStateIcon.None;
			}
		}		

		protected FDTStateIcon GetStateIcon(bool _directModeActive)
		{
			if(_directModeActive)
			{
				return FDTStateIcon.DirectMode;
			}
			return FDTStateIcon.None;
		}

		/// <summary>
		/// dataset state changed event handler
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnDataSetStateChanged(object sender, DataSetChangedEventArgs e)
		{
			// The event may be raised off the UI thread. BeginInvoke posts this same handler to
			// the control's thread without waiting, and the second pass sets DataSetState there.
			if (InvokeRequired)
			{
				BeginInvoke(new DataSetStateChangedEventHandler(OnDataSetStateChanged), new object[]{sender, e});
			}
			else
			{
				DataSetState = e.CurrentDataSetState;
			}
		}
	}
}
