/*
 * Shows a read-only summary of one TCI device inside a host window. The host first calls
 * IPACTwareControl_Initialise, which keeps the event sink (also used as the window), the add-in
 * and a device reference taken from typinfo. OnLoad then looks that reference up in the add-in's
 * TPFDescription and copies its subsystem, device, bus address and additional info into the text
 * boxes. Language changes go through the add-in's MainLanguage and then SetLanguage, which
 * refreshes the caption. OnLoad depends on Initialise having set m_Source, and
 * IPACTwareControl_Unload tells the host and drops the references.
 */
using System;
using System.Text;
using System.Windows.Forms;

namespace PWDO_TCI
{
    public class ctrlDeviceInfo : PWUtil3.ctrlPWBase 
    {
        private System.ComponentModel.IContainer components = null;
        
        public ctrlDeviceInfo()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if ((components != null))
                {
                    components.Dispose();
                }
                // The language helper is released only here, not in IPACTwareControl_Unload, so
                // SetLanguage still works after an unload until the control is disposed.
                m_Language = null;
            }

            base.Dispose(disposing);
        }

        #region "Declarations" 
        /// <summary>
        /// Created in IPACTwareControl_Initialise and null before it, which makes SetLanguage a
        /// no-op until then.
        /// </summary>
        private PWUtil3.clsControlLanguageHelper m_Language = null;

        /// <summary>
        /// This is the same object as m_PWEvent, cast to the window interface so the caption can be
        /// set.
        /// </summary>
        private PWID.IPACTwareWindow m_PWWindow = null;
        private PWID.IPACTwareControlEvents m_PWEvent = null;
		private clsAddin m_Source;

        /// <summary>
        /// Holds the device reference that is left after NextString has processed typinfo. OnLoad
        /// uses it as the lookup key, and an unmatched key leaves every field blank.
        /// </summary>
        private string m_DeviceReference = "";

        #endregion "Declarations" 

        #region "Language handling" 
        /// <summary>
        /// Refreshes the helper's texts and, once a window is attached, sets the caption from the
        /// "ctrlDeviceInfo" entry.
        /// </summary>
        private void SetLanguage()
        {
            if (m_Language == null) return;
            m_Language.Update();

            if (m_PWWindow != null)
            {
                m_PWWindow.Caption = m_Language.GetString("ctrlDeviceInfo", "TCI device info");
            }
        }
        #endregion "Language handling" 

        #region "Component Designer generiert den Code" 
        //Das folgende Element ist für den Designer erforderlich
		//Kann mit dem Designer modifiziert werden
		//Modifizieren Sie nichts mit dem Quelltexteditor
		private System.Windows.Forms.Button btOK;
		private System.Windows.Forms.ToolTip ToolTip;
		private System.Windows.Forms.GroupBox frameDevice;
        private System.Windows.Forms.TextBox txtInfo;
        private System.Windows.Forms.Label lblInfo;
        private System.Windows.Forms.Label lblDevice;
        private System.Windows.Forms.Label lblSubsystem;
        private System.Windows.Forms.TextBox txtDevice;
        private System.Windows.Forms.TextBox txtSubsystem;
        private System.Windows.Forms.Label lblBusAddress;

		//HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
		//Das Bearbeiten ist mit dem Windows Form-Designer möglich.
		//Das Bearbeiten mit dem Code-Editor ist nicht möglich.

        private System.Windows.Forms.TextBox txtBusAddress;
		/// <summary>
		/// All four text boxes are read-only and have TabStop off, so the dialog cannot edit device
		/// data and Tab leaves them out.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.btOK = new System.Windows.Forms.Button();
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.frameDevice = new System.Windows.Forms.GroupBox();
            this.lblDevice = new System.Windows.Forms.Label();
            this.txtBusAddress = new System.Windows.Forms.TextBox();
            this.txtInfo = new System.Windows.Forms.TextBox();
            this.lblSubsystem = new System.Windows.Forms.Label();
            this.lblInfo = new System.Windows.Forms.Label();
            this.lblBusAddress = new System.Windows.Forms.Label();
            this.txtDevice = new System.Windows.Forms.TextBox();
            this.txtSubsystem = new System.Windows.Forms.TextBox();
            this.frameDevice.SuspendLayout();
            this.SuspendLayout();
            // 
            // btOK
            // 
            this.btOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btOK.BackColor = System.Drawing.SystemColors.Control;
            this.btOK.CausesValidation = false;
            this.btOK.Cursor = System.Windows.Forms.Cursors.Default;
            this.btOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btOK.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btOK.Location = new System.Drawing.Point(272, 178);
            this.btOK.Name = "btOK";
            this.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btOK.Size = new System.Drawing.Size(81, 21);
            this.btOK.TabIndex = 27;
            this.btOK.Text = "&OK";
            // 
            // frameDevice
            // 
            this.frameDevice.BackColor = System.Drawing.SystemColors.Control;
            this.frameDevice.Controls.Add(this.lblDevice);
            this.frameDevice.Controls.Add(this.txtBusAddress);
            this.frameDevice.Controls.Add(this.txtInfo);
            this.frameDevice.Controls.Add(this.lblSubsystem);
            this.frameDevice.Controls.Add(this.lblInfo);
            this.frameDevice.Controls.Add(this.lblBusAddress);
            this.frameDevice.Controls.Add(this.txtDevice);
            this.frameDevice.Controls.Add(this.txtSubsystem);
            this.frameDevice.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.frameDevice.ForeColor = System.Drawing.SystemColors.ControlText;
            this.frameDevice.Location = new System.Drawing.Point(4, 4);
            this.frameDevice.Name = "frameDevice";
            this.frameDevice.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.frameDevice.Size = new System.Drawing.Size(352, 168);
            this.frameDevice.TabIndex = 29;
            this.frameDevice.TabStop = false;
            this.frameDevice.Text = "TCI Device";
            // 
            // lblDevice
            // 
            this.lblDevice.BackColor = System.Drawing.SystemColors.Control;
            this.lblDevice.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblDevice.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblDevice.Location = new System.Drawing.Point(8, 40);
            this.lblDevice.Name = "lblDevice";
            this.lblDevice.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblDevice.Size = new System.Drawing.Size(88, 17);
            this.lblDevice.TabIndex = 22;
            this.lblDevice.Text = "Device";
            // 
            // txtBusAddress
            // 
            this.txtBusAddress.BackColor = System.Drawing.SystemColors.Control;
            this.txtBusAddress.Location = new System.Drawing.Point(96, 136);
            this.txtBusAddress.Name = "txtBusAddress";
            this.txtBusAddress.ReadOnly = true;
            this.txtBusAddress.Size = new System.Drawing.Size(248, 20);
            this.txtBusAddress.TabIndex = 21;
            this.txtBusAddress.TabStop = false;
            this.txtBusAddress.Text = "";
            // 
            // txtInfo
            // 
            this.txtInfo.AcceptsReturn = true;
            this.txtInfo.AutoSize = false;
            this.txtInfo.BackColor = System.Drawing.SystemColors.Control;
            this.txtInfo.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.txtInfo.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txtInfo.HideSelection = false;
            this.txtInfo.Location = new System.Drawing.Point(96, 64);
            this.txtInfo.MaxLength = 0;
            this.txtInfo.Multiline = true;
            this.txtInfo.Name = "txtInfo";
            this.txtInfo.ReadOnly = true;
            this.txtInfo.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtInfo.Size = new System.Drawing.Size(248, 64);
            this.txtInfo.TabIndex = 18;
            this.txtInfo.TabStop = false;
            this.txtInfo.Text = "";
            // 
            // lblSubsystem
            // 
            this.lblSubsystem.BackColor = System.Drawing.SystemColors.Control;
            this.lblSubsystem.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblSubsystem.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblSubsystem.Location = new System.Drawing.Point(8, 20);
            this.lblSubsystem.Name = "lblSubsystem";
            this.lblSubsystem.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblSubsystem.Size = new System.Drawing.Size(88, 17);
            this.lblSubsystem.TabIndex = 8;
            this.lblSubsystem.Text = "Subsystem";
            // 
            // lblInfo
            // 
            this.lblInfo.BackColor = System.Drawing.SystemColors.Control;
            this.lblInfo.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblInfo.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblInfo.Location = new System.Drawing.Point(8, 72);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblInfo.Size = new System.Drawing.Size(88, 17);
            this.lblInfo.TabIndex = 6;
            this.lblInfo.Text = "Info";
            // 
            // lblBusAddress
            // 
            this.lblBusAddress.BackColor = System.Drawing.SystemColors.Control;
            this.lblBusAddress.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblBusAddress.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblBusAddress.Location = new System.Drawing.Point(8, 136);
            this.lblBusAddress.Name = "lblBusAddress";
            this.lblBusAddress.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblBusAddress.Size = new System.Drawing.Size(88, 16);
            this.lblBusAddress.TabIndex = 5;
            this.lblBusAddress.Text = "BUS Address";
            // 
            // txtDevice
            // 
            this.txtDevice.BackColor = System.Drawing.SystemColors.Control;
            this.txtDevice.Location = new System.Drawing.Point(96, 40);
            this.txtDevice.Name = "txtDevice";
            this.txtDevice.ReadOnly = true;
            this.txtDevice.Size = new System.Drawing.Size(248, 20);
            this.txtDevice.TabIndex = 20;
            this.txtDevice.TabStop = false;
            this.txtDevice.Text = "";
            // 
            // txtSubsystem
            // 
            this.txtSubsystem.BackColor = System.Drawing.SystemColors.Control;
            this.txtSubsystem.Location = new System.Drawing.Point(96, 16);
            this.txtSubsystem.Name = "txtSubsystem";
            this.txtSubsystem.ReadOnly = true;
            this.txtSubsystem.Size = new System.Drawing.Size(248, 20);
            this.txtSubsystem.TabIndex = 19;
            this.txtSubsystem.TabStop = false;
            this.txtSubsystem.Text = "";
            // 
            // ctrlDeviceInfo
            // 
            this.Controls.Add(this.frameDevice);
            this.Controls.Add(this.btOK);
            this.Name = "ctrlDeviceInfo";
            this.Size = new System.Drawing.Size(362, 206);
            this.frameDevice.ResumeLayout(false);
            this.ResumeLayout(false);

		}

        #endregion "Component Designer generiert den Code" 

        #region "Overloaded IPACTwareControl methods" 
        /// <summary>
        /// The host identifies this control by this class id, which is shared through clsConsts.
        /// </summary>
        public override string IPACTwareDescriptor_id
        {
            get { return clsConsts.CCLASSID_CTRL_DEVICEINFO; }
        }

        public override bool IPACTwareControl_Initialise(PWID.IPACTwareControlEvents eventsink, PWID.IPACTwareDescriptor srcobj, PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            bool functionReturnValue = false;
            try
            {
                PWCommon.modDebug.TraceIn();

                string strTemp = "";

                // The base class is initialised before any field here is set, and an exception
                // from it skips all the setup below.
                base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);

                
                m_PWEvent = eventsink;
                // The sink must also implement IPACTwareWindow, and the source object must be a
                // clsAddin. If a cast fails, the catch reports it and the method returns false.
                m_PWWindow = (PWID.IPACTwareWindow) eventsink; 
				m_Source = (clsAddin) srcobj;
                m_Language = new PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, this,null);

                m_DeviceReference = typinfo;

                // NextString receives m_DeviceReference by ref with "|" as the separator, so the
                // key that OnLoad uses is whatever that call leaves behind, not necessarily the
                // raw typinfo.
                PWUtil3.clsStringUtil.NextString(ref m_DeviceReference, "|", ref strTemp, true);

                // This runs last so that the caption can use both the window and the language
                // helper created above.
                SetLanguage();


                functionReturnValue = true;
                PWCommon.modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                // Failures are only reported, and the return value stays false to tell the host
                // that initialisation did not complete.
                PWCommon.modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        public override bool IPACTwareControl_Unload()
        {
            bool functionReturnValue = false;
            try
            {
                PWCommon.modDebug.TraceIn();
				if (m_PWEvent != null)
				{
					// The host is told about the unload before the references are cleared, because
					// the sink is unreachable afterwards.
					m_PWEvent.OnUnload();
				}
                m_PWEvent = null;
				m_PWWindow = null;
				m_Source = null;
				functionReturnValue = true;
                PWCommon.modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWCommon.modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }
        /// <summary>
        /// The add-in's current LCID takes precedence, and the base value is used only before
        /// Initialise or when the add-in has no language object.
        /// </summary>
        public override int IPACTwareControl_Language
        {
            get
            {
                if ((m_Source != null) && (m_Source.MainLanguage != null))
                {
                    return m_Source.MainLanguage.SelectedLCID;
                }
                return base.IPACTwareControl_Language;
            }
            set
            {
                try
                {
					PWCommon.modDebug.TraceIn();
					base.IPACTwareControl_Language = value;

                    if (m_Source != null && m_Source.MainLanguage != null)
                    {
                        // The new LCID is passed on to the add-in's shared language object, so the
                        // change reaches more than this control.
                        m_Source.MainLanguage.SetLanguageLcid(value,false);
                    }
                    SetLanguage();
					PWCommon.modDebug.TraceOut();
                }
                catch (Exception ex)
                {
                    PWCommon.modDebug.ShowExeption(ex);
                }

            }
        }
        #endregion "Overloaded IPACTwareControl methods" 


        /// <summary>
        /// Reads the device for m_DeviceReference when the control is first shown.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            try
            {
                PWCommon.modDebug.TraceIn();

                clsTPFDescription objDescription = null;
                clsTPFDevice objDevice = null;

                // Both Enter and Escape trigger btOK, whose DialogResult is OK, so every way of
                // closing reports OK.
                ParentForm.AcceptButton = btOK;
                ParentForm.CancelButton = btOK;

                objDescription = m_Source.TPFDescription;

                objDevice = objDescription.GetDeviceByReference(m_DeviceReference);
                // When the reference is unknown the text boxes stay empty and no error is shown.
                if (objDevice != null)
                {
                    txtSubsystem.Text = objDevice.SubsystemName;
                    txtDevice.Text = objDevice.DeviceName;
                    txtBusAddress.Text = objDevice.BusAddress;
                    txtInfo.Text = objDevice.AdditionalInfo;
                }

                PWCommon.modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWCommon.modDebug.ShowExeption(ex);
            }
            // The base handler runs even when the lookup above threw, so normal load processing
            // still happens.
            base.OnLoad(e);
        }
    }
}
