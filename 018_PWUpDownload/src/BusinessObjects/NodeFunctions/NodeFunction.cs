using System;
using System.Collections;
using System.Drawing;
using PWID;
using PWUpDownload.BusinessObjects;

namespace PWUpDownload.BusinessObjects.NodeFunctions
{
	/// <summary>
	/// Abstract superclass for Node Functions. NodeFunctions are tasks, that should be done on one node, e.g. changing it's online state
	/// </summary>
	public abstract class NodeFunction : IPACTwareDescriptor, IPACTwareInfomation, IPACTwareProjectEvents3
	{
		//<metadata descriptoridtoken="TOKEN0902262228488031250100" versiontoken="1">
		/// <summary>
		/// Actionstate is used to determine the behaviour of the event handlers after execution of a node function
		/// </summary>
        public enum ACTIONSTATE
        {
          START,
          CONNECT,
          UPLOAD,
          DOWNLOAD,
          DISCONNECT,
          FINISHED
        }
        //</metadata>

        private ACTIONSTATE m_ActionState = ACTIONSTATE.START;

		//<metadata descriptoridtoken="TOKEN0903052007235353206985" versiontoken="1">
		/// <summary>
		/// Needed to register events, save parent and save all selected nodes
		/// </summary>
		protected IPACTwareProject mPWProject;
        //</metadata>

		protected ArrayList NodeList;

		//<metadata descriptoridtoken="TOKEN0903272155243543750063" versiontoken="1">
		/// <summary>
		/// Is called when the execution of the NodeFunction comes to its end
		/// </summary>
		public NodeFunctionFinishedEventHandler NodeFunctionFinishedEvent;

		public delegate void NodeFunctionFinishedEventHandler(NodeFunction nF);
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903235407963584375006" versiontoken="1">
        /// <summary>
        /// is set to true when the user hits the abort button while the NodeFunction is running.
        /// After the current node is finished no further node is processed.
        /// </summary>
        protected bool mAbort = false;
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0809301538010800000006" versiontoken="2">
        // constructor
        public NodeFunction(IPACTwareProject proj)
		{
            // The id is a fresh GUID per instance, so two NodeFunctions of the same class never
            // share an id when registered as event sinks.
            mMyId = Guid.NewGuid().ToString();
            mPWProject = proj;

            // The localized text is read once here; mErrorNameString and mDefErrMsg are field
            // initializers, so they are already set when the constructor body runs.
            mLocalizedErrMsg = GlobalVariables.MainLanguage.GetString("NodeFunction", mErrorNameString, mDefErrMsg);
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903313309394453125", versiontoken="2">
        private string mErrorNameString = "NodeFunctionErrorText";
        /// <summary>
        /// Format slots: {0} is the NodeFunction's Name, {1} the node's name, as filled in by
        /// ErrorOccured.
        /// </summary>
        private string mDefErrMsg = "{0} failed on DTM: {1}";
        private string mLocalizedErrMsg = "";
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902282022117673750063" versiontoken="1">
        /// <summary>
        /// Determines the current execution state of the current NodeFunction
        /// </summary>
        public ACTIONSTATE ActionState
        {
          get {return m_ActionState;}
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902282023509731250063" versiontoken="1">
        /// <summary>
        /// Implementation of IPACTWareProject.DisconnectNode(id, childs)
        /// </summary>
        public bool DisconnectNode(string id, bool childs)
        {
          // The state must be set before the call, because the matching OnDisconnectNode callback
          // is only handled while the state is DISCONNECT, and it may arrive during the call
          // itself.
          m_ActionState = ACTIONSTATE.DISCONNECT;
          // The childs argument is ignored here; false is always passed, so only the given node is
          // disconnected.
          return ((IPACTwareProject4)mPWProject).DisconnectNode(id, false);
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902282024419161250063" versiontoken="1">
        /// <summary>
        /// Implementation of IPACTWareProject.ConnectNode(id, childs)
        /// </summary>
        public bool ConnectNode(string id, bool childs)
        {
          // Set before the call so that OnConnectNode, which filters on CONNECT, accepts the
          // result even when it arrives synchronously.
          m_ActionState = ACTIONSTATE.CONNECT;
          return ((IPACTwareProject4)mPWProject).ConnectNode(id, childs, false);
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902282024428955000006" versiontoken="1">
        /// <summary>
        /// Implementation of IPACTWareProject.DownloadNode(id, childs)
        /// </summary>
        public bool DownloadNode(string id, bool childs)
        {
          m_ActionState = ACTIONSTATE.DOWNLOAD;
          // Set before the call so that OnDownloadNode, which filters on DOWNLOAD, accepts the
          // result.
          return ((IPACTwareProject4)mPWProject).DownloadNode(id, childs, false);
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902292305278171875100" versiontoken="1">
        /// <summary>
        /// Implementation of IPACTWareProject.UploadNode(id, childs)
        /// </summary>
        public bool UploadNode(string id, bool childs)
        {
          m_ActionState = ACTIONSTATE.UPLOAD;
          // Set before the call so that OnUploadNode, which filters on UPLOAD, accepts the result.
          return ((IPACTwareProject4)mPWProject).UploadNode(id, childs, false);
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902292305278171875106" versiontoken="1">
        /// <summary>
        /// Boolean Property, that determines if the execution for the current CurrentNode is finished
        /// </summary>
        public virtual bool ActionFinished
        {
          // The base class treats one accepted callback as the end of work on a node; multi-step
          // subclasses override this to return false until their last step.
          get {return true;}
        }
        //</metadata>

        /// <summary>
        /// Extracts all nodes from a given tree root, for which the NodeFunction execution should be true
        /// and than executes the function for all these nodes. The whole function is asynchron to wait
        /// for the current NodeFunction execution process to finish on one node, before it executes on the
        /// next node
        /// </summary>
        /// <param name="rootnode"></param>
		//<metadata descriptoridtoken="TOKEN0902292237179235938533" versiontoken="1">
		public virtual void Run(Traversable rootnode)
        {
			// Clearing the abort flag lets a NodeFunction that was aborted earlier be run again.
			mAbort = false;			
			// A new list is built on every run; nodes left over from an aborted run are dropped.
			NodeList = new ArrayList();

			TraverseTree(rootnode);

			// With no selected nodes nothing is executed and Finish is never called, so
			// NodeFunctionFinishedEvent does not fire for an empty selection.
			if (NodeList.Count > 0)
			{
				Node n = NodeList[0] as Node;
				// Every node starts its state sequence at START; multi-step subclasses branch on
				// this in InnerExecFunction.
				m_ActionState = ACTIONSTATE.START;
				// Only the first node is started here; each following node is started from
				// ProcessNextNode once the previous node's callback or failure has been handled.
				Execute(n);
			}
		}
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902292240475089375075" versiontoken="1">
        protected void TraverseTree(Traversable t)
        {
          Node n = t as Node;
          // Only selected nodes of type PACT_PNTYP_NODE are queued; other tree entries are still
          // walked so their descendants can be picked up.
          if (n != null && n.Type == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE && n.Selected)
          {
            n.NeedsAutomaticMode = false;
            // The online state at collection time is kept on the node before any action changes
            // it.
            n.InitialOnlineState = n.OnlineState;

            // Nodes are queued in depth-first pre-order, so a parent is processed before its
            // children.
            NodeList.Add(n);
          }
          if (t.Childs != null)
          {
            foreach (Traversable tr in t.Childs)
            {
              // This cast throws if a child is not a Node; only the Traversable(ArrayList) root
              // holds Node children by construction.
              Node nn = (Node)tr;
              TraverseTree(nn);
            }
          }
        }
        //</metadata>

        /// <summary>
        /// Checks various conditions to decide if the execution should be done or not. If it depends on 
        /// InnerExecFunction(), this method calls this function and afterwards checks, if it caused
        /// some PropertyChanged event and is finished or not.
        /// </summary>
        /// <param name="node"></param>
		//<metadata descriptoridtoken="TOKEN0902292237179235938537" versiontoken="1">
		protected virtual void Execute(Node node)
        {
			// Once aborted, no further node is started and Finish is called from here instead.
			if (!mAbort)
			{
				// Nodes that do not support the use case are skipped and counted as successful, so
				// they get state SUCCESS rather than ERROR.
				if (node.UseCaseSupported(UseCase))
				{
					bool success = false;

						(mPWProject as IPACTwareProject3).AddEventSink3(this);
						
						// The event sink must be registered before the action starts, because the
						// project may report the result while InnerExecFunction is still running.
						if (PreExecution(node))
						{
							// ExecutedNode marks which node CheckCallback should accept results
							// for; it stays unset when PreExecution rejects the node.
							ExecutedNode = node;
							success = InnerExecFunction(node, FlagParam);
						}
						// PostExecution runs whether or not the action was started.
						PostExecution(node);
						// A false return means no callback is expected, so the sink is removed and
						// the queue moves on here; on true the queue only advances from
						// CheckCallback.
						if (!success)
						{
							(mPWProject as IPACTwareProject3).RemoveEventSink3(this);
							// A node rejected by PreExecution also ends up here as a failure and
							// goes through ErrorOccured.
							ProcessNextNode(node, success);
						}
				}
				else
				{
					ProcessNextNode(node, true);
				}
			}
			else
			{
				Finish();
			}
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903272154430451562532" versiontoken="1">
		private void CheckCallback(string id, bool result)
        {
			if (ExecutedNode != null)
			{
				// Results for other nodes are ignored, because the project raises these events for
				// every node it acts on.
				bool wanted = ExecutedNode.ID.Equals(id);

				// A failure reported for a descendant is also taken as the failure of the node
				// being worked on.
				if (!wanted && !result)
				{
					wanted = ExecutedNode.IsParentOfNode(id);
				}

				if (wanted)
				{
					Node n = ExecutedNode;
					// ExecutedNode is cleared before continuing, so a repeated callback for the
					// same node is ignored.
					ExecutedNode = null;

					(mPWProject as IPACTwareProject3).RemoveEventSink3(this);
					// Only on success is the subclass asked whether more steps remain; a failure
					// always ends work on the node.
					if (result)
					{
						wanted = ActionFinished;
					}
					if (wanted)
					{
						ProcessNextNode(n, result);
					}
					else
					{
						// Execute runs the next step of the sequence on the same node; ActionState
						// still holds the step just completed, which InnerExecFunction branches
						// on.
						Execute(n);
					}
				}
			}
        }
        //</metadata>

        /// <summary>
        /// Empty method used to post process actions for a node.
        /// </summary>
        /// <param name="node"></param>
		//<metadata descriptoridtoken="TOKEN0810091040136371875100" versiontoken="1">
		protected virtual void PostExecution(Node node)
        {
        }
        //</metadata>

		/// <summary>
		/// Preprocesses node actions. "What to do before InnerExecFunction() is called?"
		/// </summary>
		/// <param name="n">Node, that should be processed</param>
		/// <returns>If Preexecution was successful (Nodes executable, conditions valid...) this is true, else it's false.</returns>
		//<metadata descriptoridtoken="TOKEN0810091040136371875104" versiontoken="1">
		protected virtual bool PreExecution(Node n)
        {
			// The use case is checked again here because subclasses may call PreExecution from
			// paths other than Execute.
			if (n.UseCaseSupported(UseCase) && !NodeStateForbiddenCheck(n))
            {
				n.NodeState = NodeState.ACTIVE;
               return true;
            }
            return false;
        }
        //</metadata>

        /// <summary>
        /// Checks if the node's online state is forbidden for the NodeFunction Execution
        /// </summary>
        /// <param name="n"></param>
        /// <returns>true if online state is forbidden, else false</returns>
        //<metadata descriptoridtoken="TOKEN0810091040136371875106" versiontoken="1">
        protected bool NodeStateForbiddenCheck(Node n)
        {
          // ForbiddenOnlineStates is a subclass property that may build a new list on every
          // access.
          foreach (PACTwareEnumNodeOnlineState state in ForbiddenOnlineStates)
          {
              if (n.OnlineState == state)
              {
                  return true;
              }
          }
          return false;
        }
        //</metadata>

        /// <summary>
        /// After the execution of InnerExecFunction and all other methods, that may change the order of the
        /// NodeFunctions, this method process the information, whether the NodeFunction execution was successful on the given node.
        /// </summary>
        /// <param name="n">Node, that was the subject of the NodeFunction execution</param>
        /// <param name="success"></param>
		//<metadata descriptoridtoken="TOKEN0810091040136371875107" versiontoken="1">
		protected virtual void ProcessNextNode(Node n, bool success)
        {
			// The node is removed even when it was never queued, so calling this for a node
			// outside the list is harmless.
			if (NodeList.Contains(n))
			{
				NodeList.Remove(n);
			}
			if (!success)
			{
				// When ErrorOccured says not to continue, Finish is called here and the remaining
				// nodes are not processed.
				if (!ErrorOccured(n))
				{
					Finish();
					return;
				}
			}
			else
			{
				n.NodeState = NodeState.SUCCESS;
			}

			if (NodeList.Count > 0)
			{
				m_ActionState = ACTIONSTATE.START;
				// Always takes the head of the list; removal above guarantees progress to the next
				// node.
				Execute(NodeList.ToArray()[0] as Node);
			}
			else
			{
				// Finish runs once all queued nodes have been processed.
				Finish();
			}
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902281711040449062575" versiontoken="1">
        /// <summary>
        /// This method initiates the processing of NodeFunctionFinishedEvents for all listeners
        /// of this event.
        /// </summary>
        public void Finish()
        {
			if (NodeFunctionFinishedEvent != null)
			{
				NodeFunctionFinishedEvent(this);
			}
        }
        //</metadata>

        /// <summary>
        /// Aborts the current NodeFunction execution process. If an action is currently running on a node,
        /// it is still finished, but no further node is processed afterwards
        /// </summary>
        //<metadata descriptoridtoken="TOKEN0902281718418741937500" versiontoken="1">
        public void Abort()
        {
			// Only a flag: the running action still completes, and Execute then stops starting new
			// nodes.
			mAbort = true;
        }
        //</metadata>

        /// <summary>
        /// This Method executes error handling
        /// </summary>
        /// <param name="n">Node, whose execution of the current NodeFunction resulted in an error</param>
        /// <returns>If execution should be continued or not</returns>
		//<metadata descriptoridtoken="TOKEN0902281719027739875000", versiontoken="1">
		protected virtual bool ErrorOccured(Node n)
        {
			n.NodeState = NodeState.ERROR;
			// The node is logged before the error behaviour is read, so it is recorded even when
			// processing stops.
			AddToPWErrorLog(n, string.Format(mLocalizedErrMsg, Name, n.Name));
			try
			{
				switch (GlobalVariables.ErrorBehaviour)
				{
					case ErrorBehaviourEnum.ABORT:
							// With ABORT, the run stops; ProcessNextNode notifies the listeners.
							mAbort = true;
							return false;
					case ErrorBehaviourEnum.CONTINUE:
						return true;
					default:
						// Unknown behaviours and any exception while reading the setting stop the
						// run.
						return false;
				}
			}
			catch (Exception)
			{
				return false;
			}
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903291432509517812545">
		private void AddToPWErrorLog(IPACTwareDescriptor pwDesc, string description)
		{
			GlobalVariables.PWErrorHandler.Add(pwDesc, description);
		}
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903271557531252562540" versiontoken="1">
        /// <summary>
        /// Called when an NodeFunction execution finished
        /// </summary>
        void IPACTwareProjectEvents3.OnConnectNode(string id, bool success)
        {
			// Callbacks that arrive while a different step is active are ignored, so results of
			// unrelated operations do not advance the queue.
			if (m_ActionState == ACTIONSTATE.CONNECT)
			{
				CheckCallback(id, success);
			}
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903271557531252562541" versiontoken="1">
        /// <summary>
        /// Called when an NodeFunction execution finished
        /// </summary>
        void IPACTwareProjectEvents3.OnDisconnectNode(string id, bool success)
        {
			// Only handled while the DISCONNECT step is active.
			if (m_ActionState == ACTIONSTATE.DISCONNECT)
			{
				CheckCallback(id, success);
			}
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903271557531252562542" versiontoken="1">
        /// <summary>
        /// Called when an NodeFunction execution finished
        /// </summary>
        void IPACTwareProjectEvents3.OnUploadNode(string id, bool success)
        {
			// Only handled while the UPLOAD step is active.
			if (m_ActionState == ACTIONSTATE.UPLOAD)
			{
				CheckCallback(id, success);
			}
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903271557531252562543" versiontoken="1">
        /// <summary>
        /// Called when an NodeFunction execution finished
        /// </summary>
        void IPACTwareProjectEvents3.OnDownloadNode(string id, bool success)
        {
			// Only handled while the DOWNLOAD step is active.
			if (m_ActionState == ACTIONSTATE.DOWNLOAD)
			{
				CheckCallback(id, success);
			}
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968750">
		void IPACTwareProjectEvents3.OnRemoveProjectNode(string refid, string id, bool success)
        {
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968751">
		void IPACTwareProjectEvents3.OnSaveProjectNode(string id, bool success)
        {
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968752">
		void IPACTwareProjectEvents3.OnAddProjectNode(string refid, string id, bool success)
        {
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968753">
		bool IPACTwareProjectEvents3.RemoveProjectNodeValid(string refid, string id)
        {
            return true;
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968754">
		bool IPACTwareProjectEvents3.DisconnectNodeValid(string id)
        {
            return true;
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968755">
		bool IPACTwareProjectEvents3.AddProjectNodeValid(string refid, string parentid, string catalogueid)
        {
            return true;
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968756">
		void IPACTwareProjectEvents3.OnChanged(bool changed)
        {
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968757">
		void IPACTwareProjectEvents3.OnProjectNameChanged(string name)
        {
        }
        //</metadata>

		//<metadata descriptoridtoken="TOKEN0903292127487817968758">
		void IPACTwareProjectEvents3.OnMoveProjectNode(string id, string newparentid, string oldparentid, bool success)
        {
        }
        //</metadata>

		#region private fields
		//<metadata descriptoridtoken="TOKEN0904302139197502088565">
		private string mMyId;
		//</metadata>
		#endregion


		#region abstract properties
		//<metadata descriptoridtoken="TOKEN0903312345461866262573" versiontoken="1">
		/// <summary>
		/// Determines the PWUseCase the NodeFunction should be executed for
		/// </summary>
		protected abstract PACTwareEnumDeviceUseCase UseCase
		{
			get;
		}
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0903320948559237500000", versiontoken="1">
        /// <summary>
        /// ArrayList of OnlineStates, for which the NodeFunction is forbidden
        /// </summary>
        protected abstract ArrayList ForbiddenOnlineStates
        {
          get;
        }
        //</metadata>

        //<metadata descriptoridtoken="TOKEN0902281720390377062493", versiontoken="1">
        /// <summary>
        /// This method acts as an wrapper to wrap all NodeFunctions as explicit methods (refers to IPacTwareProject)
        /// into an NodeFunction class for using in a PCT class and in panels
        /// </summary>
        /// <param name="n">The node, the function should be executed on</param>
        /// <param name="childs">If the execution should effect the complete tree under the given Node or not.</param>
        /// <returns>Nodefunction is finished. THIS HAS TO BE BECAUSE ALL NODEFUNCTIONS ARE IN ONE ASYNCHRON QUEUE. FALSE LEADS TO STALLED EXECUTION!</returns>
        protected abstract bool InnerExecFunction(Node node, bool flag);
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904212342070409156959">
		protected abstract bool FlagParam
		{
			get;
		}
		//</metadata>
		#endregion

		#region IPACTwareIdentifier Members
		//<metadata TOKEN0903312352252326301987</metadata>
		public string version
		{
			get {return "3.5.0.16";}
		}
		//<metadata TOKEN0903312352252326301988</metadata>
		public PACTwareEnumObjectTyp typ
		{
			get {return PACTwareEnumObjectTyp.ID_OTHERS;}
		}
		//<metadata TOKEN0903312352252326301989</metadata>
		public string id
		{
			get {return mMyId;}
		}





		#endregion

		#region IPACTwareInformation Members
		//<metadata TOKEN0903312352252326301990</metadata>
		public Icon CompanyIcon
		{
			get {return null;}
		}

		//<metadata TOKEN0903312352252326301991</metadata>
		public string Description
		{
			get {return "Baseclass for NodeFunctions";}
		}

		//<metadata TOKEN0903312352252326301992</metadata>
		public virtual string Name
		{
			get {return "NodeFunctions Baseclass";}
		}

		//<metadata TOKEN0903312352252326301993</metadata>
		public Icon Icon
		{
			get {return null;}
		}

		//<metadata TOKEN0903312352252326301994</metadata>
		public string Company
		{
			get {return "ixmetia GmbH";}
		}
		#endregion

		#region private fields
		//<metadata descriptoridtoken="TOKEN0903050013391315517272">
		/// <summary>
		/// Node that is currently processed.
		/// </summary>
		private Node ExecutedNode = null;
		#endregion
	}
}
