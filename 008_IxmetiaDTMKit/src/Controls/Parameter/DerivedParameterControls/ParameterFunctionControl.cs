/*
 * Shows a function parameter as a button with a label. ConfigControl attaches the click handler
 * and builds the label text. ShowContent sets the tooltips and enables the button from the group
 * state and the user's rights. A click either runs a linked menu command by name or, after an
 * optional confirmation, marks the value modified and requests parameter IO for the edit data set.
 */
using System;
using System.Windows.Forms;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.XML;

namespace Ixmetia.DTMKit.Controls.Parameter.DerivedParameterControls
{
    public class ParameterFunctionControl : ParameterControl
    {
        #region designerFields

        public Button cmdName;
        public Label lName;

        private Ixmetia.Common.Localization.ResourceManagerSetter resourceManagerSetter1;
        private System.ComponentModel.IContainer components;

        #endregion

        /// <summary>
        /// Set during ShowContent so that a nested ShowContent call returns at once.
        /// </summary>
        private bool mRecursive;
        /// <summary>
        /// The focus handlers go on the button, because focus events arrive on the child control.
        /// </summary>
        public ParameterFunctionControl(Kernel kernel, ParameterDataSet editDataSet, DeviceDescription.Parameter parameter) :
            base(kernel, editDataSet, parameter)
        {

            components = new System.ComponentModel.Container();
            InitializeComponent();

            //Support of FocusSearch services.
            //GotFocus/LostFocus occur when one of the child controls gets the Focus.
            this.cmdName.GotFocus += new System.EventHandler(this.GotFocusEventhandler);
            this.cmdName.LostFocus += new System.EventHandler(this.LostFocusEventhandler);
        }

        private void LostFocusEventhandler(Object sender, EventArgs e)
        {
            this.ReleaseSearchFocus();
        }

        private void GotFocusEventhandler(System.Object sender, System.EventArgs e)
        {
            this.SetSearchFocus();
        }

        /// <summary>
        /// The click handler is attached here, not in the constructor. The label prefix follows the
        /// same rule as the combo control: display id, then the hex slot address when internal ids
        /// are shown.
        /// </summary>
        protected override void ConfigControl()
        {
            this.cmdName.Click += new EventHandler(OnActionStarted);

            string prefix = "";
            if (ShowGroupIdentifier)
            {
                DeviceDescription.Manager manager = ((DeviceDescription.Parameters)this.Kernel.Configuration.Parameters).Manager;
                string ID = this.Parameter.ID;
                manager.GetDisplayId(ref ID);

                prefix = ID;
                if (ShowInternalId)
                {
                    prefix = prefix + " (" + this.Parameter.SlotAddress.ToString("x") + ")";
                }
            }
            this.lName.Text = prefix + " " + this.Parameter.Label.Text.Value;
        }

        /// <summary>
        /// The parameters are not read here; the tooltips are set on both button and label only
        /// when help text is non-empty.
        /// </summary>
        protected override void ShowContent(bool changeText, bool changeValidity)
        {
            if (mRecursive)
            {
                return;
            }

            if (this.Parameter.Label.Help.Value != null && this.Parameter.Label.Help.Value.Length > 0)
            {
                Tooltip.SetToolTip(cmdName, this.Parameter.Label.Help.Value);
                Tooltip.SetToolTip(lName, this.Parameter.Label.Help.Value);
            }

            mRecursive = true;
            // The button works only when the GUI group is enabled and the user has edit rights on
            // this data set.
            cmdName.Enabled = (IsMyGUIGroupEnabled) && (this.Parameter.IsEditEnabled(this.EditDataSet, this.Kernel.UserInformation.Rights));
            cmdName.Show();
            mRecursive = false;
        }

        /// <summary>
        /// Search text is the label alone, or empty when the label does not exist.
        /// </summary>
        public override string ParameterSearchText
        {
            get
            {
                if(this.lName != null)
                {
                    return this.lName.Text;
                }
                return "";
            }
        }

        protected override bool TabStopState
        {
            get
            {
                return this.cmdName.Enabled;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region designerCode

        private void InitializeComponent()
        {
            this.cmdName = new System.Windows.Forms.Button();
            this.lName = new System.Windows.Forms.Label();
            this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
            System.ComponentModel.ComponentResourceManager resources = Ixmetia.Common.Localization.ResourceManagerProvider.GetResourceManager(typeof(ParameterFunctionControl));
            this.SuspendLayout();
            // 
            // cmdName
            // 
            resources.ApplyResources(this.cmdName, "cmdName");
            this.cmdName.Name = "cmdName";
            // 
            // lName
            // 
            resources.ApplyResources(this.lName, "lName");
            this.lName.Name = "lName";
            // 
            // ParameterFunctionControl
            // 
            this.Controls.Add(this.cmdName);
            this.Controls.Add(this.lName);
            this.Name = "ParameterFunctionControl";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        /// <summary>
        /// A linked function id takes precedence: the named command runs and the method returns
        /// without any IO request, whether or not the command succeeded. Without a link, the IO
        /// request is always made unless the user declines the confirmation.
        /// </summary>
        private void OnActionStarted(object sender, System.EventArgs e)
        {
            if(!string.IsNullOrEmpty(this.Parameter.LinkFunctionId))
            {
                bool executionSucceeded = mIGui.MenuManager.ExecuteCommandByName(this.Parameter.LinkFunctionId, null);
                if (!executionSucceeded)
                {
                    // The localized error text is formatted with the function id, which fills its
                    // placeholder.
                    this.Kernel.OnError(string.Format(Ixmetia.Common.Localization.Manager.GetResString(Config.DefaultResource + "ERR_TEXT_SHOW_FUNCTION_VIEW_NOT_EXECUTED"), this.Parameter.LinkFunctionId));
                }
                return;
            }

            // Functions with input parameters skip both the confirmation and the Modified flag and
            // go straight to the IO request.
            if (!this.Parameter.HasFunctionInputParameters)
            {
                if (this.ConfirmAction)
                {
                    string message = Ixmetia.Common.Localization.Manager.GetResString(Config.DefaultResource + "MSG_TEXT_DOWNLOAD_ACTION", new object[] { this.Parameter.Label.Text.Value });
                    string title = Ixmetia.Common.Localization.Manager.GetResString(Config.DefaultResource + "MSG_TITLE_DOWNLOAD_ACTION", new object[] { this.Parameter.Label.Text.Value });

                    ResultMessageEnum result = this.Kernel.OnPactwareDialog(message, title, MessageTypesEnum.messageQuestion, MessageButtonsEnum.buttonsYesNo, MessageDefaultEnum.buttonYes);
                    // Any answer other than Yes cancels the action.
                    if (result != ResultMessageEnum.buttonYes)
                    {
                        return;
                    }
                }
                this.mParameterValue.Modified = true;
            }

            this.Parameter.OnParameterIORequest(this.EditDataSet, false);            
        }
    }
}
