/*
 * Builds a vertical list of parameter editors for one parameter group and keeps their visibility
 * in step with dependency changes. Build walks the group tree depth-first through the three Add
 * overloads. Groups become coloured header labels, visible parameters become controls made by the
 * factory, and each control is stacked into the flow panel with an indent per nesting level. Each
 * parameter control is tagged with its GUIGroup from the shared group map.
 * RefreshDependencyControls later reads that tag to show or hide the control after an edit or
 * after a finished non-cyclic upload or download. Build must run before searching or aligning, and
 * PrepareToRelease tears the list down and detaches from the online manager.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Serialization;

using Ixmetia.DTMKit.Controls.BasicControls;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Controls.Parameter.DerivedParameterControls;
using Ixmetia.DTMKit.Engine;
using DRASATOR.IDTMLib;

using Jigfdt.Fdt100;
using Ixmetia.Common.Localization;

namespace Ixmetia.DTMKit.Controls.Parameter
{
    using Parameters = Ixmetia.DTMKit.DeviceDescription.Parameters;
    using Parameter = Ixmetia.DTMKit.DeviceDescription.Parameter;
    using Manager = Ixmetia.DTMKit.DeviceDescription.Manager;
    using Label = System.Windows.Forms.Label;

    /// <summary>
    /// Also implements IDtm2Component: its init and online-state members do nothing here, and the
    /// DTM2 release is routed to PrepareToRelease.
    /// </summary>
    public class ListControl : AbstractControl, IDtm2Component
    {
        #region Own GUI Elements, that are not inherited from the AbstractControl
        /// <summary>
        /// Holds the group labels and parameter controls in insertion order; each child gets a flow
        /// break, so there is one per row.
        /// </summary>
        private System.Windows.Forms.FlowLayoutPanel Panel;
        private Ixmetia.Common.Localization.ResourceManagerSetter resourceManagerSetter1;
        #endregion

        #region private class members
        /// <summary>
        /// Only the ParameterControl instances, in build order; ParameterSearch is built from this
        /// list, and EnableDisableParameterControls iterates it.
        /// </summary>
        private ArrayList mParameterControls = new ArrayList();
        /// <summary>
        /// Parameter objects at the same positions as their controls in mParameterControls;
        /// ReadOnly and HaveDependencyParameterModified scan this list.
        /// </summary>
        private ArrayList mDisplayedParameters = new ArrayList();
        /// <summary>
        /// Every control placed in the panel, labels included; the last entry feeds the next
        /// control's Y position and tab index, and the count feeds the control's name.
        /// </summary>
        private ArrayList mParameters = new ArrayList();
        private ParameterControlFactory mParameterControlCreator;

        /// <summary>
        /// Maps ParameterGroup to GUIGroup; supplied by the caller and shared, so the parameter
        /// controls registered here are visible to whoever else holds the map.
        /// </summary>
        private Hashtable mAllGUIGroups = new Hashtable();
        private Container components;      // needed for windows designer and abort at the end
        /// <summary>
        /// Set by the first Build, so later calls never add the controls a second time.
        /// </summary>
        private bool mIsAlreadyBuilt = false;
        private bool mIsDirectMode = true;
        private bool mIsDirectDeviceAccess;

        private ParameterDataSet mEditDataSet;
        private ParameterGroup mGroup;
        private Kernel mKernel;
        /// <summary>
        /// Taken from the kernel configuration during the first Build and null until then; the
        /// handler is detached from it on release and on dispose.
        /// </summary>
        private OnlineManager mOnlineManager;

        /// <summary>
        /// Flag, if an redraw is needed after a dependency parameter was changed
        /// </summary>
        private bool mDoRedrawAfterDependencyCheck;
        /// <summary>
        /// Raised with DeviceContainerId when a refresh asks for the tree view to be redrawn.
        /// </summary>
        public RedrawTreeViewDelegate RedrawTreeViewEvent;

        /// <summary>
        /// A width of 520 fits perfactly in a 800x600 screen resolution
        /// </summary>
        private int mDisplayedWidth = 520;
        private Color mGroupColor = Color.Gray;
        private Color mGroupFontColor = Color.Black;
        private bool mShowGroupIdentifier = true;
        private const int SPACE_BETWEEN_CONTROLS = 2;

        private OurToolTip mToolTip;

        private ParameterSearch mParameterSearch;
        #endregion

        #region Public representation of class members

        /// <summary>
        /// Raised for each accepted change from any child control; with no subscriber the change is
        /// not forwarded and no dependency refresh takes place.
        /// </summary>
        public AcceptChangedParamDelegate OnAcceptChangedParameter;


        public FlowLayoutPanel MainPanel
        {
            get { return this.Panel; }
        }
        
        public ParameterSearch ParameterSearch
        {
            get { return this.mParameterSearch; }
        }

        public ArrayList ParameterControls
        {
            get { return this.mParameterControls; }
        }

        public ArrayList DisplayedParameters
        {
            get { return this.mDisplayedParameters; }
        }

        public bool IsDirectMode
        {
            get { return this.mIsDirectMode; }
        }

        public bool IsDirectDeviceAccess
        {
            get { return this.mIsDirectDeviceAccess; }
        }


        public int DisplayedWidth
        {
            get { return this.mDisplayedWidth; }
            set { this.mDisplayedWidth = value; }
        }

        public Color GroupColor
        {
            get { return this.mGroupColor; }
            set { this.mGroupColor = value; }
        }

        public Color GroupFontColor
        {
            get { return this.mGroupFontColor; }
            set { this.mGroupFontColor = value; }
        }

        public bool ShowGroupIdentifier
        {
            get { return this.mShowGroupIdentifier; }
            set { this.mShowGroupIdentifier = value; }
        }

        public bool ShowInternalID
        {
            get { return this.mShowInternalID; }
            set { this.mShowInternalID = value; }
        }

        public bool CheckAccessRights
        {
            get { return this.mCheckAccessRights; }
            set { this.mCheckAccessRights = value; }
        }

        public IAccessRights AccessRights
        {
            get { return this.mAccessRights; }
            set { this.mAccessRights = value; }
        }

        public int DeviceContainerId
        {
            get { return this.mDeviceContainerId; }
            set { this.mDeviceContainerId = value; }
        }

        public ParameterGroup ParameterGroup
        {
            get { return this.mGroup; }
        }

        /// <summary>
        /// True when no displayed parameter is editable under the kernel user's rights for the edit
        /// data set; an empty list also yields true. It uses the kernel user rights, not
        /// AccessRights.
        /// </summary>
        public bool ReadOnly
        {
            get
            {
                foreach (Parameter para in this.DisplayedParameters)
                {

                    if (para.IsEditEnabled(this.mEditDataSet, this.mKernel.UserInformation.Rights))
                    {
                        return false;
                    }
                }

                return true;
            }
            
        }

        private IAccessRights mAccessRights = new AccessRights();
        private int mDeviceContainerId = -1;
        private bool mShowInternalID = false;
        private bool mCheckAccessRights = false;
        #endregion

        /// <summary>
        /// Only stores the data set, kernel, group and group map; nothing is added to the panel
        /// until Build is called.
        /// </summary>
        public ListControl(bool directMode, bool directDeviceAccess, ParameterGroup grp, Kernel kernel, Manager manager, ParameterDataSet editDataSet, ParameterControlFactory parameterControlFactory, Hashtable allGUIGroups)
        {
            Childs = new List<IDtm2Component>();
            this.mIsDirectMode = directMode;
            this.mIsDirectDeviceAccess = directDeviceAccess;
            this.mParameterControlCreator = parameterControlFactory;
            this.InitializeComponent();
                        
            this.mEditDataSet = editDataSet;
            this.mKernel = kernel;
            this.mGroup = grp;
            this.mAllGUIGroups = allGUIGroups;
            mToolTip = new OurToolTip();

            this.Panel.Click += new EventHandler(Panel_Click);
        }

        /// <summary>
        /// The first call fills the panel while hidden, creates the search over the controls in
        /// display order and subscribes to the online manager. Every call with
        /// doRedrawAfterDependencyCheck true turns on dependency redraws permanently and
        /// re-evaluates visibility without redrawing the tree view. The result comes from adding
        /// the root group, which always returns true.
        /// </summary>
        public bool Build(bool doRedrawAfterDependencyCheck)
        {
            bool ret = true;

            if (!this.mIsAlreadyBuilt)
            {
                this.Hide();
                ret = this.Add(mGroup, 0);
                this.mIsAlreadyBuilt = true;
                this.Show();

                ParameterControl[] parameterControls = (ParameterControl[])this.mParameterControls.ToArray(typeof(ParameterControl));
                this.mParameterSearch = new ParameterSearch(parameterControls);

                this.mOnlineManager = ((Parameters)this.mKernel.Configuration.Parameters).OnlineManager;

                if ((this.mOnlineManager != null) && doRedrawAfterDependencyCheck)
                {
                    // Removing before adding keeps a single subscription even if the handler is
                    // already attached.
                    this.mOnlineManager.UpDownloadFinishedEvent -= new OnlineManager.UpDownloadFinishedDelegate(this.UploadDownloadFinishedEventhandler);
                    this.mOnlineManager.UpDownloadFinishedEvent += new OnlineManager.UpDownloadFinishedDelegate(this.UploadDownloadFinishedEventhandler);
                }
            }

            if (doRedrawAfterDependencyCheck)
            {
                this.mDoRedrawAfterDependencyCheck = true;
                this.RefreshDependencyControls(false);
            }

            return ret;
        }


        /// <summary>
        /// Groups with no visible parameter anywhere below them are skipped entirely, including
        /// their header label. Nested groups come after the group's own parameters at one level
        /// deeper, so the panel order is depth-first tree order.
        /// </summary>
        private bool Add(ParameterGroup _grp, int _level)
        {
            if (!this.CheckContent(_grp))
            {
                return true;
            }

            // Create a Group Label if either "_grp.Identifier" or "_grp.Label" exist
            if ((_grp.Label != null) || (_grp.Identifier != null))
            {
                // The header keeps the group in Tag, so its visibility can later be looked up
                // through the GUIGroup map.
                Label lb = new Label();
                if (this.ShowGroupIdentifier && (_grp.Identifier != null))
                {
                    lb.Text = _grp.Identifier.Text.Value;
                }

                // When the identifier is hidden or absent, the text starts with a space, for
                // example " Inputs".
                if (_grp.Label != null)
                {
                    lb.Text = lb.Text + " " + _grp.Label.Text.Value;
                }
                
                lb.BackColor = this.GroupColor;
                lb.ForeColor = this.GroupFontColor;
                
                lb.Tag = _grp;

                if (_grp.Label != null)
                {
                    mToolTip.SetToolTip(lb, _grp.Label.Help.Value);
                }

                this.Add(lb, _level);
            }

            foreach (Parameter p in _grp.Parameters)
            {
                if (this.CheckVisibility(p))
                {
                    this.Add(p, _level, _grp);
                }
            }

            // rekursiven Aufruf ueber die Childs der Gruppe starten:
            foreach (ParameterGroup nestedGrp in _grp.Groups)
            {
                this.Add(nestedGrp, _level + 1);
            }

            return true;
        }


        /// <summary>
        /// When called off the control's thread, it reposts itself through BeginInvoke and returns
        /// at once, so the update runs later on the UI thread.
        /// </summary>
        private void RefreshDependencyControls(bool updateTreeView)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<bool>(RefreshDependencyControls), updateTreeView);
                return;
            }

            // Layout is suspended on both this control and the panel, so the visibility toggles
            // lead to one relayout when layout resumes.
            this.SuspendLayout();
            this.Panel.SuspendLayout();
            
            foreach (Control panelsGroupControl in this.Panel.Controls)
            {
                this.UpdateVisibilityOfControlIfNeeded(panelsGroupControl);
            }

            this.Panel.ResumeLayout(true);
            this.ResumeLayout(true);

            if (updateTreeView)
            {
                this.RefreshTreeView();
            }
        }


        /// <summary>
        /// Handles parameter controls and plain Label headers and ignores other controls; the label
        /// test compares exact types, so a Label subclass would not match.
        /// </summary>
        private void UpdateVisibilityOfControlIfNeeded(Control control)
        {
            ParameterControl parControl = control as ParameterControl;
            if (parControl != null)
            {
                this.UpdateVisibilityOfParameterControlIfNeeded(parControl);
            }
            else if (control.GetType() == typeof(Label))
            {
                this.UpdateVisibilityOfLabelIfNeeded(control);
            }
        }


        private void UpdateVisibilityOfLabelIfNeeded(Control control)
        {
            if (control.GetType() == typeof(Label))
            {
                // Tag holds the ParameterGroup set in Add; a header whose group has no GUIGroup
                // keeps its current visibility.
                ParameterGroup grp = control.Tag as ParameterGroup;
                GUIGroup guiGrp = this.GetGUIGroup(grp);
                if (guiGrp != null)
                {
                    if (guiGrp.CheckGroupVisibility(this.IsDirectDeviceAccess, this.IsDirectMode, this.AccessRights, this.CheckAccessRights))
                    {
                        // Visible is only written when it actually changes.
                        if (!control.Visible)
                        {
                            control.Visible = true;
                        }
                    }
                    else
                    {
                        if (control.Visible)
                        {
                            control.Visible = false;
                        }
                    }
                }
            }
        }


        private void UpdateVisibilityOfParameterControlIfNeeded(ParameterControl parControl)
        {
            // Tag is the GUIGroup set when the control was added; it is null when the group was
            // missing from the shared map, and that case is reported through the kernel without
            // changing visibility.
            GUIGroup parentGuiGroup = parControl.Tag as GUIGroup;
            if (parentGuiGroup != null)
            {
                // Shown only when its GUIGroup is enabled and the parameter is available for the
                // current values in the edit data set.
                if (parentGuiGroup.IsEnabled() && parControl.Parameter.IsAvailable(this.mEditDataSet))
                {
                    parControl.Visible = true;
                }
                else
                {
                    parControl.Visible = false;
                }
            }
            else
            {
                string msg = string.Format("Update Visibility for Parameter: {0} unpossible, because no parent GuiGroup found!", parControl.Parameter.ID);
                this.mKernel.OnError(msg);
            }

        }


        /// <summary>
        /// Passes the online state and the access-right settings to every built parameter control;
        /// null entries are skipped.
        /// </summary>
        public void EnableDisableParameterControls(bool isOnline)
        {
            foreach (ParameterControl ctrl in this.ParameterControls)
            {
                if (ctrl != null)
                {
                    ctrl.EnableDisableControl(isOnline, this.AccessRights, this.CheckAccessRights);
                }
            }
        }

        

        /// <summary>
        /// Check if a parameter is to be displayed in the listbox view.
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        private bool CheckVisibility(Parameter p)
        {
            return p.CheckVisibility(this.IsDirectDeviceAccess, this.IsDirectMode, this.AccessRights, this.CheckAccessRights);
        }


        /// <summary>
        /// Check to see if a group contains any parameters to be displayed in the listbox view. Recursive call!
        /// </summary>
        /// <param name="group"></param>
        /// <returns></returns>
        private bool CheckContent(ParameterGroup group)
        {
            // Stops at the first visible parameter; nested groups are searched recursively only
            // when the group itself has none.
            foreach (Parameter p in group.Parameters)
            {
                if (this.CheckVisibility(p))
                {
                    return true;
                }
            }

            foreach (ParameterGroup grp in group.Groups)
            {
                if (this.CheckContent(grp))
                {
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// This method makes all subordinate controlls of the parameter controll be aligned on the same column position based on the largest width of the labels 
        /// inside the parameter control.
        /// Initial the parameter control will be displayed with different alignment positions of the inside controlls because all parameters have for example different text lenghts!
        /// </summary>
        public void AdjustSubControlsPositionInsideTheParameterControl()
        {
            // Ermitteln mit der groessten Breite der Labels 
            int maxSubControlsLocationX = this.GetParameterControlLargestLabelWidth();

            // Moves every sub-control except the name label right by the offset, for text, combi
            // and function controls only. For example, labels at X 4, a widest label of 120 px and
            // the first status icon at X 100 give 4 + 130 − 100 = 34 px.
            if (maxSubControlsLocationX > 0)
            {
                // Die restlichen SubControls der ParameterControl Controlls an die ermittelte Spalte anpassen
                foreach (Control jitisControl in this.Panel.Controls)
                {
                    // TextControl
                    ParameterTextControl textControl = jitisControl as ParameterTextControl;
                    if (textControl != null)
                    {
                        foreach (Control ctrl in textControl.Controls)
                        { 
                            if (ctrl != textControl.lName)
                            {	
                                // The shift is relative to the current location, so each call
                                // moves the controls by the offset again.
                                ctrl.Location = new Point(ctrl.Location.X + maxSubControlsLocationX, ctrl.Location.Y);
                            }
                        }
                    }

                    // ParameterCombiControl
                    ParameterCombiControl combiControl = jitisControl as ParameterCombiControl;
                    if (combiControl != null)
                    {
                        foreach (Control ctrl in combiControl.Controls)
                        {
                            if (ctrl != combiControl.lName)
                            {
                                ctrl.Location = new Point(ctrl.Location.X + maxSubControlsLocationX, ctrl.Location.Y);
                            }
                        }
                    }

                    // Function Controller
                    ParameterFunctionControl functionControl = jitisControl as ParameterFunctionControl;
                    if (functionControl != null)
                    {
                        foreach (Control ctrl in functionControl.Controls)
                        {
                            if (ctrl != functionControl.lName)
                            {
                                ctrl.Location = new Point(ctrl.Location.X + maxSubControlsLocationX, ctrl.Location.Y);
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Raises the stored maximum name-label width from every text, combi and function control.
        /// Only the first such control supplies the label X and the reference X, which is the
        /// status icon, or the command button for function controls. With none present, the result
        /// is 0 + 10 − 0 = 10.
        /// </summary>
        private int GetParameterControlLargestLabelWidth()
        {
            int labelX = 0;
            int comboStructLeftLocX = 0;
            bool firstControl = false;

            foreach (Control jitisControl in this.Panel.Controls)
            {
                // TextControl
                ParameterTextControl textControl = jitisControl as ParameterTextControl;
                ParameterCombiControl combiControl = jitisControl as ParameterCombiControl;
                ParameterFunctionControl functionControl = jitisControl as ParameterFunctionControl;

                if (textControl != null)
                {
                    this.LabelNameLargestWidth = this.GetLabelNameWidth(textControl.Controls, textControl.lName);

                    if (!firstControl)
                    {
                        labelX = textControl.lName.Location.X;
                        comboStructLeftLocX = textControl.picStatusIcon.Location.X;
                        firstControl = true;
                    }
                }
                else if (combiControl != null)
                {
                    this.LabelNameLargestWidth = this.GetLabelNameWidth(combiControl.Controls, combiControl.lName);

                    if (!firstControl)
                    {
                        labelX = combiControl.lName.Location.X;
                        comboStructLeftLocX = combiControl.picStatusIcon.Location.X;
                        firstControl = true;
                    }
                }
                else if (functionControl != null)
                {
                    this.LabelNameLargestWidth = this.GetLabelNameWidth(functionControl.Controls, functionControl.lName);

                    if (!firstControl)
                    {
                        labelX = functionControl.lName.Location.X;
                        comboStructLeftLocX = functionControl.cmdName.Location.X;
                        firstControl = true;
                    }
                }
            }

            return ((labelX + this.LabelNameLargestWidth) - comboStructLeftLocX);
        }

        /// <summary>
        /// Danger - is a property on a property here and thus some kind of tricky business
        /// </summary>
        private int LabelNameLargestWidth
        {
            get
            {
                // Addiere die Breite der Labels zur Position des Labels, damit alle Felder, 
                // die nach der Label-Breite kommen, z.B. Wert, Control-Typ etc. alle
                // auf gleicher Position anfangen
                return (this.mLabelNameLargestWidth + 10);
            }
            // Only ever grows: smaller widths and the -1 "not found" result are ignored, and the
            // maximum persists across calls.
            set
            {
                if (value > this.mLabelNameLargestWidth)
                {
                    this.mLabelNameLargestWidth = value;
                }
            }
        }

        /// <summary>
        /// Largest name-label width seen so far; it is never reset.
        /// </summary>
        private int mLabelNameLargestWidth = 0;


        /// <summary>
        /// Returns the width of labelToSearch when it is a child of the collection, otherwise -1.
        /// </summary>
        private int GetLabelNameWidth(ControlCollection controlCollection, Label labelToSearch)
        {
            foreach (Control ctrl in controlCollection)
            {
                if (ctrl == labelToSearch)
                {
                    return (ctrl.Width);
                }
                
            }

            return (-1);
        }



        private bool Add(Parameter _p, int _level, ParameterGroup _grp) 
        {
            // Creates the control, registers it with its group's GUIGroup, configures and builds
            // it, then appends it to both parallel lists before placing it in the panel.
            ParameterControl para = this.mParameterControlCreator.CreateParameterControl(_p, this.mEditDataSet, this.mKernel);

            GUIGroup guiGroup = this.GetGUIGroup(_grp);
            if (guiGroup != null)
            {   
                // Add ParameterControl to the gui group structure
                guiGroup.ParameterControls.Add(para);

                // Die Sichtbarkeit der GUIGroup muessen wir anpassen
                guiGroup.AdjustVisibility();
            }

            para.ConfirmAction = true;
            para.ShowGroupIdentifier = this.ShowGroupIdentifier;
            para.ShowInternalId = this.ShowInternalID;
            para.BackColor = this.BackColor;
            // May be null; the visibility update reads it later.
            para.Tag = guiGroup;
            para.BuildContent();

            // add the event handler
            if (para.OnAcceptChangedParameter == null)
            {
                // Only hooked when the factory returns a control with no handler yet; a control
                // that already has subscribers does not report its changes to this list.
                para.OnAcceptChangedParameter += new AcceptChangedParamDelegate(this.OnAcceptChangedParameter_Received);
            }

            this.mParameterControls.Add(para);

            this.mDisplayedParameters.Add(_p);	// Add() is called in order of occurence in XML DOC

            return this.Add(para, _level);
        }


        /// <summary>
        /// Returns null when the group has no entry in the shared map or the entry is not a
        /// GUIGroup.
        /// </summary>
        private GUIGroup GetGUIGroup(ParameterGroup _grp)
        {
            GUIGroup guiGroup = null;

            if (this.mAllGUIGroups.ContainsKey(_grp))
            {
                guiGroup = this.mAllGUIGroups[_grp] as GUIGroup;
            }

            return guiGroup;
        }



        private bool Add(Control _ctrl, int _level)
        {
            this.SuspendLayout();

            // Einruecken nach rechts
            int indentPixels = 8 + (_level * 8); 

            Point nextLocation = new Point(indentPixels, 8);
            Control last = null;

            // The first control starts at Y 8; later ones use the previous control's Y plus this
            // control's height and 2 px spacing.
            if (this.mParameters.Count > 0)
            {
                last = this.mParameters[this.mParameters.Count - 1] as Control;
                nextLocation.Y = last.Location.Y;
                nextLocation.Y += _ctrl.Height + SPACE_BETWEEN_CONTROLS;
            }

            _ctrl.Location = nextLocation;
            _ctrl.Name = "Parameter" + this.mParameters.Count;
            // Width fills DisplayedWidth minus the indent, for example 520 − 24 = 496 at level 2;
            // height is fixed at 24.
            _ctrl.Size = new Size(this.DisplayedWidth - nextLocation.X, 24);
            _ctrl.Margin = new Padding(indentPixels,SPACE_BETWEEN_CONTROLS,0,SPACE_BETWEEN_CONTROLS);
            // Tab order follows insertion order.
            _ctrl.TabIndex = ((last == null) ? 0 : (last.TabIndex + 1));

            // Grows this control's height to reach the bottom of the new control; it never
            // shrinks.
            if (this.Size.Height < _ctrl.Location.Y + _ctrl.Height)
            {
                this.Size = new Size(this.Size.Width,_ctrl.Location.Y + _ctrl.Height);
            }

            // Recorded before the panel insert, so the control counts for later positioning even
            // if the insert throws.
            this.mParameters.Add(_ctrl);

            try
            {
                this.Panel.Controls.Add(_ctrl);
                this.Panel.SetFlowBreak(_ctrl, true);
            }
            catch (Exception)
            {
            }

            this.ResumeLayout(false);

            return (true);
        }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The online manager subscription is removed on both Dispose paths, not only when
            // disposing is true.
            if (this.mOnlineManager != null)
            {
                this.mOnlineManager.UpDownloadFinishedEvent -= new OnlineManager.UpDownloadFinishedDelegate(this.UploadDownloadFinishedEventhandler);
            }

            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }


        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(ListControl));
            this.Panel = new System.Windows.Forms.FlowLayoutPanel();
            this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();

            ComponentResourceManager resourceManager = ResourceManagerProvider.GetResourceManager(typeof(ListControl));
            
            this.SuspendLayout();
            // 
            // Panel
            // 
            resourceManager.ApplyResources(this.Panel, "Panel");
            this.Panel.Name = "Panel";
            // 
            // ListControl
            // 
            this.Controls.Add(this.Panel);
            this.Name = "ListControl";
            resourceManager.ApplyResources(this, "$this");
            this.ResumeLayout(false);
        }
        #endregion


        /// <summary>
        /// Checks for modified dependency parameters before forwarding the change. Then, if
        /// dependency redraws are on, it refreshes visibility and redraws the tree only when one of
        /// them was modified.
        /// </summary>
        private void OnAcceptChangedParameter_Received(ParameterControl pctrl)
        {
            if (this.OnAcceptChangedParameter != null)
            {
                bool refreshTreeview = this.HaveDependencyParameterModified();

                // PULSE an alle aufrufenden Instanzen senden ... bei OFFLINE EIN und ONLINE AUS RECALC
                this.OnAcceptChangedParameter(pctrl);

                if (this.mDoRedrawAfterDependencyCheck)
                {
                    this.RefreshDependencyControls(refreshTreeview);
                }
            }
        }

        /// <summary>
        /// True when any displayed dependency parameter has a modified value in the edit data set;
        /// false when none has or the list is empty.
        /// </summary>
        private bool HaveDependencyParameterModified()
        {
            bool ret = false;
            
            foreach (Parameter param in this.DisplayedParameters)
            {
                if (param.IsDependencyParameter)
                {
                    ParameterValue sValue = this.mEditDataSet.Read(param);

                    if (sValue.Modified)
                    {
                        return true;
                    }
                }
            }

            return ret;
        }

 

        /// <summary>
        /// Cyclic transfers are ignored; any other finished upload or download re-evaluates
        /// visibility and redraws the tree view.
        /// </summary>
        public void UploadDownloadFinishedEventhandler(object sender, UpDownloadFinishedEventArgs e)
        {
            if (!e.IsCyclic)
            {
                this.RefreshDependencyControls(true);
            }
        }


        private void Panel_Click(object sender, EventArgs e)
        {
            this.Panel.Focus();
        }


        /// <summary>
        /// Does nothing without a subscriber.
        /// </summary>
        private void RefreshTreeView()
        {
            if (this.RedrawTreeViewEvent != null)
            {
                this.RedrawTreeViewEvent(this.DeviceContainerId);
            }
        }

        /// <summary>
        /// Detaches the events, empties the panel, clears the GUIGroup control lists from the root
        /// group down, then releases and disposes each parameter control. The lists are then set to
        /// null, so ParameterControls and ParameterSearch are null afterwards. Exceptions are
        /// logged through the kernel rather than thrown.
        /// </summary>
        public override void PrepareToRelease()
        {
            try
            {
                if (this.mOnlineManager != null)
                {
                    this.mOnlineManager.UpDownloadFinishedEvent -= new OnlineManager.UpDownloadFinishedDelegate(this.UploadDownloadFinishedEventhandler);
                }

                this.Panel.Click -= new EventHandler(Panel_Click);
                this.Panel.Controls.Clear();


                if (this.mParameterControls != null)
                {
                    ClearGUIGroupParameterList(GetGUIGroup(mGroup));

                    foreach (ParameterControl pc in this.mParameterControls)
                    {
                        pc.PrepareToRelease();
                        pc.Dispose();
                    }
                    
                    this.mParameterControls.Clear();
                    this.mParameterControls = null;
                }

                this.mParameterSearch = null;

                if (this.mParameters != null)
                {
                    this.mParameters.Clear();
                    this.mParameters = null;
                }

            }
            catch (Exception ex)
            {
                this.mKernel.ErrorLogger.Error("Error in PrepareToRelease of ListControl", ex);
            }
        }


        private void ClearGUIGroupParameterList(GUIGroup _guiGroup)
        {
            // A null group ends the recursive walk; otherwise each group's control list is cleared
            // before its children are visited.
            if (_guiGroup == null)
            {
                return;
            }

            if (_guiGroup.ParameterControls != null && _guiGroup.ParameterControls.Count > 0)
            {
                _guiGroup.ParameterControls.Clear();
            }

            foreach (GUIGroup grp in _guiGroup.GUIGroups)
            {
                ClearGUIGroupParameterList(grp);
            }
        }

        #region IDtm2Component Members

        /// <summary>
        /// Does nothing; the list is set up through the constructor and Build.
        /// </summary>
        public void InitDtm2(IParameterDataSetBase dataSet, DTMBObase bo)
        {
        }


        public void OnlineStateChanged(bool isOnline)
        {
        }


        public void PrepareToReleaseDTM2()
        {
            this.PrepareToRelease();
        }

        /// <summary>
        /// Created empty in the constructor; nothing in this class adds to it.
        /// </summary>
        public List<IDtm2Component> Childs { get; private set; }
        #endregion

    }
}
