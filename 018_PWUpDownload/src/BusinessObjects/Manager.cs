using System;
using System.Collections;
using System.Xml;
using PWID;
using PWUpDownload.BusinessObjects.NodeFunctions;

namespace PWUpDownload.BusinessObjects
{
    /// <summary>
    /// Manager class to administrate all nodes in the currently loaded PCT file
    /// </summary>
	public class Manager : IPACTwareProjectNodeEvents, IPACTwareDescriptor, IDisposable
    {
        //<metadata descriptoridtoken="TOKEN0903052007235353206980" versiontoken="1">
        public delegate void RefreshNecessaryHandler(Node n);
        public delegate void ReselectProtocolHandler(IPACTwareProtocol p);

        //<metadata descriptoridtoken="TOKEN0903052007235353206985" versiontoken="1">
        /// <summary>
        /// Needed to register events, save parent and save all selected nodes
        /// </summary>
        private IPACTwareProject mPWProject;
        //</metadata>
        //<metadata descriptoridtoken="TOKEN0903052007235353206987" versiontoken="1">
        /// <summary>
        /// Contains all protocols, that are used by all nodes in the complete PCT file
		/// it is used to display or to select protocols by a user.
        /// </summary>
        private ArrayList mCollectedProtocols;
        //</metadata>
		//<metadata descriptoridTOKEN = "TOKEN0905291155210175781250">
		private ArrayList mSelectedProtocols;
		//</metadata>

        //<metadata descriptoridtoken="TOKEN0903101659364175312036" versiontoken="1">
        /// <summary>
        /// Is called to update views of nodes, e.g. when online state is changed
        /// </summary>
        public RefreshNecessaryHandler DoRefreshEvent;
		//<metadata descriptoridtoken="TOKEN0903272155243543750063" versiontoken="1">
		/// <summary>
		/// Is called to reselect some protocols (after reopening a pct file or after save an pct file)
		/// </summary>
		public ReselectProtocolHandler ReselectProtocolEvent;

        //</metadata>
        //<metadata descriptoridtoken="TOKEN0810101508070280000209" versiontoken="2">
        /// <summary>
        /// Root element, that contains all nodes. It either contains the whole 
        /// collection, or it contains only one specific node for subnetwork processing
        /// </summary>
        private Traversable mRootNode;
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0904210934005939843757">
        private Functions mNodeFunctions;
		//</metadata>

		#region Constructors
		//<metadata descriptoridtoken="TOKEN0903052007235353206984" versiontoken="1">
		/// <summary>
		/// Constructor for the object, that handles the the functionality for the PWUpDownload plugin
		/// </summary>
		/// <param name="proj">The project, that is being worked on via the plugin</param>
		/// <param name="root">When processing only a subnetwork, that is represented by one node, this node
        /// has to be passed. For all other conditions this parameter should be set to null</param>
		public Manager(IPACTwareProject proj, IPACTwareProjectNode root)
		{
			mPWProject = proj;

            if (root == null)
            {
              // all nodes in project
              ArrayList rootChilds = new ArrayList();
              // The project collection is 1-based, so indices run from 1 to Count.
              for (int i=1; i<=proj.Collection.Count; ++i)
              {
                  IPACTwareProjectNode tmpNode = proj.Collection.Item(i) as IPACTwareProjectNode;
				  // The as-cast yields null for items that are not project nodes, which would fail
				  // on this access.
				  if (tmpNode.Typ == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
				  {
					  // Only nodes without parents become top-level children; all others are
					  // reached through their parents.
					  if (tmpNode.Parents == null || tmpNode.Parents.Count < 1)
					  {
						  rootChilds.Add(tmpNode);
					  }
				  }
              }
              // This root is a plain Traversable named "HOST PC", not a Node, so code that checks
              // for Node skips it.
              mRootNode = new Traversable(rootChilds);
            }
            else
            {
              // single tree of subnetwork
              mRootNode = new Node(root);
            }

			mCollectedProtocols = new ArrayList();

            mNodeFunctions = new Functions(mPWProject);

            // Protocols are collected before events are registered; both walk the same tree from
            // mRootNode.
            CollectProtocols(mRootNode);

            RegisterNodeEvents(mRootNode);
		}

		#endregion // Constructors

        #region private methods
        private bool ProtocolAlreadyAdded(IPACTwareProtocol prot)
        {
          bool isAdded = false;
          foreach (IPACTwareProtocol p in mCollectedProtocols)
          {
            // Protocols are compared by Id, so distinct objects with the same Id count as one.
            if (p.Id == prot.Id)
            {
              isAdded = true;
              break;
            }
          }
          return isAdded;
        }

        private Node GetNodeForID(string id, Traversable t)
        {
			Node n = t as Node;
            // Depth-first search; the first match in pre-order is returned, so a node that appears
            // under several parents is found at its first position.
            if (n != null && n.ID == id)
            {
                return n;
            }
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i=0; i<t.Childs.Length; ++i)
                {
					Node tmp = GetNodeForID(id, t.Childs[i]);
					if (tmp != null) return tmp;
                }
            }
            return null;
        }

        private IPACTwareProtocol GetProtocolForID(string id)
        {
            IPACTwareProtocol prot = null;
            foreach(IPACTwareProtocol p in mCollectedProtocols)
            {
                if (p.Id == id)
                {
                    prot = p;
                    break;
                }
            }
            return prot;
        }
        #endregion

        #region public methods
		/// <summary>
		/// Selects exactly those nodes as selected nodes, which are based on the given protocols.
		/// </summary>
		/// <param name="protocols">Protocols the nodes should be selected for</param>
		/// <param name="t">Starting Nodes the loop whould be run on</param>
		//<metadata TOKEN0904210924240310937501>
        public void SelectByProtocol(ArrayList protocols, Traversable t)
        {
            if (protocols == null || t == null) return;
            Node n = t as Node;
            if (n != null && n.Type == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
            {
                ArrayList usedProts = n.GetUsedProtocols();
                // The node is first deselected, so after this call selection reflects exactly the
                // given protocols; an empty list deselects every node.
                n.Selected = false;
                foreach (IPACTwareProtocol givenProt in usedProts)
                {
					foreach(IPACTwareProtocol prot in protocols)
                    {
							if (givenProt.Id == prot.Id)
							{
								n.Selected = true;
								break;
							}
                    }
                    // One matching protocol is enough; the outer loop stops once the node is
                    // selected.
                    if (n.Selected)
					{
						break;
                    }
                }
            }
            // Children are always visited, including below nodes of other types.
            if (t.Childs != null && t.Childs.Length > 0)
            {
                foreach(Traversable child in t.Childs)
                {
                    SelectByProtocol(protocols, child);
                }
            }
        }
        //</metadata>

        /// <summary>
        /// Sets all nodes to inactive
        /// </summary>
        /// <param name="t">Starting node</param>
		//<metadata TOKEN0904210924380642967304>
	public void ResetNodeStates(Traversable t)
        {
            Node n = t as Node;
            if (n != null && n.Type == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
            {
                n.NodeState = NodeState.INACTIVE;
            }
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for(int i=0; i<t.Childs.Length; ++i)
                {
                    ResetNodeStates(t.Childs[i]);
                }
            }
        }
        //</metadata>
		//<metadata descriptoridtoken = "TOKEN0905291155211679687500">
		/// <summary>
			/// Get the stored selected protocols.
			/// </summary>
			public ArrayList SelectedProtocols
		{
		  // The stored list is not built by this class; it is set from outside and written out by
		  // AddSelectedProtocols.
		  get {return mSelectedProtocols;}
			set{mSelectedProtocols = value;}
		}
		#endregion

		#region private methods
		#region register node events
        /// <summary>
        /// Registers events of Node objects implementing the IPACTwareProtocolNode interface for all nodes in
		/// the network, that can be reached via child-relationship starting at the given Traversable.
        /// </summary>
        /// <param name="t">The Node to start the recursive algorithm at</param>
		//<metadata TOKEN0904210924410954842119>
		private void RegisterNodeEvents(Traversable t)
		{
            Node n = t as Node;

			if (n != null &&n.Type == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
            {
                // Each node gets the manager as its node event sink and forwards NodeState changes
                // to RefreshGUI.
                n.AddNodeEventSink(this);
                n.NodeStateChanged += new Node.NodeStateChangedHandler(RefreshGUI);
            }

            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i=0; i<t.Childs.Length; ++i)
                {
                    RegisterNodeEvents(t.Childs[i]);
                }
            }
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0904212334478810156258" versiontoken="1">
        /// <summary>
        /// Unregisters events of Node objects implementing the IPACTwareProtocolNode interface for all nodes in
        /// the network, that can be reached via child-relationship starting at the given Traversable.
        /// </summary>
        /// <param name="t">The Node to start the recursive algorithm at</param>
        private void UnregisterNodeEvents(Traversable t)
        {
          // check if recent traversable is a node
          Node n = t as Node;

          // Unlike registration, this runs for every Node regardless of type.
          if (n != null)
          {
            n.RemoveNodeEventSink(this);
            n.RemoveNodeEventSink(n);
            // Removing a new delegate instance works because delegate equality compares target and
            // method, so the handler added in RegisterNodeEvents is removed.
            n.NodeStateChanged -= new Node.NodeStateChangedHandler(RefreshGUI);
          }

          // execute recursion for childs
          if (t.Childs.Length > 0)
          {
            for (int i=0; i<t.Childs.Length; ++i)
            {
              UnregisterNodeEvents(t.Childs[i]);
            }
          }
        }
		//</metadata>
		#endregion

		#region colllect protocols
        /// <summary>
        /// Method used to build a hierarchy of protocols, which is being build by the hierarchy of nodes and as such by 
        /// collecting all protocols used by inner functions of all nodes on the net
        /// </summary>
        /// <param name="t"></param>
		//<metadata TOKEN0810101508070280000215>
		private void CollectProtocols(Traversable t)
        {
            if (t == null) return;
            // get all the protocols used by the current node
            Node n = t as Node;
            if (n != null)
			{
                // The list may contain entries that are not protocols; those are skipped by the
                // null check below.
                ArrayList localProts = n.GetUsedProtocols();
                for (int i=0; i<localProts.Count; ++i)
                {
                    IPACTwareProtocol prot = localProts[i] as IPACTwareProtocol;
                    if (prot != null)
                    {
                        // Duplicates by Id are dropped, so each protocol appears once, in
                        // first-seen order.
                        if (!ProtocolAlreadyAdded(prot))
                        {
                            mCollectedProtocols.Add(prot);
                        }
                    }
                }

            }
            // recursion for each node
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i=0; i<t.Childs.Length; ++i)
                {
                    CollectProtocols(t.Childs[i]);
                }
            }
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0904212335157595312508" versiontoken="1">
        /// <summary>
        /// Wrapper method for readability and for being able to check conditions, if some nodes are to be processed.
        /// At the moment it checks if the Node's type is PWTYP_NODE.
        /// Calls DoRefreshEvent if event has been hooked
        /// </summary>
        /// <param name="n"></param>
		//<metadata TOKEN0810101508070280000223>
		private void RefreshGUI(Node n)
        {
			// Only nodes of type PACT_PNTYP_NODE reach the view.
			if (n != null && n.Type == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
            {
                if (DoRefreshEvent != null)
                {
                    DoRefreshEvent(n);
                }
            }
        }
        //</metadata>

        // unused events of IPWProjectNodeEvents
        //<metadata descriptoridtoken="TOKEN0904212335351033284789">
        public void OnCaption(IPACTwareDescriptor descriptor, string caption)
		{
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904212335351033284792">
		public void OnChangeState(
			IPACTwareDescriptor descriptor,
			PACTwareEnumNodeChangeState state)
		{
		}
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0904212335351033284793">
		public void OnIcon(
			IPACTwareDescriptor descriptor,
			System.Drawing.Icon icon)
		{
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904212335351033284794">
		public void OnOnlineState(
			IPACTwareDescriptor descriptor,
			PACTwareEnumNodeOnlineState state)
		{
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904212335351033284795">
		public void OnVisible(
			IPACTwareDescriptor descriptor,
			bool visible)
		{	
		}
		//</metadata>
		#endregion
		#endregion

		#region IDisposable Members
		//<metadata descriptoridtoken="TOKEN0904292328258280130011">
		public void Dispose()
		{
			// Uses the same root as the constructor so every registered handler is removed again.
			UnregisterNodeEvents(mRootNode);
		}
		//</metadata>
		#endregion

		#region properties (for plugin interface Descriptor)
		//<metadata descriptoridtoken="TOKEN0904292328258280262513">
		public string id
		{
			get {return "PWUpDownload.BusinessObjects.Manager class";}
		}

		//<metadata descriptoridtoken="TOKEN0904292328258280262514">
		public PACTwareEnumObjectTyp typ
		{
			get {return PACTwareEnumObjectTyp.ID_OTHERS;}
		}

		//<metadata descriptoridtoken="TOKEN0904292328258280262515">
		public string version
		{
			get {return "3.5.0.16";}
		}
		#endregion

		#region Persistent data
		//<metadata descriptoridtoken="TOKEN0905291155198425781250">
		public void LoadPersistentData()
		{
			Node n = mRootNode as Node;
			if (n != null)
			{
				// For a subnetwork the data is read from the one root node.
				ExecuteRestoreSelection(n);
			}
			else
			{
				// For the whole project the data stored on each top-level node is applied in turn;
				// all of them receive the same data in SavePersistentData.
				foreach (Node node in mRootNode.Childs)
				{
					ExecuteRestoreSelection(node);
				}
			}
		}

		private void ExecuteRestoreSelection(Node n)
		{
			string xmldata = n.GetPersistentData();
			// An empty string means nothing was stored for this node.
			if (xmldata != "")
			{
				RestoreSelection(xmldata);
			}
		}

		private void RestoreSelection(string xmldata)
		{
			XmlDocument xmlDoc = new XmlDocument();
			// No resolver is set, so external entities and DTDs in the stored XML are not fetched.
			xmlDoc.XmlResolver = null;
			xmlDoc.LoadXml(xmldata);

			// The descendant axis finds the elements wherever they sit under the root, matching
			// the layout built in GeneratePersistentData.
			XmlNodeList protList = xmlDoc.SelectNodes("//Protocol");
			XmlNodeList nodeList = xmlDoc.SelectNodes("//Node");

			if (protList.Count > 0)
			{
				foreach (XmlNode n in protList)
				{
					// An element without an id attribute makes this access throw.
					string id = n.Attributes["id"].Value;
					ReselectProtocol(id);
				}
			}

			if (nodeList.Count > 0)
			{
				foreach (XmlNode n in nodeList)
				{
					string id = n.Attributes["id"].Value;
					ReselectNode(id);
				}
			}
		}

		private void ReselectProtocol(string id)
		{
			IPACTwareProtocol protocol = GetProtocolForID(id);

			// Ids of protocols no longer present in the project are ignored.
			if (protocol != null)
			{
				if (ReselectProtocolEvent != null)
				{
					ReselectProtocolEvent(protocol);
				}
			}
		}

		private void ReselectNode(string id)
		{
			Node n = GetNodeForID(id, mRootNode);
			// Ids of nodes no longer in the tree are ignored; restoring only adds selections and
			// never clears existing ones.
			if (n != null)
			{
				n.Selected = true;
			}
		}
		//</metadata>

		#region persistent data for save
		//<metadata descriptoridtoken="TOKEN0906012103198019765571">
		private string GeneratePersistentData()
		{
			// Layout: PersistentData holds SelectedProtocols with Protocol id elements, then
			// SelectedNodes with Node id elements, as read by RestoreSelection.
			string xml = "<?xml version=\"1.0\"?><PersistentData>";
			xml += AddSelectedProtocols();
			xml += AddSelectedNodes();
			xml += "</PersistentData>";
			return xml;
		}

		private string AddSelectedProtocols()
		{
			string protocols = "<SelectedProtocols>";
			if (mSelectedProtocols != null)
			{
				foreach (IPACTwareProtocol prot in mSelectedProtocols)
				{
					// Ids are inserted without escaping, so an id containing quotes or angle
					// brackets would yield XML that RestoreSelection cannot parse.
					protocols += string.Format(@"<Protocol id=""{0}""/>", prot.Id);
				}
			}
			protocols += "</SelectedProtocols>";
			return protocols;
		}

		private string AddSelectedNodes()
		{
			string nodes = "<SelectedNodes>";
			ArrayList list = new ArrayList();
			NodeEntries(list, mRootNode);
			foreach (string s in list)
			{
				nodes += s;
			}
			nodes += "</SelectedNodes>";
			return nodes;
		}

		private void NodeEntries(ArrayList list, Traversable t)
		{
			Node n = t as Node;
			if (n != null && n.Type == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
			{
				if (n.Selected)
				{
					// Only selected nodes of type PACT_PNTYP_NODE are written, in depth-first
					// pre-order.
					list.Add(string.Format(@"<Node id=""{0}""/>", n.ID));
				}
			}

			if (t.Childs != null && t.Childs.Length > 0)
			{
				for (int i=0; i<t.Childs.Length; ++i)
				{
					NodeEntries(list, t.Childs[i]);
				}
			}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0905291155198425781260">
		public bool SavePersistentData()
		{
			Node n = mRootNode as Node;
			if (n != null)
			{
				// For a subnetwork the result of storing on the root is returned.
				return n.SetPersistentData(GeneratePersistentData());
			}
			else
			{
				foreach (Node node in mRootNode.Childs)
				{
					// Every top-level node gets the same document; the individual results are
					// discarded and true is returned.
					node.SetPersistentData(GeneratePersistentData());
				}
			}
			return true;
		}
		//</metadata>
		#endregion
		#endregion

		#region trigger methods for wordpad-like-selection
		//<metadata descriptoridtoken="TOKEN0904210928090885937501">
		public Traversable RootNode
		{
			get {return mRootNode;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904210928101158750028">
		public ArrayList CollectedProtocols
		{
			get {return mCollectedProtocols;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904210929004420312515">
		public Functions NodeFunctions
		{
			get {return mNodeFunctions;}
		}
		#endregion
	}

	/// <summary>
    /// Traversible class, to create a tree structure, which helps to treat the whole network uniformly.
    /// The class holds a Name property and an array of childs, that are Traversables as well. The Traversable
    /// class is hierarchic, that is a Traversable element contains a list of child-Traversables to form the
    /// different levels in a tree art.
	/// </summary>
	//<metadata TOKEN0904210930453150937501>
	public class Traversable : IComparable
	{
		#region member variables
		private string mName;
		private ArrayList mChilds = new ArrayList();
		#endregion


		#region properties
		//<metadata TOKEN0903050007353929781001>
		public Traversable[] Childs 
		{
        	// Returns a new array on each call, so changing it does not change the tree; assign
        	// the property to replace children.
        	get {return mChilds.ToArray(typeof(Traversable)) as Traversable[];}
			set 
			{
				mChilds.Clear();
				if (value != null)
				{
					foreach(Traversable v in value)
					{
						mChilds.Add(v);
					}
				}
			}
		}
		//</metadata>


		//<metadata TOKEN0905010025287712094033>
		public string Name
		{
			get {return mName;}
		}
		#endregion


		#region constructor
		//<metadata TOKEN0904030937187205000063>
		public Traversable(ArrayList childs)
        {
			// The list constructor builds the synthetic root; only IPACTwareProjectNode items are
			// accepted and each is wrapped as a Node.
			mName = "HOST PC";
			if (childs != null && childs.Count > 0)
            {
				mChilds.Clear();
				foreach (IPACTwareProjectNode pn in childs)
				{
					mChilds.Add(new Node(pn));
				}
			}
			// Children are sorted by Name via CompareTo, so tree order is alphabetical rather than
			// project order.
			mChilds.Sort();
        }
		//</metadata>


		//<metadata TOKEN0904210936061419843750>
		public Traversable(IPACTwareProjectNode pn)
		{
			if (pn != null)
			{
				// With a null node the name stays null, and InitChilds then fails on pn.Childs.
				mName = pn.Tagname;
			}
			// Create the child tree
			InitChilds(pn);
		}
		#endregion


		#region private methods
		//<metadata TOKEN0904210936075263125047>
		private void InitChilds(IPACTwareProjectNode pn)
		{
			mChilds.Clear();
			if (pn.Childs != null && pn.Childs.Count > 0)
			{
				int c = pn.Childs.Count;

				// The child collection is 1-based, as with the project collection.
				for (int i = 1; i <= c; i++)
				{
					mChilds.Add (new Node(pn.Childs.Item(i) as IPACTwareProjectNode));
				}
				mChilds.Sort();
			}
		}
		#endregion

		#region IComparable
		//<metadata TOKEN0904210936093734531246>
		public int CompareTo(object obj)
		{
			Traversable t = obj as Traversable;
			if ( t != null)
			{
				// Name comparison is culture-sensitive string comparison; a null Name on this side
				// throws.
				return this.Name.CompareTo( t.Name );
			}
			// Objects that are not Traversable compare as equal.
			return 0;
		}
		#endregion
		//</metadata>
	}
}
