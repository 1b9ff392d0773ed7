/*
 * Wraps a PACTware project node as a business object. The constructor registers the instance as an
 * event sink on the node, and most members forward straight to the node or to its catalogue
 * object. Online-state events from the node, and real changes to the local Selected and NodeState
 * values, all lead to the single NodeStateChanged delegate. GetUsedProtocols works out once which
 * of this node's required protocols its parent supports. IsParentOfNode walks up the chain of
 * first parents.
 */
namespace PWUpDownload.BusinessObjects
{
    using PWID;
    using System;
    using System.Collections;
    using System.Drawing;

    public class Node : Traversable, IPACTwareDescriptor, IPACTwareProjectNodeEvents
    {
        private IPACTwareProjectNode mProjectNode;
        /// <summary>
        /// Lazily filled cache for GetUsedProtocols: null means not yet computed, and an empty list
        /// means it was computed and nothing matched.
        /// </summary>
        private ArrayList m_UsedProtocols = null;
        /// <summary>
        /// Invoked with this node when an online-state event arrives or when Selected or NodeState
        /// actually changes value.
        /// </summary>
        public NodeStateChangedHandler NodeStateChanged;
        private NodeState mNodeState = NodeState.INACTIVE;
        /// <summary>
        /// Only stored here; unlike OnlineState, it is not read from the project node.
        /// </summary>
        private PWID.PACTwareEnumNodeOnlineState mInitialOnlineState;
        private bool mSelected;
        public bool NeedsAutomaticMode;

        public Node(IPACTwareProjectNode node) : base(node)
        {
            this.mProjectNode = node;
            // Registering this instance lets the node's online-state events reach OnOnlineState
            // and from there NodeStateChanged subscribers.
            node.AddEventSink(this);
        }

        public void AddNodeEventSink(IPACTwareProjectNodeEvents sink)
        {
            this.mProjectNode.AddEventSink(sink);
        }

        public string GetPersistentData()
        {
            string xmldata = "";
            // This node is passed as the descriptor for which the project node returns the data.
            xmldata = this.mProjectNode.GetPersistentData(this);
            return xmldata;
        }

        public ArrayList GetUsedProtocols()
        {
            // The result is computed once, and later calls return the same list object even if the
            // parent or the catalogue changes afterwards.
            ArrayList list = this.m_UsedProtocols;
            if (list == null)
            {
                IPACTwareProjectNode parents = null;
                this.m_UsedProtocols = new ArrayList();
                list = this.m_UsedProtocols;
                // When there is no parent, the empty list is cached and returned.
                if ((this.mProjectNode.Parents != null) && (this.mProjectNode.Parents.Count > 0))
                {
                    IPACTwareProtocolCollection supportedProtocols;
                    IPACTwareProtocolCollection requiredProtocols = this.mProjectNode.CatalogueObject.RequiredProtocols;
                    string id = "";
                    // The collections are 1-based, and only the first parent is compared.
                    parents = this.mProjectNode.Parents.Item(1);
                    // A quickstart parent is skipped one level, so protocols are matched against
                    // that parent's own first parent.
                    if (parents.Typ == PACTwareEnumProjectNodeTyp.ID_QUICKSTART)
                    {
                        parents = parents.Parents.Item(1);
                    }
                    supportedProtocols = parents.CatalogueObject.SupportedProtocols;
                    // Keeps, in their own order, the required protocols whose Id the parent also
                    // supports. For example, required A, B, C against supported B, C, D gives B,
                    // C. The break adds each required entry at most once.
                    for (int j = 1; j <= requiredProtocols.Count; j++)
                    {
                        id = requiredProtocols.Item(j).Id;
                        for (int i = 1; i <= supportedProtocols.Count; i++)
                        {
                            if (id == supportedProtocols.Item(i).Id)
                            {
                                this.m_UsedProtocols.Add(requiredProtocols.Item(j));
                                break;
                            }
                        }
                    }
                }
            }
            return list;
        }

        public bool IsParentOfNode(string id)
        {
            bool flag = false;
            // The walk starts at this node but tests only ancestors, so this node's own id never
            // matches.
            IPACTwareProjectNode parent = this.mProjectNode;
            while (parent != null)
            {
                if (parent.Parents.Count <= 0)
                {
                    break;
                }
                // At each level only the first parent is followed, up to a node whose Parents
                // collection is empty.
                parent = parent.Parents.Item(1);
                // The comparison uses the raw descriptor id, which is the value exposed by ID and
                // not the prefixed string from id.
                if ((parent != null) && (((IPACTwareDescriptor) parent).id == id))
                {
                    flag = true;
                    break;
                }
            }
            return flag;
        }

        public void OnCaption(IPACTwareDescriptor descriptor, string caption)
        {
        }

        public void OnChangeState(IPACTwareDescriptor descriptor, PWID.PACTwareEnumNodeChangeState state)
        {
        }

        public void OnIcon(IPACTwareDescriptor descriptor, Icon icon)
        {
        }

        /// <summary>
        /// Fires for any online state without looking at the descriptor or the state, so
        /// subscribers read OnlineState themselves.
        /// </summary>
        public void OnOnlineState(IPACTwareDescriptor descriptor, PWID.PACTwareEnumNodeOnlineState state)
        {
            if (this.NodeStateChanged != null)
            {
                this.NodeStateChanged(this);
            }
        }

        public void OnVisible(IPACTwareDescriptor descriptor, bool visible)
        {
        }

        public void RemoveNodeEventSink(IPACTwareProjectNodeEvents sink)
        {
            this.mProjectNode.RemoveEventSink(sink);
        }

        public bool SetPersistentData(string xmldata)
        {
            return this.mProjectNode.SetPersistentData(this, xmldata);
        }

        public bool UseCaseSupported(PWID.PACTwareEnumDeviceUseCase useCase)
        {
            return this.mProjectNode.CatalogueObject.UseCaseSupported(useCase);
        }

        public PACTwareEnumObjectTyp typ =>
            PACTwareEnumObjectTyp.ID_PWPROJECTNODE;

        public PWID.PACTwareEnumNodeOnlineState InitialOnlineState
        {
            get => 
                this.mInitialOnlineState;
            set
            {
                this.mInitialOnlineState = value;
            }
        }

        /// <summary>
        /// Read from the project node on every access.
        /// </summary>
        public PWID.PACTwareEnumNodeOnlineState OnlineState =>
            this.mProjectNode.OnlineState;

        public IPACTwareProtocolCollection RequiredProtocols =>
            this.mProjectNode.CatalogueObject.RequiredProtocols;

        public bool Selected
        {
            get => 
                this.mSelected;
            set
            {
                // Quickstart nodes never become selected, and assigning the current value raises
                // no event.
                if ((this.Type != PACTwareEnumProjectNodeTyp.ID_QUICKSTART) && (this.mSelected != value))
                {
                    this.mSelected = value;
                    if (this.NodeStateChanged != null)
                    {
                        this.NodeStateChanged(this);
                    }
                }
            }
        }

        public IPACTwareProtocolCollection SupportedProtocols =>
            this.mProjectNode.CatalogueObject.SupportedProtocols;

        public System.Drawing.Icon NodeIcon =>
            this.mProjectNode.Icon;

        public PWID.PACTwareEnumProjectNodeTyp Type =>
            this.mProjectNode.Typ;

        public string Address
        {
            get
            {
                // A node that does not implement IPACTwareProjectNode3, or that has an empty
                // address, reports string.Empty.
                IPACTwareProjectNode3 mProjectNode = this.mProjectNode as IPACTwareProjectNode3;
                if ((mProjectNode != null) && !mProjectNode.Address.Equals(string.Empty))
                {
                    return mProjectNode.Address;
                }
                return string.Empty;
            }
        }

        public NodeState NodeState
        {
            get => 
                this.mNodeState;
            set
            {
                // Only a real change raises NodeStateChanged, so assigning the current state does
                // nothing.
                if (this.mNodeState != value)
                {
                    this.mNodeState = value;
                    if (this.NodeStateChanged != null)
                    {
                        this.NodeStateChanged(this);
                    }
                }
            }
        }

        public string ID
        {
            get
            {
                // Returns the underlying node's id unchanged.
                IPACTwareDescriptor mProjectNode = this.mProjectNode as IPACTwareDescriptor;
                return mProjectNode.id;
            }
        }

        public string Tag =>
            this.mProjectNode.Tagname;

        public string version =>
            "3.5.0.16";

        public string id
        {
            get
            {
                IPACTwareDescriptor mProjectNode = this.mProjectNode as IPACTwareDescriptor;
                // Descriptive text wrapped around the node id; use ID where the bare id is needed,
                // for example for IsParentOfNode.
                return ("instance of type PWUpDownload.BusinessObjects.Node encapsulating PACTware ProjectNode id: " + mProjectNode.id);
            }
        }

        public delegate void NodeStateChangedHandler(Node n);
    }
}
