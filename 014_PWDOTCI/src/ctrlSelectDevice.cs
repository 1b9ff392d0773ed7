/*
 * Lets the user link a TCI device to the selected project node. OnLoad lists every device in the
 * add-in's TPFDescription and, for each one, shows the caption of the first project node whose
 * persistent data holds that device's reference. The reference is kept in the row's Tag. On OK, or
 * on a double-click, btOK_Click clears the first other node that holds the chosen reference. It
 * then writes the device's bus address into the selected node's FDT parameters when a busAddress
 * attribute exists, and stores the reference on the selected node.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using Jigfdt.Fdt100;
using System.Xml;

namespace PWDO_TCI
{
    public class ctrlSelectDevice : PWUtil3.ctrlPWBase
    {
        private System.ComponentModel.IContainer components = null;
        
        /// <summary>
        /// This is the same object as m_PWEvent, seen as a window so that its caption can be set.
        /// </summary>
        private PWID.IPACTwareWindow m_PWWindow = null;
        private PWID.IPACTwareControlEvents m_PWEvent = null;
		/// <summary>
		/// The add-in supplies the device list, the project and the selected node. Initialise sets
		/// it and Unload clears it.
		/// </summary>
		private clsAddin m_Source;

        public ctrlSelectDevice()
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
                // The language helper is released only on disposal, not in
                // IPACTwareControl_Unload.
                m_Language = null;
            }

            base.Dispose(disposing);
        }
        #region "Component Designer generiert den Code" 
        //Das folgende Element ist für den Designer erforderlich
		//Kann mit dem Designer modifiziert werden
		//Modifizieren Sie nichts mit dem Quelltexteditor
		internal System.Windows.Forms.Button btOK;
        /// <summary>
        /// Its DialogResult is Cancel and it has no click handler, so cancelling changes no project
        /// data.
        /// </summary>
        internal System.Windows.Forms.Button btCancel;
        
		//HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
		//Das Bearbeiten ist mit dem Windows Form-Designer möglich.
		//Das Bearbeiten mit dem Code-Editor ist nicht möglich.

		[System.Diagnostics.DebuggerStepThrough()]private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.btOK = new System.Windows.Forms.Button();
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.btCancel = new System.Windows.Forms.Button();
            this.lstData = new PWUtil3.ctrlListView();
            this.ColDevice = new System.Windows.Forms.ColumnHeader();
            this.ColProjectNode = new System.Windows.Forms.ColumnHeader();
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
            this.btOK.Location = new System.Drawing.Point(264, 366);
            this.btOK.Name = "btOK";
            this.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btOK.Size = new System.Drawing.Size(81, 21);
            this.btOK.TabIndex = 27;
            this.btOK.Text = "&OK";
            this.btOK.Click += new System.EventHandler(this.btOK_Click);
            // 
            // btCancel
            // 
            this.btCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btCancel.BackColor = System.Drawing.SystemColors.Control;
            this.btCancel.CausesValidation = false;
            this.btCancel.Cursor = System.Windows.Forms.Cursors.Default;
            this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btCancel.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btCancel.Location = new System.Drawing.Point(358, 366);
            this.btCancel.Name = "btCancel";
            this.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btCancel.Size = new System.Drawing.Size(81, 21);
            this.btCancel.TabIndex = 28;
            this.btCancel.Text = "&Cancel";
            // 
            // lstData
            // 
            this.lstData.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lstData.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ColDevice,
            this.ColProjectNode});
            this.lstData.FullRowSelect = true;
            this.lstData.GridLines = true;
            this.lstData.HideSelection = false;
            this.lstData.Location = new System.Drawing.Point(2, 0);
            this.lstData.MultiSelect = false;
            this.lstData.Name = "lstData";
            this.lstData.Size = new System.Drawing.Size(442, 360);
            this.lstData.TabIndex = 29;
            this.lstData.View = System.Windows.Forms.View.Details;
            this.lstData.DoubleClick += new System.EventHandler(this.lstData_DoubleClick);
            // 
            // ColDevice
            // 
            this.ColDevice.Text = "Device";
            this.ColDevice.Width = 217;
            // 
            // ColProjectNode
            // 
            this.ColProjectNode.Text = "Project";
            this.ColProjectNode.Width = 221;
            // 
            // ctrlSelectDevice
            // 
            this.Controls.Add(this.lstData);
            this.Controls.Add(this.btCancel);
            this.Controls.Add(this.btOK);
            this.Name = "ctrlSelectDevice";
            this.Size = new System.Drawing.Size(446, 392);
            this.ResumeLayout(false);

		}
        private System.Windows.Forms.ToolTip ToolTip;
        /// <summary>
        /// Column 0 shows "subsystem\device", and column 1 shows the linked node's caption. A row
        /// has no second sub-item when no node holds that device.
        /// </summary>
        private PWUtil3.ctrlListView lstData;
        private System.Windows.Forms.ColumnHeader ColDevice;
        private System.Windows.Forms.ColumnHeader ColProjectNode;

        #endregion "Component Designer generiert den Code" 

        #region "Overloaded IPACTwareControl methods" 

        /// <summary>
        /// This literal must stay equal to clsConsts.CCLASSID_CTRL_SELECTDEVICE.
        /// </summary>
        public override string IPACTwareDescriptor_id
        {
            get { return "{0E912FBA-DA4D-4641-A762-8A8AFDC0B426}"; }
        }
 
        /// <summary>
        /// Unlike the device-info control, this control ignores typinfo, because it always works on
        /// the add-in's selected project node.
        /// </summary>
        public override bool IPACTwareControl_Initialise(PWID.IPACTwareControlEvents eventsink, PWID.IPACTwareDescriptor srcobj, PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            bool functionReturnValue = false;
            try
            {
                PWCommon.modDebug.TraceIn();
                base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);

                
                m_PWEvent = eventsink;
                m_PWWindow = (PWID.IPACTwareWindow) eventsink; 
				// A failed cast of the sink or the source is caught below, and the method then
				// returns false.
				m_Source = (clsAddin) srcobj;
                m_Language = new PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, this,null);

                SetLanguage();


                functionReturnValue = true;
                PWCommon.modDebug.TraceOut();
            }
            catch (Exception ex)
            {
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
				// The host is notified before the sink reference is dropped.
				if (m_PWEvent != null)
				{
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
        /// The add-in's LCID wins, and the base value is the fallback before Initialise.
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
                        // This changes the add-in's shared language object, not only this control.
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
        /// Stays null until Initialise runs, so SetLanguage calls made earlier do nothing.
        /// </summary>
        private PWUtil3.clsControlLanguageHelper m_Language = null;


        #region "Language handling" 
        /// <summary>
        /// Refreshes the texts and sets the caption from the "ctrlSelectDevice" entry once a window
        /// is attached.
        /// </summary>
        private void SetLanguage()
        {
            if (m_Language == null) return;
            m_Language.Update();

            if (m_PWWindow != null)
            {
                m_PWWindow.Caption = m_Language.GetString("ctrlSelectDevice", "Select TCI device");
            }
        }
        #endregion "Language handling" 

        protected override void OnLoad(EventArgs e)
        {
            try
            {
                PWCommon.modDebug.TraceIn();
                
                clsTPFDescription objDescription = null;
                int i = 0;
                int j = 0;
                clsTPFDevice objDevice = null;
                ListViewItem objItem = null;
                PWID.IPACTwareProjectNodeCollection objNodes = null;
                PWID.IPACTwareProjectNode objNode = null;
                string strTCI = "";

                // The project node collection is fetched once and then scanned for every device,
                // so the work grows with devices times nodes.
                objNodes = m_Source.PWBO.Project().Collection;

                ParentForm.AcceptButton = btOK;
                ParentForm.CancelButton = btCancel;

                objDescription = m_Source.TPFDescription;

                // The device list is indexed from 0, while the project node collection below is
                // read from 1 to Count.
                for (i = 0; i <= objDescription.DeviceList.Count - 1; i++)
                {
                    objDevice = (clsTPFDevice) objDescription.DeviceList[i];
                    objItem = lstData.Items.Add(objDevice.SubsystemName + "\\" + objDevice.DeviceName);
                    
                    // For example, if nodes 2 and 5 both hold the device's reference, only node
                    // 2's caption is shown, because of the break.
                    for (j = 1; j <= objNodes.Count; j++)
                    {
                        objNode = objNodes.Item(j);
                        strTCI = objNode.GetPersistentData(m_Source);
                        // A node is linked when its persistent data for this add-in is exactly
                        // equal to the device reference.
                        if (strTCI == objDevice.DeviceReference)
                        {
                            objItem.SubItems.Add(objNode.Caption);
                            break;
                        }
                    }
                    // btOK_Click reads the reference back from here, so Tag must hold a string.
                    objItem.Tag = objDevice.DeviceReference;
                }

                PWCommon.modDebug.TraceOut();
            }
            catch(Exception ex)
            {
                PWCommon.modDebug.ShowExeption(ex);
            }
            base.OnLoad(e);
        }

        private void btOK_Click(object sender, EventArgs e)
        {
            try
            {
                PWCommon.modDebug.TraceIn();
                
                // Without a selection nothing is changed, yet btOK still closes the dialog with
                // OK.
                if (lstData.SelectedItems.Count > 0)
                {
                    PWID.IPACTwareProjectNodeCollection objNodes = m_Source.PWBO.Project().Collection;
                    PWID.IPACTwareProjectNode objNode = null;
                    int i = 0;
                    string strTCI = "";
                    string strRef = "";

                    // The reference is the string that OnLoad stored in the row's Tag.
                    strRef = (string) lstData.SelectedItems[0].Tag;
                    // reset if already used
                    for (i = 1; i <= objNodes.Count; i++)
                    {
                        // Clearing happens before the new link is written. If the selected node
                        // already holds strRef, it is cleared and set again, so the result is
                        // unchanged.
                        objNode = objNodes.Item(i);
                        strTCI = objNode.GetPersistentData(m_Source);
                        if (strTCI == strRef)
                        {
                            objNode.SetPersistentData(m_Source, "");
                            // Only the first node holding the reference is cleared, so a device
                            // stays linked to at most one node only when no duplicates existed
                            // before.
                            break;
                        }
                    }

                    // The target is whichever project node the add-in reports as selected when OK
                    // is pressed.
                    objNode = m_Source.PWBO.SelectedProjectNode;
                    IDtmParameter objParameters = objNode.ObjectPointer as IDtmParameter;
                    // Nodes that do not expose IDtmParameter skip the bus-address update, but they
                    // still receive the reference at the end.
                    if (objParameters != null)
                    {
                        string strParameters = objParameters.GetParameters("FDT");
                        PWUtil3.clsXml objXml = new PWUtil3.clsXml();
                        System.Xml.XmlElement objElement = null;
                        clsTPFDescription objDescription = null;
                        clsTPFDevice objDevice = null;

                        objDescription = m_Source.TPFDescription;
                        objDevice = objDescription.GetDeviceByReference(strRef);
                        if (objDevice != null)
                        {
                            objXml.XmlStream = strParameters;
                            // The busAddress attribute is looked for on the first MasterSlaveBus
                            // element under FDT/DtmDevice/BusInformation.
                            objElement = objXml.GetFirstElement("//x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus");
                            if (objElement != null)
                            {
                                // An existing attribute is overwritten, and a missing attribute is
                                // not added, so in that case the parameters are not written back.
                                if (objElement.HasAttribute("busAddress"))
                                {
                                    objElement.Attributes["busAddress"].Value = objDevice.BusAddress;
                                    // The whole edited document is written back as the node's
                                    // "FDT" parameters.
                                    objParameters.SetParameters("FDT", objXml.DocumentElement.OuterXml);
                                }
                            }

                        }

                    }

                    // Runs after the bus-address step, including when the device was not found or
                    // the parameters were not patched.
                    objNode.SetPersistentData(m_Source, strRef);

                }


                PWCommon.modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                // Any failure here, including a missing node or bad XML, is only reported, so
                // changes made before that point stay in place.
                PWCommon.modDebug.ShowExeption(ex);
            }
        }

        /// <summary>
        /// Does the same work as OK and then closes the dialog.
        /// </summary>
        private void lstData_DoubleClick(object sender, EventArgs e)
        {
            try
            {
                PWCommon.modDebug.TraceIn();
                btOK_Click(sender, e);
                // Setting the parent form's DialogResult closes a modal form with OK, just as
                // pressing btOK does.
                ParentForm.DialogResult = System.Windows.Forms.DialogResult.OK;
                    
                PWCommon.modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWCommon.modDebug.ShowExeption(ex);
            }
        }

    }
}
