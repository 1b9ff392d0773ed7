using System.Collections;
using PWID;

namespace PWUpDownload.BusinessObjects.NodeFunctions
{
	/// <summary>
	/// Implements the Node function of a connect download and disconnect.
	/// </summary>
	public class Connect : NodeFunction
	{
		#region override properties
		//<metadata descriptoridtoken="TOKEN0903312355482773907976">
		protected override PACTwareEnumDeviceUseCase UseCase
		{
			// Connect runs on nodes that support the online use case.
			get {return PACTwareEnumDeviceUseCase.ID_CONNECT;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0903312355482773907977">
		protected override ArrayList ForbiddenOnlineStates
		{
			// A new list is created on each access.
			get 
			{
				ArrayList onlineStates = new ArrayList();
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN);
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE);
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE);
				return onlineStates;
			}
		}
		//</metadata>
		#endregion

		#region constructors
		//<metadata descriptoridtoken="TOKEN0904030942070210312509">
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="proj">The PWIDProject to handle the connection.</param>
		public Connect(IPACTwareProject proj) : base (proj)
		{

		}
		#endregion

		//<metadata TOKEN0904210950158500937501>
		protected override bool InnerExecFunction (Node node, bool childs)
		{
			return ConnectNode(node.ID, childs);
		}
		//</metadata>

		#region override Execute(...)
		//<metadata TOKEN0904210950158500937507>
		protected override void Execute (Node node)
		{
			// Nodes already online or connecting are skipped as successful before the base class
			// checks anything, so they are never marked as errors.
			if (node.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE ||
				node.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE)
			{
				ProcessNextNode(node, true);
				return;
			}
			base.Execute (node);
		}
		//</metadata>
		#endregion

		#region override commands parameter
		//<metadata TOKEN0904212342229214062544>
		protected override bool FlagParam
		{
			get {return false;}
		}
		//</metadata>
		#endregion

		#region override Name
		//<metadata TOKEN0904292319405156462500>
		public override string Name
		{
			get {return "Connect Nodefunction";}
		}
		//</metadata>


		#endregion
	}

	/// <summary>
	/// Implements the Node function of a disconnect.
	/// </summary>
	public class Disconnect : NodeFunction
	{
		#region override properties
		//<metadata descriptoridtoken="TOKEN0904021128042260562500">
		protected override PACTwareEnumDeviceUseCase UseCase
		{
			get {return PACTwareEnumDeviceUseCase.ID_CONNECT;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904021128042260562521">
		protected override ArrayList ForbiddenOnlineStates
		{
			get 
			{
				ArrayList onlineStates = new ArrayList();
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN);
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION);
				return onlineStates;
			}
		}
		#endregion

		#region override commands parameter
		//<metadata descriptoridtoken="TOKEN0904212344056306156994">
		protected override bool FlagParam
		{
			get {return false;}
		}
		//</metadata>
		#endregion

		//<metadata descriptoridtoken="TOKEN0904021128122183368027">
		protected override bool InnerExecFunction (Node node, bool childs)
		{
			// The childs argument is ignored and only the given node is disconnected.
			return DisconnectNode(node.ID, false);
		}
		//</metadata>

		#region constructors

		//<metadata descriptoridtoken="TOKEN0904030944160112500048">
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="proj">The PWIDProject handles the disconnection.</param>
		public Disconnect(IPACTwareProject proj) : base(proj)
		{

		}
		#endregion

		#region override Execute(...)
		//<metadata descriptoridtoken="TOKEN0904210946282968750090">
		protected override void Execute (Node node)
		{
			// A node that is already offline counts as done without any call to the project.
			if (node.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
			{
				ProcessNextNode(node, true);
				return;
			}
			base.Execute (node);
		}
		//</metadata>
		#endregion

		#region override Name
		//<metadata descriptoridtoken="TOKEN0904292331175390775060">
		public override string Name
		{
			get {return "Disconnect Nodefunction";}
		}
		//</metadata>
		#endregion
	}

	/// <summary>
	/// Implements the Node function of a download and disconnect.
	/// </summary>
	public class Download : NodeFunction
	{
		#region override properties
		//<metadata descriptoridtoken="TOKEN0904030954404063472356">
		protected override PACTwareEnumDeviceUseCase UseCase
		{
			get {return PACTwareEnumDeviceUseCase.ID_DOWNLOAD;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904030954404063472357">
		protected override ArrayList ForbiddenOnlineStates
		{
			get 
			{
				ArrayList onlineStates = new ArrayList();
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN);
				return onlineStates;
			}
		}
		#endregion

		//<metadata TOKEN0904210951019765154590>
		protected override bool InnerExecFunction (Node node, bool childs)
		{
			// Steps: START connects when offline, else downloads directly; CONNECT then downloads;
			// DOWNLOAD then disconnects only if this function connected the node.
			bool success = false;

			switch (ActionState)
			{
				case ACTIONSTATE.START:
					if (node.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
					{
						// The flag records that this function opened the connection, so it is
						// closed again after the download.
						mNeedsConnect = true;
						success = ConnectNode(node.ID, childs);
					}
					else
					{
						// == don't connect
						mNeedsConnect = false;
						success = DownloadNode(node.ID, childs);
					}
					break;
				case ACTIONSTATE.CONNECT:
					success = DownloadNode(node.ID, childs);
					break;
				// When mNeedsConnect is false, this step returns false; ActionFinished is true in
				// that case, so the step is not reached from a callback.
				case ACTIONSTATE.DOWNLOAD:
					if (mNeedsConnect == true)
					{
						success = DisconnectNode(node.ID, childs);
					}
					break;
			}
			return success;
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904210951019765154616">
		public override bool ActionFinished
		{
			// After DOWNLOAD the node is finished only if no disconnect is still owed; after
			// DISCONNECT it always is. Any other state (CONNECT) is unfinished and leads to the
			// next step.
			get 
			{
				bool success = false;
				switch (ActionState)
				{
					case ACTIONSTATE.DOWNLOAD:
						if (mNeedsConnect == false)
						{
							success = true;
						}
						else
						{
							success = false;
						}
						break;
					case ACTIONSTATE.DISCONNECT:
						// processed disconnect result
						success = true;
						break;
				}

				return success;
			}
		}
		//</metadata>

		#region override commands parameter
		//<metadata descriptoridtoken="TOKEN0904212344422942975979">
		protected override bool FlagParam
		{
			get {return false;}
		}
		//</metadata>
		#endregion

		#region private fields
		//<metadata descriptoridtoken="TOKEN0904210951019765154591">
		bool mNeedsConnect = false;
		//</metadata>
		#endregion

		#region constructors
		//<metadata descriptoridtoken="TOKEN0904030944456670937501">
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="proj">The PWIDProject handles the download.</param>
		public Download(IPACTwareProject proj) : base(proj)
		{

		}
		#endregion

		#region override Name
		//<metadata descriptoridtoken="TOKEN0904292332465859412545">
		public override string Name
		{
			get {return "Download Nodefunction";}
		}
		//</metadata>
		#endregion
	}

	/// <summary>
	/// Project for collection the four NodeFucntions.
	/// </summary>
	public class Functions
	{
		#region public properties
		//<metadata descriptoridtoken="TOKEN0904030926264227968750">
		public Connect ConnectNF
		{
			get {return mConnectNF;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904030926324837656259">
		public Disconnect DisconnectNF
		{
			get {return mDisconnectNF;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904030926366000156250">
		public Upload UploadNF
		{
			get {return mUploadNF;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904030926408305000065">
		public Download DownloadNF
		{
			get {return mDownloadNF;}
		}
		#endregion

		#region fields
		//<metadata descriptoridtoken="TOKEN0904030926211598750060">
		private IPACTwareProject mPWProject;
		private Connect mConnectNF;
		private Disconnect mDisconnectNF;
		private Upload mUploadNF;
		private Download mDownloadNF;
		//</metadata>
		#endregion

		#region constructors
		//<metadata descriptoridtoken="TOKEN0904030925125397500058">
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="proj">The PWIDProject of the node functions.</param>
		public Functions(IPACTwareProject proj)
		{
			// All four NodeFunctions share the one project, and each registers with it as an event
			// sink only while working on a node.
			mPWProject = proj;
			mConnectNF = new Connect(mPWProject);
			mDisconnectNF = new Disconnect(mPWProject);
			mUploadNF = new Upload(mPWProject);
			mDownloadNF = new Download(mPWProject);
		}
		#endregion

		#region public methods
		//<metadata descriptoridtoken="TOKEN0904210935385373437508">
		/// <summary>
		/// Abort all NodeFunctions.
		/// </summary>
		public void Abort()
		{
			// Each NodeFunction keeps its own abort flag, so all four are set.
			mConnectNF.Abort();
			mDisconnectNF.Abort();
			mDownloadNF.Abort();
			mUploadNF.Abort();
		}
		#endregion
	}

	/// <summary>
	/// Implements the Node function of a upload and disconnect.
	/// </summary>
	public class Upload : NodeFunction
	{
		#region override properties
		//<metadata descriptoridtoken="TOKEN0904030946123839218764">
		protected override PACTwareEnumDeviceUseCase UseCase
		{
			get {return PACTwareEnumDeviceUseCase.ID_UPLOAD;}
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904030946163460312509">
		protected override ArrayList ForbiddenOnlineStates
		{
			get 
			{
				ArrayList onlineStates = new ArrayList();
				onlineStates.Add(PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN);
				return onlineStates;
			}
		}
		#endregion

		#region override commands parameter
		//<metadata descriptoridtoken="TOKEN0904212346260107525043">
		protected override bool FlagParam
		{
			get {return false;}
		}
		//</metadata>
		#endregion

		//<metadata descriptoridtoken="TOKEN0904210951461737031317">
		protected override bool InnerExecFunction (Node node, bool childs)
		{
			// Steps: START connects when offline, else uploads directly; CONNECT then uploads;
			// UPLOAD then disconnects only if this function connected the node.
			bool success = false;

			switch (ActionState)
			{
				case ACTIONSTATE.START:
					if (node.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
					{
						// The flag records that this function opened the connection, so it is
						// closed again after the upload.
						mNeedsConnect = true;
						success = ConnectNode(node.ID, childs);
					}
					else
					{
						// == don't connect
						mNeedsConnect = false;
						success = UploadNode(node.ID, childs);
					}
					break;
				case ACTIONSTATE.CONNECT:
					success = UploadNode(node.ID, childs);
					break;
				case ACTIONSTATE.UPLOAD:
					if (mNeedsConnect == true)
					{
						success = DisconnectNode(node.ID, childs);
					}
					break;
			}
			return success;
		}
		//</metadata>

		//<metadata descriptoridtoken="TOKEN0904210951461737031322">
		public override bool ActionFinished
		{
			get 
			{
				// After UPLOAD the node is finished only if no disconnect is still owed; after
				// DISCONNECT it always is; any other state leads to the next step.
				bool success = false;
				switch (ActionState)
				{
					case ACTIONSTATE.UPLOAD:
						if (mNeedsConnect == false)
						{
							success = true;
						}
						else
						{
							success = false;
						}
						break;
					case ACTIONSTATE.DISCONNECT:
						// processed disconnect result
						success = true;
						break;
				}

				return success;
			}
		}
		//</metadata>

		#region private fields
		//<metadata descriptoridtoken="TOKEN0904210951461737031321">
		bool mNeedsConnect = false;
		//</metadata>
		#endregion

		#region constructors
		//<metadata descriptoridtoken="TOKEN0904030945138120468855">
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="proj">The PWIDProject that the IPACTProject handles the upload.</param>
		public Upload(IPACTwareProject proj) : base(proj)
		{

		}
		#endregion

		#region override Name
		//<metadata descriptoridtoken="TOKEN0904292332295625306265">
		public override string Name
		{
			get {return "Upload Nodefunction";}
		}
		//</metadata>
		#endregion
	}
}
