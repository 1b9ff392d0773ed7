/*
 * Builds a tree-navigated parameter editor. LoadParameters walks a parameter group hierarchy
 * recursively and, for each visible group, creates a GUIGroup, a ParameterPage and a Node in the
 * TreeView of a tab made by AddTree. Selecting a node shows that page's view in Panel through
 * Activate. Each Node keeps every loaded child in Childs, and its displayed Nodes are rebuilt from
 * that list whenever a page raises its redraw event. The edit data set, the page collections and
 * the group map are shared by loading, saving, enabling and PrepareToRelease, which unhooks
 * handlers and hands the edit data set back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections;
using System.Windows.Forms;
using Ixmetia.Common.Localization;

using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.Controls;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Controls.Parameter;


namespace Ixmetia.DTMKit.Controls.Navigation
{
    using Manager = Ixmetia.DTMKit.DeviceDescription.Manager;
    public class NavigationControl : AbstractControl, IParameterView, IDtm2Component
    {
        public List<IDtm2Component> Childs { get; } = new List<IDtm2Component>();
        private bool mShowGroupIdentifier = true;
        /// <summary>
        /// Copied into each page's view only while pages are loaded, where it also decides whether
        /// node text is prefixed with the group identifier, so setting it after LoadParameters
        /// leaves existing pages and nodes unchanged.
        /// </summary>
        public bool ShowGroupIdentifier
        {
            set
            {
                mShowGroupIdentifier = value;
            }
            get
            {
                return mShowGroupIdentifier;
            }
        }

        private bool mShowInternalID = true;
        /// <summary>
        /// Like ShowGroupIdentifier, this is read only when pages are created.
        /// </summary>
        public bool ShowInternalID
        {
            set
            {
                mShowInternalID = value;
            }
            get
            {
                return mShowInternalID;
            }
        }

        private bool mCheckAccessRights;

        /// <summary>
        /// Passed to each page at load time and to every visibility check when the tree is rebuilt.
        /// </summary>
        public bool CheckAccessRights
        {
            set
            {
                mCheckAccessRights = value;
            }
            get
            {
                return mCheckAccessRights;
            }
        }

        /// <summary>
        /// Used both to drop invisible groups while loading and to check node visibility later.
        /// </summary>
        private Ixmetia.DTMKit.DeviceDescription.IAccessRights mAccessRights = new Ixmetia.DTMKit.FDT.AccessRights();
        public IAccessRights AccessRights
        {
            set
            {
                mAccessRights = value;
            }
            get
            {
                return mAccessRights;
            }
        }

        /// <summary>
        /// Applied to page views at load time only.
        /// </summary>
        private System.Drawing.Color mGroupColor = System.Drawing.Color.Gray;
        public System.Drawing.Color GroupColor
        {
            set
            {
                mGroupColor = value;
            }
            get
            {
                return mGroupColor;
            }
        }

        /// <summary>
        /// Signature used to re-post Selected onto the control's UI thread with BeginInvoke.
        /// </summary>
        public delegate void AfterSelectedDelegateEventHandler(object sender, TreeViewEventArgs e);

        /// <summary>
        /// These four are set by the public LoadParameters before any page is built, because the
        /// recursive loader and the pages depend on them.
        /// </summary>
        private Kernel mKernel;
        private Manager mManager;
        private ParameterDataSet mEditDataSet;
        private ParameterDataSet mInstanceDataSet;

        ParameterPage mSelectedPage;
        /// <summary>
        /// The tree that the root node was added to; OnUpdateTreeViewNodesVisibility saves and
        /// restores its selection.
        /// </summary>
        TreeView mTreeViewOfCurrentTabPage = null;
        /// <summary>
        /// Root of the loaded hierarchy; it stays null when the top group is not visible.
        /// </summary>
        Node mTreeViewNode = null;


        System.Drawing.Color mGroupFontColor = System.Drawing.Color.Black;
        public System.Drawing.Color GroupFontColor
        {
            get
            {
                return mGroupFontColor;
            }
            set
            {
                mGroupFontColor = value;
            }
        }

        /// <summary>
        /// Top-level pages keyed by group name; SortedList.Add throws if the same name is added
        /// twice.
        /// </summary>
        SortedList mPages = new SortedList();

        /// <summary>
        /// Pages of nested groups, which have no key.
        /// </summary>
        ArrayList mInnerPages = new ArrayList();

        DTMPO mPO;

        /// <summary>
        /// Taken from the DTMPO during loading; it chooses the page flags, the save target and the
        /// release path.
        /// </summary>
        bool mIsEmbeddedControl;

        /// <summary>
        /// Maps each ParameterGroup to its GUIGroup; it is also handed to every page. Hashtable.Add
        /// throws if one group object is loaded twice.
        /// </summary>
        Hashtable mAllGUIGroups = new Hashtable();

        public NavigationControl()
        {
            InitializeComponent();
        }

        public ParameterPage SelectedPage
        {
            get
            {
                return mSelectedPage;
            }
        }

        /// <summary>
        /// Activate the page, bring its GroupControl to the front
        /// </summary>
        /// <param name="p">Page to activate.</param>
        public void Activate(Page p)
        {
            // Activating the page that is already shown does nothing, so repeated selection of one
            // node does not rebuild its view.
            if (mSelectedPage != (p as ParameterPage))
            {
                mSelectedPage = p as ParameterPage;

                Ixmetia.DTMKit.Controls.Parameter.ListControl ctrl = (p.View as Ixmetia.DTMKit.Controls.Parameter.ListControl);

                // Layout is suspended across the rebuild and swap so the panel lays out once with
                // the new view.
                Panel.SuspendLayout();

                //draw only visible controls
                ctrl.Build(true);

                // The panel holds only the active page's view.
                Panel.Controls.Clear();
                Panel.Controls.Add(p.View);

                // In embedded mode the enable state of every page, not just this one, is reapplied
                // on each page switch.
                if (mIsEmbeddedControl)
                {
                    EnableDisableParameterControls(mEditDataSet.IsOnlineData);
                }
                Panel.ResumeLayout(true);

                // !! order is important
                ctrl.AdjustSubControlsPositionInsideTheParameterControl();
                // Subscribing only while the delegate is null keeps repeated activations from
                // adding the same handler again.
                if ((p as ParameterPage).OnAcceptChangedParameter==null)
                {
                    (p as ParameterPage).OnAcceptChangedParameter +=
                        new AcceptChangedParamDelegate(OnAcceptChangedParameter_Received);
                }
            }
        }

        public bool Check()
        {
            return mEditDataSet.Check();
        }

        /// <summary>
        /// Releases the top-level and inner pages. Then, for each group whose dependency names a
        /// parameter, it removes the group's handler from that parameter's change event.
        /// </summary>
        public override void PrepareToRelease()
        {
            foreach (Page p in mPages.Values)
            {
                p.PrepareToRelease();
            }
            foreach (Page p in mInnerPages)
            {
                p.PrepareToRelease();
            }

            foreach (ParameterGroup grp in mAllGUIGroups.Keys)
            {
                GUIGroup guiGrp = mAllGUIGroups[grp] as GUIGroup;
                if (grp.Dependency.DependencyOnParameter != null)
                {
                    mEditDataSet.Read(grp.Dependency.DependencyOnParameter).ParameterChangedEvent -= 
                    new ParameterValue.ParameterChangedHandler(guiGrp.OnGroupDependencyParameterChanged);
                }
                guiGrp.ParameterControls.Clear();
            }
            mAllGUIGroups.Clear();

            // A null root (top group not visible or never loaded) has no nodes to release.
            if (mTreeViewNode != null)
            {
                DisposeTreeViewNode(mTreeViewNode);
            }

            // Embedded controls release through the edit data set's parent. Otherwise they release
            // through the manager's instance data set.
            if (mIsEmbeddedControl)
            {
                mEditDataSet.Parent.PrepareToRelease(mEditDataSet);
            }
            else
            {
                mInstanceDataSet.PrepareToRelease(mEditDataSet);
            }

            mPO = null;
        }

        /// <summary>
        /// Removes the redraw handler from the node's page and empties Childs. The recursion then
        /// follows Nodes, the children currently shown in the tree.
        /// </summary>
        void DisposeTreeViewNode(Node parentNode)
        {
            var page = parentNode.Page as ParameterPage;
            if (page != null)
            {
                page.ParameterView.RedrawTreeViewEvent -=
                new RedrawTreeViewDelegate(OnUpdateTreeViewNodesVisibility);
            }

            parentNode.Childs.Clear();
            foreach (Node childNode in parentNode.Nodes)
            {
                DisposeTreeViewNode(childNode);
            }
        }

        /// <summary>
        /// Embedded controls save into the parent of the edit data set. Otherwise they save into
        /// the instance data set taken from the manager.
        /// </summary>
        public bool Save(bool saveAll)
        {
            if (mIsEmbeddedControl)
            {
                return mEditDataSet.Save(mEditDataSet.Parent, saveAll);
            }
            else
            {
                return mEditDataSet.Save(this.mInstanceDataSet, saveAll);
            }
        }

        /// <summary>
        /// The parameter list only narrows the save in the non-embedded path; the embedded path
        /// saves as the other overload does.
        /// </summary>
        public bool Save(ICollection paramList, bool saveAll)
        {
            if (mIsEmbeddedControl)
            {
                return mEditDataSet.Save(mEditDataSet.Parent, saveAll);
            }
            else
            {
                return mEditDataSet.Save(this.mInstanceDataSet, paramList, saveAll);
            }
        }

        public bool Restore()
        {
            return true;
        }

        /// <summary>
        /// Returns null for a group not visible to the parameter dialog under AccessRights, which
        /// prunes its whole subtree. The top-level page goes into mPages and nested pages into
        /// mInnerPages.
        /// </summary>
        Node LoadParameters(ParameterGroup _grp, bool _istoplevel, ParameterControlFactory factory, GUIGroup _parentGUIGroup)
        {
            if(!_grp.Visible(AccessRights, ParameterGroup.CallingDialog.ParameterDialog))
            {
                return null;
            }

            GUIGroup guiGroup = new GUIGroup(_grp, 
                mEditDataSet, _parentGUIGroup);
            mAllGUIGroups.Add(_grp, guiGroup);

            ParameterPage page = null;
            // Embedded pages always get true for the first two flags; otherwise both follow
            // whether the edit data is online.
            if (mIsEmbeddedControl)
            {
                page = new ParameterPage(true, true, mKernel, _grp, mManager, this.mEditDataSet, factory, this.mAllGUIGroups);
            }
            else
            {
                page = new ParameterPage(mEditDataSet.IsOnlineData, mEditDataSet.IsOnlineData, mKernel, _grp, mManager, this.mEditDataSet, factory, this.mAllGUIGroups);
            }
            page.ParameterView.RedrawTreeViewEvent +=
                new RedrawTreeViewDelegate(OnUpdateTreeViewNodesVisibility);

            page.ParameterView.AccessRights = AccessRights;

            if (_istoplevel)
            {
                mPages.Add(_grp.Name, page);
            }
            else
            {
                mInnerPages.Add(page);
            }

            page.ParameterView.ShowGroupIdentifier = ShowGroupIdentifier;
            page.ParameterView.ShowInternalID = ShowInternalID;

            page.ParameterView.CheckAccessRights = CheckAccessRights;

            page.ParameterView.GroupColor = GroupColor;
            page.ParameterView.GroupFontColor = GroupFontColor;
            page.ParameterView.BackColor = BackColor;

            // For example, identifier "1.2" and label "Output" give "1.2 Output" when identifiers
            // are shown, and "Output" when they are not.
            string nameOfTreeViewNode = "";
            if (ShowGroupIdentifier)
            {
                nameOfTreeViewNode = _grp.Identifier.Text.Value + " " + _grp.Label.Text.Value;
            }
            else
            {
                nameOfTreeViewNode = _grp.Label.Text.Value;
            }
            
            Node node = new Node(nameOfTreeViewNode);
            node.Page = page;
            node.ParameterGuiGroup = guiGroup;

            // Each loaded child goes into both Nodes, which is displayed, and Childs, the full
            // list that UpdateTreeViewNodesVisibility later filters back into Nodes.
            foreach (ParameterGroup grp in _grp.Groups)
            {
                Node _node = LoadParameters(grp, false, factory, guiGroup);
                if (_node != null)
                {
                    node.Nodes.Add(_node);
                    node.Childs.Add(_node);
                }
            }
            return node;
        }

        /// <summary>
        /// Rebuilds the displayed Nodes from Childs, keeping only children whose GUIGroup passes
        /// the visibility check. It recurses only into kept children that have children of their
        /// own. The node passed in is not checked.
        /// </summary>
        private void UpdateTreeViewNodesVisibility(Node parentNode)
        {
            parentNode.Nodes.Clear();
            foreach (Node childNode in parentNode.Childs)
            {
                if (childNode.ParameterGuiGroup.CheckGroupVisibility(
                    mEditDataSet.IsOnlineData, mEditDataSet.IsOnlineData, 
                    AccessRights, CheckAccessRights))
                {
                    parentNode.Nodes.Add(childNode);
                    if (childNode.Childs.Count > 0)
                    {
                        UpdateTreeViewNodesVisibility(childNode);
                    }
                }
            }
        }

        #region Implementation

        //Update possible pages
        public void LoadParameters(int tabIndex, Kernel kernel, Manager manager, ParameterView view, ParameterControlFactory factory, ParameterDataSet editDataSet, DTMPO po)
        {
            // tabIndex must name a tab whose first control is a TreeView, as AddTree creates;
            // otherwise the cast below throws.
            mKernel = kernel;
            mManager = manager;
            this.mEditDataSet = editDataSet;
            this.mInstanceDataSet = mManager.InstanceDataSet;

            mPO = po;

            mIsEmbeddedControl = mPO.IsEmbeddedControl;

            mTreeViewOfCurrentTabPage = (TreeView)tabControl.TabPages[tabIndex].Controls[0];

            mTreeViewNode = LoadParameters(view.Group, true, factory, null);
            if (mTreeViewNode != null)
            {
                mTreeViewOfCurrentTabPage.Nodes.Add(mTreeViewNode);

                // The whole hierarchy was added first; this step then hides children that fail the
                // current visibility check.
                UpdateTreeViewNodesVisibility(mTreeViewNode);

                // set page to the first one
                Activate(mTreeViewNode.Page);
            }
        }


        #endregion
        #region Design Editor Code

        private System.Windows.Forms.TabControl tabControl;
        public System.Windows.Forms.Splitter Splitter;
        public System.Windows.Forms.Panel Panel;
        private ResourceManagerSetter resourceManagerSetter1;
		private IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NavigationControl));
            this.tabControl = new System.Windows.Forms.TabControl();
            this.Splitter = new System.Windows.Forms.Splitter();
            this.Panel = new System.Windows.Forms.Panel();
            this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
            System.ComponentModel.ComponentResourceManager resources1 = Ixmetia.Common.Localization.ResourceManagerProvider.GetResourceManager(typeof(NavigationControl));
            this.SuspendLayout();
            // 
            // tabControl
            // 
            resources1.ApplyResources(this.tabControl, "tabControl");
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.SelectedIndexChanged += new System.EventHandler(this.tabControl_SelectedIndexChanged);
            // 
            // Splitter
            // 
            resources1.ApplyResources(this.Splitter, "Splitter");
            this.Splitter.Name = "Splitter";
            this.Splitter.TabStop = false;
            // 
            // Panel
            // 
            resources1.ApplyResources(this.Panel, "Panel");
            this.Panel.Name = "Panel";
            // 
            // NavigationControl
            // 
            this.Controls.Add(this.Panel);
            this.Controls.Add(this.Splitter);
            this.Controls.Add(this.tabControl);
            this.Name = "NavigationControl";
            resources1.ApplyResources(this, "$this");
            this.ResumeLayout(false);

        }
        #endregion


        void tabControl_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Tag holds the node last selected on this tab. On the first visit it is null, so the
            // first node is selected, if the tree has one.
            Node n = tabControl.SelectedTab.Tag as Node;
            if (n == null)
            {
                // Setting SelectedNode raises AfterSelect, which runs Selected and stores the node
                // in the tab's Tag.
                if (((TreeView)tabControl.SelectedTab.Controls[0]).Nodes.Count > 0)
                {
                    ((TreeView)tabControl.SelectedTab.Controls[0]).SelectedNode = ((TreeView)tabControl.SelectedTab.Controls[0]).Nodes[0];
                }
            }
            else
            {
                ((TreeView)tabControl.SelectedTab.Controls[0]).SelectedNode = n;
                // Called directly so the stored node's page is activated even when no AfterSelect
                // follows the assignment.
                Selected(this, new TreeViewEventArgs(n, TreeViewAction.Unknown));
            }
            // Focus moves to the tree so keyboard navigation works right after switching tabs.
            tabControl.SelectedTab.Controls[0].Select();
        }

        private void OnKeyPressed(object sender, KeyPressEventArgs e)
        {
            // Character 13 is the carriage return from Enter, and marking it handled stops the
            // tree's default handling of it.
            if (Convert.ToInt32(e.KeyChar) == 13) // fasten Seatbelts "Blank Screen"-Problem
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Relays a page's accept notification to whoever set the public delegate, if anyone did.
        /// </summary>
        private void OnAcceptChangedParameter_Received(ParameterControl pctrl)
        {
            if (OnAcceptChangedParameter != null) OnAcceptChangedParameter(pctrl);
        }

        public AcceptChangedParamDelegate OnAcceptChangedParameter;

        #region INDIVIDUAL TABS AND PAGINATION
        /// <summary>
        /// Returns the new tab's index, which is the tabIndex the public LoadParameters expects.
        /// </summary>
        public int AddTree(string name)
        {
            TreeView tv = new TreeView();
            tv.Dock = DockStyle.Fill;
            tv.AfterSelect += new TreeViewEventHandler(Selected);
            tv.KeyPress += new KeyPressEventHandler(OnKeyPressed);
            TabPage tab = new TabPage(name);
            tab.Controls.Add(tv);
            tabControl.TabPages.Add(tab);
            return tabControl.TabPages.Count - 1;
        }
        public System.Windows.Forms.TabPage Tab(int id)
        {
            return tabControl.TabPages[id];
        }
        public int NTabs
        {
            get
            {
                return tabControl.TabPages.Count;
            }
        }
        #endregion

        /// <summary>
        /// Remembers the node on the selected tab so tabControl_SelectedIndexChanged can restore
        /// it. Nodes without a page are remembered but change nothing else.
        /// </summary>
        private void Selected(object sender, TreeViewEventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new AfterSelectedDelegateEventHandler(Selected), new object[] { sender, e });
            }
            else
            {
                Node n = e.Node as Node;
                tabControl.SelectedTab.Tag = n;

                if (n != null)
                {
                    if (n.Page != null)
                    {
                        Activate(n.Page);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// True only when every top-level page is read-only, so it is also true when no pages are
        /// loaded; inner pages are not consulted.
        /// </summary>
        public bool ReadOnly
        {
            get
            {
                foreach (Page p in mPages.Values)
                {
                    if (!p.ReadOnly)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Runs when a page asks for a redraw. Clearing Nodes can drop the selection, so the
        /// selected node is saved and put back after the rebuild.
        /// </summary>
        private void OnUpdateTreeViewNodesVisibility(int lastSelectedContainerId)
        {
            TreeNode tmp = mTreeViewOfCurrentTabPage.SelectedNode;
            UpdateTreeViewNodesVisibility(mTreeViewNode);
            mTreeViewOfCurrentTabPage.SelectedNode = tmp;
        }

        /// <summary>
        /// Null until a page with a view has been activated.
        /// </summary>
        public ParameterSearch CurrentParameterSearch
        {
            get
            {
                if (mSelectedPage != null && mSelectedPage.ParameterView != null)
                {
                    return mSelectedPage.ParameterView.ParameterSearch;
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Applies the online state to top-level and inner pages alike.
        /// </summary>
        private void EnableDisableParameterControls(bool isOnline)
        {
            foreach (ParameterPage p in mPages.Values)
            {
                p.EnableDisableParameterControls(isOnline);
            }
            foreach (ParameterPage p in mInnerPages)
            {
                p.EnableDisableParameterControls(isOnline);
            }
        }

        public TabControl TabControl
        {
            get
            {
                return this.tabControl;
            }
        }

        #region IDtm2Component Members

        void IDtm2Component.InitDtm2(IParameterDataSetBase dataSet, DTMBObase BO)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// An online state change is forwarded to every page.
        /// </summary>
        void IDtm2Component.OnlineStateChanged(bool isOnline)
        {
            this.EnableDisableParameterControls(isOnline);
        }

        void IDtm2Component.PrepareToReleaseDTM2()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        #endregion
    }

    /// <summary>
    /// GUI Node based on System.Windows.Forms.TreeNode.
    /// </summary>
    class Node : System.Windows.Forms.TreeNode
    {
        /// <summary>
        /// Backing field of Page.
        /// </summary>
        public Page mPage;

        public Page Page
        {
            get
            {
                return this.mPage;
            }
            set
            {
                this.mPage = value;
            }
        }

        /// <summary>
        /// The group whose visibility check decides whether this node is shown under its parent.
        /// </summary>
        public GUIGroup ParameterGuiGroup 
        { 
            get; 
            set; 
        }

        /// <summary>
        /// Every loaded child node, visible or not; Nodes holds only the ones currently shown.
        /// </summary>
        public List<Node> Childs
        {
            get;
            private set;
        }
		
        /// <summary>
        /// Initializes a new instance of the <see cref="Node"/> class.
        /// </summary>
        /// <param name="_name">The node name.</param>
        public Node(string _name)
            : base(_name)
        {
            this.Childs = new List<Node>();
        }
    }
}
