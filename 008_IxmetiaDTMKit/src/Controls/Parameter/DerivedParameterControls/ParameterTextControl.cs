/*
 * Shows one parameter as a row holding a name label, a text box, a unit label, a status icon and
 * two auto-refresh icons, and writes typed text back to the parameter value. The constructor
 * builds the controls, hands the refresh icons to the base class and registers for online state
 * changes. ConfigControl sets the name text and the read-only flag. ShowContent refreshes the
 * value, enabled state, unit and status icon. Typing runs OnValueTextChanged, which updates the
 * value and then calls ShowContent. The mRecursive flag stops ShowContent's own write to the text
 * box from feeding back into that handler.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.Localisation;

namespace Ixmetia.DTMKit.Controls.Parameter
{
    /// <summary>
    /// Edits a parameter as text: name, value box and unit. A value that does not convert to the
    /// parameter's type is not taken and the box shows the value again.
    /// </summary>
    public class ParameterTextControl : ParameterControl
    {
        public Label lName;
        private Label lUnit;
        public TextBox txtValue;
        public PictureBox picStatusIcon;
        private PictureBox picAutoRefreshOnIcon;
        private PictureBox picAutoRefreshOffIcon;
        private bool mRecursive;

        public ParameterTextControl(Kernel kernel, ParameterDataSet editDataSet, DeviceDescription.Parameter parameter)
            : base(kernel, editDataSet, parameter)
        {
            InitializeComponent();
            InitAutoRefreshImages(picAutoRefreshOffIcon, picAutoRefreshOnIcon);
            RegisterForOnlineStateChangedEvent();
        }

        protected override void ConfigControl()
        {
            string prefix = "";
            // Example: id "P12" with SlotAddress 26 and ShowInternalId gives "P12 (1a)", with any
            // display prefix from the manager put before the id. Without ShowGroupIdentifier the
            // prefix stays empty, and Trim drops the leading space.
            if (this.ShowGroupIdentifier)
            {
                string id = this.Parameter.ID;
                ((DeviceDescription.Parameters)this.Kernel.Configuration.Parameters).Manager.GetDisplayId(ref id);
                prefix = id;
                if (this.ShowInternalId)
                    prefix = prefix + " (" + this.Parameter.SlotAddress.ToString("x") + ")";
            }
            lName.Text = (prefix + " " + this.Parameter.Label.Text.Value).Trim();
            txtValue.ReadOnly = this.Parameter.ReadOnly;
            if (this.Parameter.Label.Help.Value.Length > 0)
                Tooltip.SetToolTip(lName, this.Parameter.Label.Help.Value);
        }

        protected override void ShowContent(bool changeText, bool changeValidity)
        {
            if (mRecursive)
                return;
            // The finally block clears mRecursive even if showing the value or loading the image
            // throws, so the control does not go on ignoring all later typing.
            try
            {
                mRecursive = true;
                if (changeText)
                    txtValue.Text = mParameterValue.DisplayValue;
                // The box is enabled only when the control's GUI group is enabled and
                // IsEditEnabled holds: the parameter is not read-only, the user has the edit
                // rights where they are set, and the dependency condition holds in the edit data
                // set.
                txtValue.Enabled = IsMyGUIGroupEnabled && this.Parameter.IsEditEnabled(this.EditDataSet, this.Kernel.UserInformation.Rights);
                ParameterNumber number = this.Parameter as ParameterNumber;
                // Only a ParameterNumber has a unit. For other types, or when GetUnit returns
                // null, the label is emptied.
                Ixmetia.Common.Localization.Label unit = number == null ? null : number.GetUnit(this.EditDataSet);
                lUnit.Text = unit == null ? "" : unit.Text.Value;
                UpdateStateImage();
            }
            finally
            {
                mRecursive = false;
            }
        }

        private void UpdateStateImage()
        {
            string icon = null;
            if (!mParameterValue.Valid)
                icon = FDTStateIcon.InvalidValue.ToString();
            // Modified is checked after Valid, so a value that is both invalid and changed by the
            // user shows the changed icon.
            if (mParameterValue.Modified)
                icon = FDTStateIcon.ValueIsChangedByUser.ToString();
            picStatusIcon.Image = icon == null ? null : Ixmetia.Common.Localization.Manager.GetResImage(Config.DefaultImageResource + icon + ".ico", false);
            RaiseParameterValidEvent("");
        }

        /// <summary>
        /// Takes the typed text as the new value; text that does not convert marks the value
        /// invalid until it does.
        /// </summary>
        private void OnValueTextChanged(object sender, EventArgs e)
        {
            // Returns when the text already equals the display value, for example right after
            // ShowContent wrote it, and also while a partner control is changing it.
            if (mRecursive || mPartnerControlChanged || txtValue.Text == mParameterValue.DisplayValue)
                return;
            // Modified compares the typed text with the instance value, so typing the original
            // text back clears the changed mark.
            mParameterValue.Modified = !EqualToInstanceValue(txtValue.Text);
            // Check runs only when the text converts. Otherwise Valid is set false directly, and
            // ShowContent(false, true) leaves the typed text in the box.
            if (mParameterValue.SetDisplayValue(txtValue.Text, false))
                mParameterValue.Check();
            else
                mParameterValue.Valid = false;
            ShowContent(false, true);
        }

        protected override void SetAutoRefreshLED(bool imageOn, bool imageOff)
        {
            // Off the control's thread, BeginInvoke posts this same call to the control's thread
            // without waiting for it.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new AutoRefreshSwitchDelegate(SetAutoRefreshLED), new object[] { imageOn, imageOff });
                return;
            }
            picAutoRefreshOnIcon.Visible = imageOn;
            picAutoRefreshOffIcon.Visible = imageOff;
        }

        public override string ParameterSearchText
        {
            // Joins name, current text and unit with spaces, such as "Speed 1500 rpm", so a search
            // can match any of the three.
            get { return string.Format("{0} {1} {2}", lName.Text, txtValue.Text, lUnit.Text); }
        }

        protected override bool TabStopState
        {
            // The control takes tab stops only while its text box is enabled.
            get { return txtValue.Enabled; }
        }

        private void InitializeComponent()
        {
            lName = new Label();
            txtValue = new TextBox();
            lUnit = new Label();
            picStatusIcon = new PictureBox();
            picAutoRefreshOnIcon = new PictureBox();
            picAutoRefreshOffIcon = new PictureBox();
            SuspendLayout();
            lName.Location = new Point(0, 4);
            lName.Size = new Size(200, 20);
            lName.Name = "lName";
            txtValue.Location = new Point(204, 0);
            txtValue.Size = new Size(160, 20);
            txtValue.Name = "txtValue";
            txtValue.TextChanged += OnValueTextChanged;
            lUnit.Location = new Point(368, 4);
            lUnit.Size = new Size(60, 20);
            lUnit.Name = "lUnit";
            picStatusIcon.Location = new Point(432, 2);
            picStatusIcon.Size = new Size(16, 16);
            picStatusIcon.SizeMode = PictureBoxSizeMode.StretchImage;
            picAutoRefreshOnIcon.Location = new Point(452, 2);
            picAutoRefreshOnIcon.Size = new Size(16, 16);
            picAutoRefreshOffIcon.Location = new Point(452, 2);
            picAutoRefreshOffIcon.Size = new Size(16, 16);
            Controls.AddRange(new Control[] { lName, txtValue, lUnit, picStatusIcon, picAutoRefreshOnIcon, picAutoRefreshOffIcon });
            Name = "ParameterTextControl";
            Size = new Size(472, 24);
            ResumeLayout(false);
        }
    }
}
