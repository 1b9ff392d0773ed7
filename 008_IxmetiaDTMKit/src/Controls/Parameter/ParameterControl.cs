/*
 * Abstract Windows Forms base for a control that shows and edits the value of one device parameter
 * held in a ParameterDataSet. The constructor reads the ParameterValue, and BuildContent then
 * subscribes to its change events and calls the ConfigControl and ShowContent hooks that
 * subclasses override. Change notifications are marshalled to the UI thread, where the kind of
 * change decides which parts are redrawn. On Enter or on leaving the control, a modified value
 * whose parameter has a hint must be confirmed in a message box, and a cancel restores the value
 * from the parent data set. For auto-refresh parameters, an LED image pair is toggled after each
 * finished cyclical upload, and PrepareToRelease removes the subscriptions again.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;

using Ixmetia.Common;
using Ixmetia.Common.Localization;
using Ixmetia.DTMKit.Controls.BasicControls;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Util;
using Ixmetia.GUILib;
using Ixmetia.IDTMKitRemote.FactoryManager;
using Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.Trace;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Localisation;

namespace Ixmetia.DTMKit.Controls.Parameter
{
	using Parameters = Ixmetia.DTMKit.DeviceDescription.Parameters;
	using Manager = Ixmetia.Common.Localization.Manager;
	using Parameter = Ixmetia.DTMKit.DeviceDescription.Parameter;
	/// <summary>
	/// Subclasses supply the search text and tab-stop rule and override the ShowContent,
	/// ConfigControl, ChangeValueInControl and SetAutoRefreshLED hooks.
	/// </summary>
	[Serializable]
	public abstract class ParameterControl : AbstractControl, Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl.IParameterControl, IGUIView
	{
		#region attributes

		/// <summary>
		/// Container that holds the shared static status image list for this instance.
		/// </summary>
		private IContainer					components					= null;
		private bool						mHasSearchFocus;
		private bool						mIsMyGUIGroupEnabled		= true;
		private bool						mShowGroupIdentifier		= true;
		private bool 						mShowInternalID;
		/// <summary>
		/// Data set being edited; its Parent, when set, supplies the reference value used for
		/// comparison and restore.
		/// </summary>
		protected ParameterDataSet			mEditDataSet;
		private Parameter					mParameter;
		private Kernel						mKernel;
		private Color 						mDefaultBackColor=Color.Empty;
		/// <summary>
		/// Created in BuildContent and cleared in PrepareToRelease; OnParameterChanged invokes it
		/// on the UI thread.
		/// </summary>
		private ParameterValue.ParameterChangedHandler mGUIDelegate=null;
		private OnlineManager				mOnlineManager;
		/// <summary>
		/// Shared by all instances and built once in the static constructor.
		/// </summary>
		private static ImageList			imgListParameterStatus;
		private bool						mConfirmAction=true;
		private OurToolTip					mTooltip;
		private Protector					mProtector=new Protector();
		/// <summary>
		/// Id of the most recently started cyclical upload job, matched against finished
		/// up/download events.
		/// </summary>
		private string						mCyclicalUploadUuid;
		protected IGUI						mIGui;
		/// <summary>
		/// Which LED image is shown next; flipped once per finished cycle.
		/// </summary>
		private bool						mLEDStateOn	=true;
		public ParameterValue				mParameterValue;
		/// <summary>
		/// True only while ShowContent runs because another control changed the same value, so
		/// overrides can tell that case apart.
		/// </summary>
		protected bool						mPartnerControlChanged;
		#endregion
		#region public properties

		public abstract string ParameterSearchText { get; }
		protected OurToolTip Tooltip { get { return mTooltip; } }
		public Kernel Kernel { get { return mKernel; } }

		/// <summary>
		/// Read by UpdateTabStopState after every content refresh.
		/// </summary>
		protected abstract bool TabStopState { get; }

		public bool ConfirmAction
		{
			get { return mConfirmAction; }
			set { mConfirmAction = value; }
		}

		public bool ShowGroupIdentifier
		{
			get { return mShowGroupIdentifier; }
			set
			{
				mShowGroupIdentifier = value;
			}
		}

		public bool ShowInternalId
		{
			set
			{
				mShowInternalID=value;
			}
			get
			{
				return mShowInternalID;
			}
		}

		/// <summary>
		/// Setting this redraws the control without refreshing the text or the validity display.
		/// </summary>
		public bool IsMyGUIGroupEnabled
		{
			set
			{
				mIsMyGUIGroupEnabled=value;
				CallShowContent(false , false);
			}
			get
			{
				return mIsMyGUIGroupEnabled;
			}
		}

		private delegate void ShowContentDelegate(bool changeText , bool changeValidity);

		/// <summary>
		/// When called off the UI thread, the call is re-posted asynchronously with BeginInvoke and
		/// returns before the refresh runs.
		/// </summary>
		private void CallShowContent(bool changeText , bool changeValidity)
		{
			if(InvokeRequired)
			{
				BeginInvoke(new ShowContentDelegate(CallShowContent) , new object[]{changeText , changeValidity});
				return;
			}

			ShowContent(changeText , changeValidity);
			UpdateTabStopState();
		}

		public Parameter Parameter
		{
			get { return mParameter; }
		}


		public ParameterDataSet EditDataSet
		{
			get { return this.mEditDataSet; }
		}

		public ImageList.ImageCollection ImagesParameterStatus
		{
			get
			{
				return imgListParameterStatus.Images;
			}
		}

		public bool HasSearchFocus
		{
			get { return mHasSearchFocus; }
			set { mHasSearchFocus = value; }
		}

		/// <summary>
		/// Highlights the control in gray only when HasSearchFocus was set beforehand.
		/// </summary>
		protected void SetSearchFocus()
		{
			if (mHasSearchFocus)
			{
				BackColor = Color.LightGray;
			}
		}

		/// <summary>
		/// Restores the color captured at construction or in BuildContent, and always clears the
		/// flag.
		/// </summary>
		protected void ReleaseSearchFocus()
		{
			if (mHasSearchFocus)
			{
				BackColor=mDefaultBackColor;
			}

			mHasSearchFocus = false;
		}

		/// <summary>
		/// Enter is handled here only when the message id equals ENTER_KEY_MESSAGE_ID; returning
		/// true marks the key as consumed, and every other key or message goes to the base class.
		/// </summary>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			if (keyData == (Keys.Enter) || keyData == (Keys.Return))
			{
				if (msg.Msg == ENTER_KEY_MESSAGE_ID)
				{
					if (ApplyNewParameterValueDependsOnHintProperty(this))
					{
						if (OnAcceptChangedParameter != null)
						{
							OnAcceptChangedParameter(this);
						}
					}
					else
					{
						RestoreOldParameterValue();
					}
					return true;
				}
			}

			return base.ProcessCmdKey(ref msg, keyData);
		}

		#endregion
		#region constructor / destructor

		/// <summary>
		/// The fields are assigned first because EnableLEDRefreshOnCyclicalUpload reads mParameter
		/// and mKernel, and the default back color is captured only after InitializeComponent has
		/// set up the control.
		/// </summary>
		public ParameterControl(Kernel kernel_, ParameterDataSet editDataSet, Parameter parameter)
		{
			mKernel = kernel_;
			mEditDataSet = editDataSet;
			mParameter = parameter;
			EnableLEDRefreshOnCyclicalUpload();
			InitializeComponent();
			mDefaultBackColor=BackColor;
			this.mParameterValue = mEditDataSet.Read(mParameter);
			mTooltip = new OurToolTip();

			BackColorChanged += new EventHandler(OnBackColorChanged);
			this.LostFocus += new EventHandler(LostFocusEventhandler);
			this.GotFocus += new EventHandler(GotFocusEventhandler);
			Leave+=new EventHandler(OnParameterControl_Leave);
		}



		/// <summary>
		/// Undoes the subscriptions made in the constructor and in BuildContent; the tooltip is
		/// disposed, so SetAutoRefreshLEDTooltip must not run afterwards.
		/// </summary>
		public override void PrepareToRelease()
		{
			mIGui=null;
			if (this.mParameterValue != null)
			{
				this.mParameterValue.ParameterChangedEvent -= new ParameterValue.ParameterChangedHandler(OnParameterChanged);
				this.mParameterValue.PartnerControlChanged -= new ParameterValue.PartnerControlChangedDelegate(OnPartnerControlChanged);
			}
			mGUIDelegate=null;
			BackColorChanged-=new EventHandler(OnBackColorChanged);
		
			this.LostFocus-=new EventHandler(LostFocusEventhandler);
			this.GotFocus-=new EventHandler(GotFocusEventhandler);

			mTooltip.RemoveAll();
			mTooltip.Dispose();
			DisableLEDRefreshOnCyclicalUpload();
		}

		/// <summary>
		/// Compares the display string with the parent data set's value when a parent exists, and
		/// otherwise with this data set's own value; a parent without a value for the parameter
		/// gives false.
		/// </summary>
		protected bool EqualToInstanceValue(string valstr)
		{
			ParameterValue v = null;
			if (mEditDataSet.Parent != null)
			{
				v = mEditDataSet.Parent.Read(mParameter);
				if(v==null)
					return false;
			}
			else
			{
				v = mEditDataSet.Read(mParameter);
			}
			return v.DisplayValue.Equals(valstr);
		}

		#endregion
		#region public methods

		/// <summary>
		/// Call once after construction. Before this call, mGUIDelegate is null and no change
		/// events reach the control; each further call adds another subscription to both events.
		/// </summary>
		public void BuildContent()
		{
			mParameterValue.ParameterChangedEvent += new ParameterValue.ParameterChangedHandler(OnParameterChanged);
			mGUIDelegate = new ParameterValue.ParameterChangedHandler(OnParameterChangedGUIThread);
			mParameterValue.PartnerControlChanged += new ParameterValue.PartnerControlChangedDelegate(OnPartnerControlChanged);
			mDefaultBackColor=this.BackColor;

            ConfigControl();
			ShowContent(true, true);

			UpdateTabStopState();
		}

		protected void RaisePartnerControlChangedEvent()
		{
			mParameterValue.RaisePartnerControlChangedEvent(this);
		}

		/// <summary>
		/// The control that raised the change is skipped because it already shows the new value;
		/// the finally block resets the flag even if ShowContent throws.
		/// </summary>
		private void OnPartnerControlChanged(ParameterControl partnerControl)
		{
			if (this != partnerControl)
			{
				try
				{
					mPartnerControlChanged = true;
					ShowContent(true, true);
				}
				finally
				{
					mPartnerControlChanged = false;
				}
			}
		}

		/// <summary>
		/// isOnline is passed for both of the first two arguments of CheckVisibility, and the
		/// result enables or disables the control through IsMyGUIGroupEnabled.
		/// </summary>
		public void EnableDisableControl(bool isOnline, IAccessRights currentAccessRights, bool checkAccesRights)
		{
			IsMyGUIGroupEnabled = mParameter.CheckVisibility(isOnline, isOnline, currentAccessRights, checkAccesRights);
		}

		#endregion
		#region protected methods

		/// <summary>
		/// Hook for one-time setup in subclasses, called by BuildContent before the first
		/// ShowContent.
		/// </summary>
		protected virtual void ConfigControl()
		{
			;
		}

		/// <summary>
		/// Hook that redraws the control; changeText refreshes the displayed value, and
		/// changeValidity refreshes the validity display.
		/// </summary>
		protected virtual void ShowContent(bool changeText, bool changeValidity)
		{
			;
		}

		#endregion
		#region Component Designer generated code

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// The static image list is removed before the container is disposed, because
			// Container.Dispose disposes its members, and the list is shared by every other
			// instance.
			if (disposing && (components != null))
			{
				components.Remove(imgListParameterStatus);
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.components.Add(imgListParameterStatus);

			this.Name = "ParameterControl";
			this.Size = new System.Drawing.Size(440, 24);
		}
		#endregion

		/// <summary>
		/// Message id that ProcessCmdKey requires, together with the Enter key, before it treats a
		/// message as accepting the value.
		/// </summary>
		public static int ENTER_KEY_MESSAGE_ID=1000;

		/// <summary>
		/// Delegate invoked when a changed parameter value is accepted.
		/// </summary>
		public AcceptChangedParamDelegate OnAcceptChangedParameter;

		public enum ParameterStateIcons
		{
			IconEdit = 0,
			IconInvalid = 1
		}

		/// <summary>
		/// Initialize the image list with it's resources
		/// </summary>
		static void InitializeImageList()
		{
			ResourceManager resources = new ResourceManager(typeof(ParameterControl));

			// Status icons are 16 by 16 pixels.
			imgListParameterStatus = new System.Windows.Forms.ImageList();
			imgListParameterStatus.ImageSize = new System.Drawing.Size(16, 16);
			// The status images' .resx is not in the repository: the list stays empty (blank placeholder).
			imgListParameterStatus.TransparentColor = System.Drawing.Color.Transparent;
		}

		/// <summary>
		/// Static constructor
		/// </summary>
		static ParameterControl()
		{
			// Runs before any instance exists, so InitializeComponent always has a list to add to
			// its container.
			InitializeImageList();
		}


		protected virtual void OnBackColorChanged(object obj , EventArgs args)
		{
			;
		}

		/// <summary>
		/// May be raised off the UI thread. Events that arrive before the window handle exists are
		/// dropped and only appear at the next refresh.
		/// </summary>
		public void OnParameterChanged(ParameterChangedEventArgs e)  //triggered by Parameter object
		{
			if(IsHandleCreated){
				InvokeBugfix.Invoke(this, mGUIDelegate, new object[]{e});
			}
		}

		/// <summary>
		/// Runs on the UI thread inside the protector's using block. The disposed check covers a
		/// call that was queued before the control was disposed.
		/// </summary>
		private void OnParameterChangedGUIThread(ParameterChangedEventArgs e)
		{
			using (mProtector.Protect)
			{
				if (IsDisposed)
					return;

				// A new id per event pairs the logger's start and end entries.
				string eventid=Guid.NewGuid().ToString();

				ParameterChangedEventLogger.EventHandlerStart(eventid , mParameterValue , e);

				// The change kind selects what is redrawn; for example, ValidityChanged gives
				// ShowContent(false, true), so only the validity display changes, and kinds not
				// listed redraw with both flags false.
				switch (e.ChangedElement)
				{
					case ChangeElement.InstanceValueChanged :
					case ChangeElement.UploadValueChanged :
						ShowContent(true, true);
						break;
					case ChangeElement.ValidityChanged :
						ShowContent(false, true);
						break;
					// A change made through a sibling control is passed to the subclass hook
					// instead of a full redraw.
					case ChangeElement.BrotherValueChanged :
						ChangeValueInControl();
						break;
					case ChangeElement.UnitChanged:
					case ChangeElement.GlobalSiblingValueChanged :       
						ShowContent(true, false);
						break;
					case ChangeElement.ValueOfHintParameterChanged:
						ShowContent(true, false);
						break;
					default :
						ShowContent(false, false);
						break;
				}

				ParameterChangedEventLogger.EventHandlerEnd(eventid , mParameterValue , e);


				// Tab-stop state is refreshed after every kind of change.
				UpdateTabStopState();
			}
		}

		/// <summary>
		///	<para>Invoked when a parameter has been changed by another parameter control</para>
		///	<para>This method is to override for custom changes inside the control.</para>
		/// </summary>
		protected virtual void ChangeValueInControl()
		{
			;
		}

		#region Focus handling

		private void GotFocusEventhandler(object sender, EventArgs e)
		{
			SetSearchFocus();
		}

		/// <summary>
		/// Keeps the gray highlight while SpecialControlFunctions.IsFocused still reports this
		/// control as focused.
		/// </summary>
		private void LostFocusEventhandler(object sender, EventArgs e)
		{
			if (!SpecialControlFunctions.IsFocused(this))
			{
				ReleaseSearchFocus();
			}
		}

		#endregion

		/// <summary>
		/// Applies the same hint confirmation as Enter, but an accepted value does not raise
		/// OnAcceptChangedParameter.
		/// </summary>
		private void OnParameterControl_Leave(object sender, EventArgs e)
		{
			if (!ApplyNewParameterValueDependsOnHintProperty(this))
			{
				RestoreOldParameterValue();
			}
		}

		/// <summary>
		/// Returns false only when the value is modified, the parameter label has a non-empty hint,
		/// and the user presses Cancel; the message box is shown only when the first two conditions
		/// hold.
		/// </summary>
		private bool ApplyNewParameterValueDependsOnHintProperty(ParameterControl paramControl)
		{
			bool result = true;
			if (paramControl.mParameterValue.Modified
                && Parameter.Label.Hint != null
                && Parameter.Label.Hint.Value.Length > 0
                && MessageBox.Show(Parameter.Label.Hint.Value, Manager.GetResString(Config.DefaultResource + "MSG_TITLE_PARAMETER_HINT"),
							       MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) == DialogResult.Cancel)
			{
				result = false;
			}

			return result;
		}

		private void RestoreOldParameterValue()
		{
			// Without a parent data set holding the parameter nothing is restored; otherwise the
			// restored value is the one held in the parent data set.
			ParameterValue oldValue = mEditDataSet.Parent != null ? mEditDataSet.Parent.Read(mParameter) : null;
			if (oldValue == null)
				return;
			this.mParameterValue.Modified = false;
			this.mParameterValue.SetValue(oldValue.Value);
		}

		#region Cyclical Upload - LED

		/// <summary>
		/// Auto refresh feature: When CyclicalUpload is working, the corresponding parameter LED blinks.
		/// </summary>
		/// <remarks>
		/// Makes this GUI element listen to the start event of a cyclical upload job
		/// </remarks>
		private void EnableLEDRefreshOnCyclicalUpload()
		{
			// Only auto-refresh parameters listen for cyclical uploads.
			if(mParameter.IsAutoRefresh)
			{
				RegisterForCyclicalUploadEvent();
			}
		}

		/// <summary>
		/// To show the state visually: if auto refresh is on/off
		/// </summary>
		protected void SetAutoRefreshLEDTooltip(Control ledOnControl, Control ledOffControl)
		{
			string msg = Manager.GetResString(Config.DefaultResource + "AUTO_REFRESH_LED_TOOLTIP");

			Tooltip.SetToolTip(ledOnControl, msg);
			Tooltip.SetToolTip(ledOffControl, msg);
		}

		/// <summary>
		/// Registers to the event that indicates that a cyclical upload is starting
		/// </summary>
		private void RegisterForCyclicalUploadEvent()
		{
			// The online manager is kept in a field so that DisableLEDRefreshOnCyclicalUpload can
			// unsubscribe from the same instance.
			Parameters parameters = mKernel.Configuration.Parameters as Parameters;
			mOnlineManager = parameters.OnlineManager;

			if (mOnlineManager != null)
			{
				mOnlineManager.CyclicalUploadStartedEvent += OnCyclicalUploadStartedEventHandler;
			}
		}

		/// <summary>
		/// Each start subscribes to the finished event, and the finished handler removes itself
		/// when the ids match, so one subscription spans each cycle.
		/// </summary>
		private void OnCyclicalUploadStartedEventHandler(string uuid, bool isupload)
		{
			mCyclicalUploadUuid = uuid;
			if (mOnlineManager != null)
			{
				mOnlineManager.UpDownloadFinishedEvent += OnUpDownloadFinishedEventHandler;
			}
		}

		/// <summary>
		/// Trace: with mLEDStateOn true, SetAutoRefreshLED(false, true) shows the off image and the
		/// flag becomes false, so the next matching cycle shows the on image.
		/// </summary>
		private void OnUpDownloadFinishedEventHandler(object sender, UpDownloadFinishedEventArgs e)
		{
			if (mCyclicalUploadUuid == e.Uuid)
			{
				SetAutoRefreshLED(!mLEDStateOn, mLEDStateOn);
				mLEDStateOn = !mLEDStateOn;

				if (mOnlineManager!=null)
				{
					mOnlineManager.UpDownloadFinishedEvent -= OnUpDownloadFinishedEventHandler;
				}
			}
		}

		/// <summary>
		/// Also removes the DTMStateChanged handler that RegisterForOnlineStateChangedEvent may
		/// have added.
		/// </summary>
		private void DisableLEDRefreshOnCyclicalUpload()
		{
			if(mParameter.IsAutoRefresh)
			{
				if (mOnlineManager != null)
				{
					mOnlineManager.CyclicalUploadStartedEvent -= OnCyclicalUploadStartedEventHandler;
				}

				if(mKernel!=null)
				{
					mKernel.DTMStateChanged -= new DTMStateChangedDelegate(OnDTMStateChangedHandler);
				}
			}
		}

		/// <summary>
		/// The resource name is built from the image resource prefix, the state icon name and
		/// ".ico".
		/// </summary>
		private Image GetAutoRefreshIcon(bool isOnIcon)
		{
			if (isOnIcon)
				return Manager.GetResImage(Config.DefaultImageResource + FDTStateIcon.RefreshOn + ".ico", false);

			return Manager.GetResImage(Config.DefaultImageResource + FDTStateIcon.RefreshOff + ".ico", false);
		}
		#endregion

		private void UpdateTabStopState()
		{
			this.TabStop = TabStopState;
		}

		/// <summary>
		/// The current LED phase is shown only when the DTM is online, the parameter is
		/// auto-refresh and the data set holds online data; in every other case both images are
		/// hidden.
		/// </summary>
		private void OnDTMStateChangedHandler(DTMState newState)
		{
			if (newState == DTMState.Online
				&& mParameter.IsAutoRefresh
				&& mEditDataSet.IsOnlineData)
			{
				SetAutoRefreshLED(mLEDStateOn, !mLEDStateOn);
			}
			else
			{
				SetAutoRefreshLED(false, false);
			}
		}

		/// <summary>
		/// Inits both LED images, the on and off image.
		/// </summary>
		protected void InitAutoRefreshImages(PictureBox imageOff, PictureBox imageOn)
		{
			// Both images take the control's back color; the tooltip is attached only when the LED
			// is live.
			imageOff.SizeMode = PictureBoxSizeMode.StretchImage;
			imageOff.BackColor = BackColor;
			imageOff.Image = GetAutoRefreshIcon(false);

			imageOn.SizeMode = PictureBoxSizeMode.StretchImage;
			imageOn.BackColor = BackColor;
			imageOn.Image = GetAutoRefreshIcon(true);

			if (mParameter.IsAutoRefresh && mEditDataSet.IsOnlineData)
			{
				SetAutoRefreshLED(mLEDStateOn, !mLEDStateOn);
				SetAutoRefreshLEDTooltip(imageOn, imageOff);
			}
			else
			{
				SetAutoRefreshLED(false, false);
			}
		}

		protected delegate void AutoRefreshSwitchDelegate(bool onImage, bool offImage);

		/// <summary>
		/// To show the state visually: if auto refresh is on/off
		/// </summary>
		/// <param name='imageOn'>show the ON image</param>
		/// <param name='imageOff'>show the OFF image</param>
		protected virtual void SetAutoRefreshLED(bool imageOn, bool imageOff)
		{
			;
		}

		/// <summary>
		/// Only controls which are processing the parameters can register to the DTM online state changed event.
		/// 
		/// Make this GUI element listen to the DTM onlinemode changed event.
		/// Required for displaying the correct LED state for auto-refresh parameters.
		/// </summary>
		protected void RegisterForOnlineStateChangedEvent()
		{
			if ((mParameter.IsAutoRefresh) && mEditDataSet != null)
			{
				mKernel.DTMStateChanged += OnDTMStateChangedHandler;
			}
		}

		public event ParameterValidEventHandler ParameterValidEvent;
		/// <summary>
		/// Reports the current validity, the parameter's slot address cast to int, and the given
		/// failure text.
		/// </summary>
		protected void RaiseParameterValidEvent(string failureText)
		{
			if (ParameterValidEvent != null)
			{
				ParameterValidEvent(new ParameterValidEventArgs(mParameterValue.Valid , (int)mParameterValue.ParameterRef.SlotAddress , failureText));
			}
		}

		bool Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl.IParameterControl.Valid
		{
			get
			{
				return mParameterValue.Valid;
			}
		}

		bool Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl.IParameterControl.Modified
		{
			get
			{
				return mParameterValue.Modified;
			}
		}

		/// <summary>
		/// Slot address of the parameter, cast to int; it is the same value that
		/// RaiseParameterValidEvent sends.
		/// </summary>
		int Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl.IParameterControl.InternalId
		{
			get
			{
				return (int)mParameterValue.ParameterRef.SlotAddress;
			}
		}

		int Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl.IParameterControl.DeviceIndex
		{
			get
			{
				return (int)mParameterValue.ParameterRef.DeviceAddressIndex;
			}
		}
		#region IGUIView Members

		/// <summary>
		/// Initializes the processing ParameterControl.
		/// </summary>
		/// <param name="iGui">The GUI that is processing this control</param>
		public void Init(IGUI iGui)
		{
			mIGui = iGui;
		}

		#endregion
	}
}
