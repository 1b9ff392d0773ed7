/*
 * Shows one enumerated parameter as a row with its name, a drop-down list of entry labels, a unit,
 * a status icon and auto-refresh indicators. ConfigControl fills the list from the parameter's
 * available enum keys and subscribes to enum changes. mEnumKeysAvailable holds those keys in the
 * same order as the combo items, so an item index maps back to a key. ShowContent and
 * SelectComboBoxEntry push the parameter value into the selection, while OnEnumValueChanged writes
 * a user's selection back as a display value and sets the modified flag. The mRecursive flag, and
 * unhooking SelectedValueChanged during a refill, keep selection changes made by the code from
 * being taken as user edits.
 */
using System;
using System.Windows.Forms;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.Trace;
using Ixmetia.DTMKit.Util;
using Ixmetia.DTMKit.Localisation;

namespace Ixmetia.DTMKit.Controls.Parameter.DerivedParameterControls
{
    public class ParameterCombiControl : ParameterControl
    {
        #region designerFields

        public PictureBox picStatusIcon;
        private Label lUnit;
        public Label lName;
        private System.ComponentModel.IContainer components;
        private PictureBox picAutoRefreshOnIcon;
        private PictureBox picAutoRefreshOffIcon;
        private ComboBox cbValue;

        #endregion

        /// <summary>
        /// Set while ShowContent runs, so a nested ShowContent call returns at once and
        /// OnEnumValueChanged ignores the selection changes made during the refresh.
        /// </summary>
        private bool mRecursive;

        /// <summary>
        /// Keys in the same order as the combo box items, so item i stands for
        /// mEnumKeysAvailable[i]; it starts empty and is replaced only when a refill finds a
        /// different key set.
        /// </summary>
        private long[] mEnumKeysAvailable = new long[0];
        /// <summary>
        /// Creates the designer controls and the auto-refresh icons, and registers for online state
        /// changes; PrepareToRelease removes the focus handlers attached here.
        /// </summary>
        public ParameterCombiControl(Kernel kernel, ParameterDataSet editDataSet, DeviceDescription.Parameter parameter)
            : base(kernel, editDataSet, parameter)
        {

            components = new System.ComponentModel.Container();
            InitializeComponent();
            InitAutoRefreshImages(picAutoRefreshOffIcon, picAutoRefreshOnIcon);
            RegisterForOnlineStateChangedEvent();

            // GotFocus/LostFocus occur when one of the child controls gets the Focus.
            cbValue.GotFocus += new EventHandler(GotFocusEventhandler);
            cbValue.LostFocus += new EventHandler(LostFocusEventhandler);
        }

        /// <summary>
        /// Called after construction to bind the control to its parameter; the ParameterEnumChanged
        /// subscription made here is removed in PrepareToRelease.
        /// </summary>
        protected override void ConfigControl()
        {
            FillComboBoxWithEnumValues();
            this.Parameter.ParameterEnumChanged += ParameterEnumChangedEventhandler;

            // Read-only parameters start with the drop-down hidden and disabled.
            cbValue.Visible = cbValue.Enabled = !this.Parameter.ReadOnly;

            lUnit.Text = "";

            picStatusIcon.SizeMode = PictureBoxSizeMode.StretchImage;
            picStatusIcon.BackColor = this.BackColor;

            string prefix = "";
            // The label gets the display id, plus the slot address in hex when internal ids are
            // shown; for example, id "P1" and slot 26 give "P1 (1a) " before the label text.
            // Without group identifiers the prefix is empty, so the text starts with a space.
            if (this.ShowGroupIdentifier)
            {
                DeviceDescription.Manager manager = ((DeviceDescription.Parameters)this.Kernel.Configuration.Parameters).Manager;
                string ID = this.Parameter.ID;
                manager.GetDisplayId(ref ID);

                prefix = ID;
                if (this.ShowInternalId)
                {
                    prefix = prefix + " (" + this.Parameter.SlotAddress.ToString("x") + ")";
                }
            }
            this.lName.Text = prefix + " " + this.Parameter.Label.Text.Value;

            // The name tooltip is set only when the parameter has non-empty help text.
            if(this.mParameterValue.ParameterRef.Label.Help.Value != null && this.mParameterValue.ParameterRef.Label.Help.Value.Length > 0)
            {
                Tooltip.SetToolTip(lName, this.mParameterValue.ParameterRef.Label.Help.Value);
            }
        }

        /// <summary>
        /// Runs when the parameter's set of enum entries changes: the list is rebuilt first, so
        /// validity is checked and the icon redrawn against the new keys.
        /// </summary>
        public void ParameterEnumChangedEventhandler(Object sender,
            ParameterEnumChangedEventArgs e)
        {
            FillComboBoxWithEnumValues();
            this.mParameterValue.Check();  // Force reevaluation of parameter validity
            UpdateStateImage();
        }

        /// <summary>
        /// May be called from any thread. Off the UI thread it posts itself with BeginInvoke and
        /// returns before the list is refilled. The change handler is detached for the whole
        /// rebuild, so clearing and reselecting items writes nothing back to the parameter. The
        /// finally block reattaches it, even after an error.
        /// </summary>
        private void FillComboBoxWithEnumValues()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new MethodInvoker(FillComboBoxWithEnumValues));
                return;
            }
            try
            {
                // Removing a handler that is not attached does nothing, so the first call is
                // harmless.
                this.cbValue.SelectedValueChanged -= this.OnEnumValueChanged;

                // Keys without a label get no entry, so they are left out of the keys the entries stand for.
                long[] availableKeys = System.Array.FindAll(this.Parameter.Enum.GetAvailableKeys(this.EditDataSet), key => this.Parameter.Enum[key] != null);

                // The list is rebuilt only when the filtered key set differs, so an unchanged set
                // keeps its items and current selection.
                if (!Ixmetia.DTMKit.Util.Array.IsArrayContentEqual(this.mEnumKeysAvailable,
                    availableKeys))
                {
                    this.cbValue.Items.Clear();
                    this.mEnumKeysAvailable = availableKeys;

                    cbValue.BeginUpdate();

                    // Items are added in key order, keeping item indexes aligned with
                    // mEnumKeysAvailable.
                    foreach (long entryKey in mEnumKeysAvailable)
                    {
                        cbValue.Items.Add(this.Parameter.Enum[entryKey].Text.Value);
                    }
                    cbValue.EndUpdate();

                    SelectComboBoxEntry( cbValue );
                }
            }
            catch (Exception e)
            {
                // Errors are logged and not rethrown; the finally block still reattaches the
                // change handler.
                KitLogger.GetErrorLogger().Error("Error during filling a ComboBox with enumvalues!", e);
            }
            finally 
            {
                this.cbValue.SelectedValueChanged += this.OnEnumValueChanged;
            }
        }

        private void LostFocusEventhandler(Object sender, EventArgs e)
        {
            this.ReleaseSearchFocus();
        }

        private void GotFocusEventhandler(object sender, System.EventArgs e)
        {
            this.SetSearchFocus();
        }

        /// <summary>
        /// Keeps the three icon boxes' background in step with the control's own color.
        /// </summary>
        protected override void OnBackColorChanged(object obj, EventArgs args)
        {
            this.picStatusIcon.BackColor = this.BackColor;
            this.picAutoRefreshOffIcon.BackColor = this.BackColor;
            this.picAutoRefreshOnIcon.BackColor = this.BackColor;
        }

        /// <summary>
        /// changeValidity is not read here; the state icon and enabled state are refreshed on every
        /// call, but the selection is re-synced only when changeText is true.
        /// </summary>
        protected override void ShowContent(bool changeText, bool changeValidity)
        {
            if (mRecursive)
            {
                return;
            }

            try
            {
                mRecursive = true;

                UpdateStateImage();

                if (changeText)
                {
                    SelectComboBoxEntry(cbValue);
                }

                // Editing needs both the enclosing GUI group to be enabled and edit rights for the
                // current user on this data set.
                this.cbValue.Enabled = (IsMyGUIGroupEnabled) && (this.Parameter.IsEditEnabled(this.EditDataSet, this.Kernel.UserInformation.Rights));

                // A unit is shown only for number parameters; for any other parameter lUnit keeps
                // the empty text set in ConfigControl.
                Ixmetia.DTMKit.DeviceDescription.ParameterNumber paraNum = this.Parameter as Ixmetia.DTMKit.DeviceDescription.ParameterNumber;
                if (paraNum != null)
                {
                    Ixmetia.Common.Localization.Label unit = paraNum.GetUnit(this.EditDataSet);
                    this.lUnit.Text = (unit == null) ? "" : unit.Text.Value;
                    if (unit != null && unit.Help.Value != null && unit.Help.Value.Length > 0)
                    {
                        Tooltip.SetToolTip(lUnit, unit.Help.Value);
                    }
                }

                this.cbValue.Show();
            }
            finally
            {
                mRecursive = false;
            }
        }

        /// <summary>
        /// The steps run in order and the last image set wins. Unmodified and valid gives no icon.
        /// Unmodified and invalid gives the invalid icon. Modified gives the changed icon, which
        /// replaces the invalid icon when the value is also invalid. The valid event is raised on
        /// every call.
        /// </summary>
        private void UpdateStateImage()
        {
            if(!this.mParameterValue.Modified)
            {
                this.picStatusIcon.Image = null;
            }

            
            if (!this.mParameterValue.Valid)
            {
                string iconPath = Config.DefaultImageResource + FDTStateIcon.InvalidValue + ".ico";

                picStatusIcon.Image = Ixmetia.Common.Localization.Manager.GetResImage(iconPath, false);
            }

            RaiseParameterValidEvent("");

            if (this.mParameterValue.Modified)
            {
                string iconPath = Config.DefaultImageResource + FDTStateIcon.ValueIsChangedByUser + ".ico";
                picStatusIcon.Image = Ixmetia.Common.Localization.Manager.GetResImage(iconPath, false);
            }
        }

        /// <summary>
        /// May be called from any thread; off the UI thread the call is posted with both flags.
        /// Each flag sets one icon's visibility on its own.
        /// </summary>
        protected override void SetAutoRefreshLED(bool imageOn, bool imageOff)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new AutoRefreshSwitchDelegate(SetAutoRefreshLED), new object[] { imageOn, imageOff });
                return;
            }
            picAutoRefreshOnIcon.Visible = imageOn;
            picAutoRefreshOffIcon.Visible = imageOff;
        }

        /// <summary>
        /// Joins name, shown item text and unit with single spaces; a null control counts as an
        /// empty part, but its space is kept.
        /// </summary>
        public override string ParameterSearchText
        {
            get
            {
                var paraName = lName == null ? "" : lName.Text;
                var cmbValue = cbValue == null ? "" : cbValue.Text;
                var unit = lUnit == null ? "" : lUnit.Text;
                return string.Format("{0} {1} {2}", paraName, cmbValue, unit);
            }
        }

        /// <summary>
        /// Tab stops follow whether the drop-down is enabled.
        /// </summary>
        protected override bool TabStopState
        {
            get
            {
                return this.cbValue.Enabled;
            }
        }

        /// <summary>
        /// Detaches every handler this class attached, so the control can be released while its
        /// parameter lives on.
        /// </summary>
        public override void PrepareToRelease()
        {
            cbValue.SelectedValueChanged -= new EventHandler(OnEnumValueChanged);
            cbValue.GotFocus -= new EventHandler(GotFocusEventhandler);
            cbValue.LostFocus -= new EventHandler(LostFocusEventhandler);

            if (this.Parameter != null)
                this.Parameter.ParameterEnumChanged -= new Ixmetia.DTMKit.DeviceDescription.ParameterEnumChangedHandler(this.ParameterEnumChangedEventhandler);

            base.PrepareToRelease();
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

        /// <summary>
        /// Converts the value to a long and selects the item at the same index as that key; for
        /// example, keys {0, 2, 5} and value 5 select index 2. With no matching key the selection
        /// is cleared. If the conversion throws, the error is logged and the selection is left as
        /// it was.
        /// </summary>
        protected virtual void SelectComboBoxEntry(ComboBox comboBox)
        {
            try
            {
                
                long entryToSelect = Convert.ToInt64(this.mParameterValue.Value);

                int counter = 0;
                foreach (long enumKey in mEnumKeysAvailable)
                {
                    if (enumKey == entryToSelect)
                    {
                        comboBox.SelectedIndex = counter;

                        return;
                    }
                    counter++;
                }

                // no match found, deselect
                comboBox.SelectedItem = null;
            }
            catch (Exception e)
            {
                KitLogger.GetErrorLogger().Error("Error during selecting a ComboBox value!", e);
            }
        }

        /// <summary>
        /// False when nothing is selected; otherwise the item's label text is compared with the
        /// instance value.
        /// </summary>
        protected virtual bool IsEqualToInstanceValue(ComboBox comboBox)
        {
            return comboBox.SelectedItem != null && this.EqualToInstanceValue(comboBox.SelectedItem.ToString());
        }

        /// <summary>
        /// Re-selects the entry for the current value, then runs the change handler as if the user
        /// had picked it, so Modified and the display value are updated.
        /// </summary>
        protected override void ChangeValueInControl()
        {
            this.SelectComboBoxEntry(this.cbValue);
            this.OnEnumValueChanged(this.cbValue, System.EventArgs.Empty);
        }

        /// <summary>
        /// While the list is dropped down, Enter goes to the combo box to confirm the pick.
        /// Otherwise the message is rewritten to ENTER_KEY_MESSAGE_ID, passed to the base, and
        /// reported as handled whatever the base returns.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            switch (keyData)
            {
                // don't intercept Enter key if combo box is open for selection
                case Keys.Return:
                    if (this.cbValue.DroppedDown)
                    {
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                    else
                    {
                        msg.Msg = ENTER_KEY_MESSAGE_ID;
                        base.ProcessCmdKey(ref msg, keyData);

                        return true;
                    }
                default:
                    return base.ProcessCmdKey(ref msg, keyData);
            }
        }

        #region designerCode

        private void InitializeComponent()
        {
            this.picStatusIcon = new System.Windows.Forms.PictureBox();
            this.lUnit = new System.Windows.Forms.Label();
            this.lName = new System.Windows.Forms.Label();
            this.picAutoRefreshOnIcon = new System.Windows.Forms.PictureBox();
            this.picAutoRefreshOffIcon = new System.Windows.Forms.PictureBox();
            this.cbValue = new System.Windows.Forms.ComboBox();
            ((System.ComponentModel.ISupportInitialize)(this.picStatusIcon)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAutoRefreshOnIcon)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAutoRefreshOffIcon)).BeginInit();
            this.SuspendLayout();
            // 
            // picStatusIcon
            // 
            this.picStatusIcon.BackColor = System.Drawing.SystemColors.Control;
            this.picStatusIcon.Location = new System.Drawing.Point(204, 3);
            this.picStatusIcon.Name = "picStatusIcon";
            this.picStatusIcon.Size = new System.Drawing.Size(16, 16);
            this.picStatusIcon.TabIndex = 8;
            this.picStatusIcon.TabStop = false;
            // 
            // lUnit
            // 
            this.lUnit.AutoSize = true;
            this.lUnit.Location = new System.Drawing.Point(376, 5);
            this.lUnit.Name = "lUnit";
            this.lUnit.Size = new System.Drawing.Size(26, 13);
            this.lUnit.TabIndex = 6;
            this.lUnit.Text = "Unit";
            // 
            // lName
            // 
            this.lName.AutoSize = true;
            this.lName.Location = new System.Drawing.Point(8, 5);
            this.lName.Name = "lName";
            this.lName.Size = new System.Drawing.Size(35, 13);
            this.lName.TabIndex = 5;
            this.lName.Text = "label1";
            // 
            // picAutoRefreshOnIcon
            // 
            this.picAutoRefreshOnIcon.BackColor = System.Drawing.SystemColors.Control;
            this.picAutoRefreshOnIcon.Location = new System.Drawing.Point(446, 3);
            this.picAutoRefreshOnIcon.Name = "picAutoRefreshOnIcon";
            this.picAutoRefreshOnIcon.Size = new System.Drawing.Size(24, 16);
            this.picAutoRefreshOnIcon.TabIndex = 9;
            this.picAutoRefreshOnIcon.TabStop = false;
            // 
            // picAutoRefreshOffIcon
            // 
            this.picAutoRefreshOffIcon.BackColor = System.Drawing.SystemColors.Control;
            this.picAutoRefreshOffIcon.Location = new System.Drawing.Point(446, 3);
            this.picAutoRefreshOffIcon.Name = "picAutoRefreshOffIcon";
            this.picAutoRefreshOffIcon.Size = new System.Drawing.Size(24, 16);
            this.picAutoRefreshOffIcon.TabIndex = 10;
            this.picAutoRefreshOffIcon.TabStop = false;
            // 
            // cbValue
            // 
            this.cbValue.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbValue.Location = new System.Drawing.Point(228, 2);
            this.cbValue.Name = "cbValue";
            this.cbValue.Size = new System.Drawing.Size(140, 21);
            this.cbValue.TabIndex = 7;
            // 
            // ParameterCombiControl
            // 
            this.Controls.Add(this.cbValue);
            this.Controls.Add(this.picAutoRefreshOffIcon);
            this.Controls.Add(this.picAutoRefreshOnIcon);
            this.Controls.Add(this.picStatusIcon);
            this.Controls.Add(this.lUnit);
            this.Controls.Add(this.lName);
            this.Name = "ParameterCombiControl";
            this.Size = new System.Drawing.Size(470, 24);
            ((System.ComponentModel.ISupportInitialize)(this.picStatusIcon)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAutoRefreshOnIcon)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAutoRefreshOffIcon)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        /// <summary>
        /// Ignores changes during ShowContent or while mPartnerControlChanged is set. The item's
        /// label, not its key, is passed to SetDisplayValue, and Modified is cleared when that
        /// label matches the instance value. With nothing selected, the label passed is null.
        /// </summary>
        private void OnEnumValueChanged(object sender, EventArgs e)
        {
            if ((mRecursive == false) && (mPartnerControlChanged == false))
            {
                string entryToSave = cbValue.SelectedItem as string;

                if (IsEqualToInstanceValue(cbValue))
                {
                    this.mParameterValue.Modified = false;
                }
                else
                {
                    this.mParameterValue.Modified = true;
                }
                this.mParameterValue.SetDisplayValue(entryToSave, false);
            }
        }
    }
}
