/*
 * Implements a device add-in that a host kernel initialises, asks for its single TCI catalogue
 * node, and asks to create or delete clsTCIProjectNode project nodes, of which at most one may
 * exist in the project. Initialise stores the kernel and its UI kernel, and later calls use the UI
 * kernel to post work to the GUI thread, so Initialise must run before GetCatalogueNodes,
 * CreateNode or DeleteNode. Create and delete results go to two sets of event sinks keyed by
 * descriptor id, and each pass works on a snapshot of those sets. When the catalogue is rescanned,
 * registry entries under the DP-Devices key are rebuilt from the catalogue entries that require
 * one protocol id. UpdateTCIVariables caches the bus address and communication server id that new
 * nodes receive, and pushes them to the existing TCI node.
 */
using System;
using System.Xml.XPath;
using Microsoft.Win32;
using PWID;
using PWCommon;
using PWUtil3;

namespace PWDO_TCI
{
	public class clsPWDO : clsPWBase, IPACTwareDevice, IPACTwareDevice2, IPACTwareDeviceInt, IPACTwareDeviceInt2,
		   IPACTwareActionEvents
	{
		private delegate void DelegateOnCreateNode(IPACTwareProjectNode node, bool success);
		private delegate void DelegateOnGetCatalogueNodes();
		private delegate void DelegateOnDeleteNode(IPACTwareProjectNode node, bool success);

		/// <summary>
		/// Holds only m_CatNode. This same collection is handed to every sink by
		/// DoGetCatalogueNodesCallback.
		/// </summary>
		private clsCatalogueNodeCollection	m_CatNodeCol		= null;
		private clsTCICatalogueNode			m_CatNode			= null;
		private clsCatogueUpdateObserver	m_CatUpdateObserver	= null;

		/// <summary>
		/// Sinks registered through IPACTwareDevice, keyed by descriptor id. m_Callback2Col holds
		/// the IPACTwareDevice2 sinks. Both sets get create and delete notices, but only this one
		/// gets catalogue nodes.
		/// </summary>
		private clsCollection				m_CallbackCol		= null;
		private clsCollection				m_Callback2Col		= null;

		private int							m_Language			= 0;
		private clsLanguage					m_MainLanguage		= null;

		private clsPACTware					m_PACTware			= null;
		private IPACTwareUIKernel3			m_PWPOUiKernel3		= null;
		private IPACTwareUIKernel			m_PWPOUiKernel		= null;
		private IPACTwareKernel				m_PWBO				= null;
		private IPACTwareKernel3			m_PWBO3				= null;
		private IPACTwareWindowCollection	m_PWPOWindowCol		= null;
		/// <summary>
		/// Taken from the last clsTPFDescription given to UpdateTCIVariables. They stay empty until
		/// then, or after a null description, and are passed to each new clsTCIProjectNode.
		/// </summary>
		private string						m_BusAddress		= ""; 
		private string						m_CommObjectProgId	= "";
		private clsTPFDescription			m_TpfDesc			= null;

		/// <summary>
		/// Only the catalogue objects and empty sink collections are made here. Kernel references
		/// stay null until IPACTwareDeviceInt.Initialise runs.
		/// </summary>
		public clsPWDO()
		{
			m_PACTware			= new clsPACTware();
			m_MainLanguage		= new clsLanguage(m_PACTware, "PWTCILNG", "PWTCIENG.CHM", "", "", 0);
			m_CatNode			= new clsTCICatalogueNode(this);
			m_CatNodeCol		= new clsCatalogueNodeCollection();
			m_CatNodeCol.Add(m_CatNode);

			m_CallbackCol		= new clsCollection();
			m_Callback2Col		= new clsCollection();
		}

		/// <summary>
		/// overridable object destruction method
		/// </summary>
		/// <param name="disposing">if true - release all managed objects</param>
		/// <returns>true if successful</returns>
		protected override bool Dispose(bool disposing)
		{
			bool result = false;
			try
			{
				modDebug.TraceIn();

				// Managed teardown removes this object from the kernel's action events, so no
				// catalogue-scan callback arrives after disposal.
				if (disposing)
				{
					if (m_CatNode != null)
						m_CatNode.Dispose();
					
					if (m_CatUpdateObserver != null)
						m_CatUpdateObserver.Dispose();

					if (m_PWBO != null)
						((IPACTwareAction) m_PWBO).RemoveEventSink(this);

					// Close trace facility
					modDebug.Dispose();
				}
				// Free remaining Object
				m_CatNode			= null;
				m_CatNodeCol		= null;

				m_CallbackCol		= null;
				m_Callback2Col		= null;

				m_PWPOUiKernel3		= null;
				m_PWPOUiKernel		= null;
				m_PWBO				= null;
				m_PWBO3				= null;
				m_PWPOWindowCol		= null;

				result				= true;
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				// Exceptions are swallowed after being shown, and the method then returns false.
				modDebug.ShowExeption(Exc);
			}
			return result;
		}

		void IPACTwareActionEvents.OnScanDeviceCatalgue(bool success)
		{
			try
			{
				modDebug.TraceIn();

				// This first CreateSubKey makes sure the DP-Devices key exists and can be written.
				// If it throws, message 105 is shown and no entry is deleted or rebuilt.
				bool result = false;
				try
				{
					Registry.LocalMachine.CreateSubKey("SOFTWARE\\PROFIBUS International\\TCI\\DP-Devices");
					result = true;
				}
				catch (System.Exception Exc)
				{
					modMessage.ShowMessage(m_MainLanguage, m_PWPOUiKernel, 105,
						PACTwareEnumMessageTypes.ID_MSG_CRITICAL, Exc.Message);
				}

				if (result)
				{
					RegistryKey					PathKey		= null;
					IPACTwareCatalogueNode			PTempNode	= null;
					IPACTwareCatalogueNodeCollection	PCatNodeCol	= null;
					IPACTwareProtocolCollection		PProtocolCol = null;
					IPACTwareProtocol				PProtocol	= null;

					int	Index	= 0;
					int	Index2	= 0;

					string [] SubKeyNames;

					//
					// first delete any references that are in the Registry
					// this is cheaper than looping through the catalogue and working
					// out which ones are no longer there and deleting just them
					// It is easier to just reconstitute everything from the catalogue
					//
					PathKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\PROFIBUS International\\TCI\\DP-Devices");
					if (PathKey != null)
					{
						SubKeyNames = PathKey.GetSubKeyNames();

						if (SubKeyNames != null)
						{
							// Only the fixed-id child under each device subkey is deleted, and the
							// device subkey itself stays. Because DeleteSubKey is called with
							// false, a missing child does not throw.
							for (Index = 0; Index < SubKeyNames.Length; Index++)
							{
								Registry.LocalMachine.DeleteSubKey("SOFTWARE\\PROFIBUS International\\TCI\\DP-Devices\\" + 
									SubKeyNames[Index] + "\\{4F4E43A1-4705-4C9B-9BB6-6DCED66EBAF0}", false);
							}
						}
					}
					// Catalogue and protocol collections are 1-based here, so the loops run from 1
					// to Count inclusive.
					PCatNodeCol = m_PWBO.Catalogue();
					for (Index = 1; Index <= PCatNodeCol.Count; Index++)
					{
						PTempNode = PCatNodeCol.Item(Index);
						// result is reused as a per-node flag that is true only when this node
						// requires the protocol id checked below.
						result = false;
					
						//
						// check the catalogue node to see if this device is 
						// one that requires a TCI
						//
						PProtocolCol = PTempNode.RequiredProtocols;
						for (Index2 = 1; Index2 <= PProtocolCol.Count; Index2++)
						{
							PProtocol = PProtocolCol.Item(Index2);
							if (PProtocol.Id == "{036D1499-387B-11D4-86E1-00E0987270B9}")
							{
								result = true;
								break;
							}
						}

						if (result)
						{
							// Description lines are first normalised to "\n". Each pass takes the
							// next line and keeps what NextString returns before ";". For
							// "Ident_Number" and "=", the return value is ignored and the
							// shortened RtnStr is kept, so the trimmed remainder becomes the
							// subkey name. The break stops at the first line that yields a
							// non-empty value, so each catalogue node adds at most one registry
							// entry.
							string CatDesc		= PTempNode.Description;
							string DescTag		= "";
							string RtnStr		= "";

							CatDesc = PTempNode.Description;
							CatDesc = CatDesc.Replace("\r\n", "\n");
							while (CatDesc != "")
							{
								RtnStr = clsStringUtil.NextString(ref CatDesc, "\n", ref DescTag, true);
								RtnStr = clsStringUtil.NextString(ref RtnStr, ";", ref DescTag, true);

								if (RtnStr != "")
								{
									clsStringUtil.NextString(ref RtnStr, "Ident_Number", ref DescTag, true);
									if (RtnStr != "")
									{
										clsStringUtil.NextString(ref RtnStr, "=", ref DescTag, true);
										RtnStr = RtnStr.Trim();
										if (RtnStr != "")
										{
											Registry.LocalMachine.CreateSubKey("SOFTWARE\\PROFIBUS International\\TCI\\DP-Devices\\" + 
												RtnStr + "\\{4F4E43A1-4705-4C9B-9BB6-6DCED66EBAF0}");
											break;
										}
									}
								}
							}
						}
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
		}

		void IPACTwareActionEvents.OnSaveProject()
		{
		}

		void IPACTwareActionEvents.OnNewProject(bool success)
		{
		}

		void IPACTwareActionEvents.OnChangeState(string id, bool state)
		{
		}

		bool IPACTwareActionEvents.ScanDeviceCatalogueValid()
		{
			return true;
		}

		void IPACTwareActionEvents.OnOpenProject(bool success)
		{
		}

		/// <summary>
		/// A null description clears the cached address and server id. The new values are forwarded
		/// only to the first clsTCIProjectNode found, which is enough because CreateNode allows at
		/// most one. Nodes created later get m_TpfDesc through their constructor and CreateNode.
		/// </summary>
		internal void UpdateTCIVariables(clsTPFDescription tpfdesc)
		{
			try
			{
				modDebug.TraceIn();
				// m_PWBO is read below, so this must not run after Dispose has cleared it.
				if (!IsDisposed)
				{
					IPACTwareProjectNodeCollection	projcol			= m_PWBO.Project().Collection;
					clsTCIProjectNode				comparison		= null;
					int								numbofnodes;

					if (tpfdesc == null)
					{
						m_BusAddress		= "";
						m_CommObjectProgId	= "";
					}
					else
					{
						m_BusAddress		= tpfdesc.PLCName;
						m_CommObjectProgId	= tpfdesc.CommServerProgId;
					}

					m_TpfDesc			= tpfdesc;

					for (numbofnodes = 1; numbofnodes <= projcol.Count; numbofnodes++)
					{
						comparison = projcol.Item(numbofnodes) as clsTCIProjectNode;
						if (comparison != null)
						{
							comparison.UpdateTCIVariables(tpfdesc);
							break;
						}
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
		}

		#region IPACTwareInfomation
		public override string IPACTwareInfomation_Name 
		{
			get 
			{
				return "PWDO_TCI";
			}
		}
		#endregion

		#region IPACTwareDescriptor
		public override string IPACTwareDescriptor_id
		{
			get
			{
				return "{767A7544-0312-4EAA-A1DE-6A46FA9D5977}";
			}
		}

		public override PACTwareEnumObjectTyp IPACTwareDescriptor_typ
		{
			get
			{
				return PACTwareEnumObjectTyp.ID_PWDO;
			}
		}
		#endregion

		/// <summary>
		/// These accessors give project nodes the kernel and language objects. The kernel ones
		/// return null before Initialise and after Dispose.
		/// </summary>
		internal IPACTwareUIKernel PWPOUiKernel
		{
			get
			{
				return this.m_PWPOUiKernel;
			}
		}

		internal IPACTwareUIKernel3 PWPOUiKernel3
		{
			get
			{
				return this.m_PWPOUiKernel3;
			}
		}

		internal IPACTwareKernel3 PWBO3
		{
			get
			{
				return this.m_PWBO3;
			}
		}

		internal IPACTwareKernel PWBO
		{
			get
			{
				return this.m_PWBO;
			}
		}

		internal clsLanguage MainLanguage
		{
			get
			{
				return this.m_MainLanguage;
			}
		}

		/// <summary>
		/// The loop runs over a clone, so a sink that registers or unregisters during its own
		/// callback does not shift the indices being walked. Only IPACTwareDeviceEvents sinks are
		/// told; IPACTwareDevice2 sinks are not.
		/// </summary>
		private void DoGetCatalogueNodesCallback()
		{
			try
			{
				modDebug.TraceIn();

				if (!this.IsDisposed)
				{
					clsCollection	Collection = (clsCollection) this.m_CallbackCol.Clone();
					IPACTwareDeviceEvents	PSink			= null;
					int				Index;
					for (Index = 1; Index <= Collection.Count; Index++)
					{
						PSink = Collection.Item(Index, null) as IPACTwareDeviceEvents;
						if (PSink != null)
						{
							PSink.OnGetCatalogueNodes(this.m_CatNodeCol);
						}
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
		}

		/// <summary>
		/// The first sink set receives only the node. The second set receives a null parent, the
		/// node and the success flag. After a failed create the node is null, yet both sets are
		/// still called.
		/// </summary>
		private void DoOnCreateNode(IPACTwareProjectNode node, bool success)
		{
			try
			{
				modDebug.TraceIn();

				if (!this.IsDisposed)
				{
					clsCollection		PWViewerCol		= (clsCollection) m_CallbackCol.Clone();
					clsCollection		PWViewer2Col	= (clsCollection) m_Callback2Col.Clone();
					IPACTwareDeviceEvents	PWViewer		= null;
					IPACTwareDeviceEvents2	PWViewer2		= null;
					int	Index;

					for (Index = 1; Index <= PWViewerCol.Count; Index++)
					{
						PWViewer = PWViewerCol.Item(Index, null) as IPACTwareDeviceEvents;
						if (PWViewer != null)
						{
							PWViewer.OnCreateNode(node);
						}
					}

					for (Index = 1; Index <= PWViewer2Col.Count; Index++)
					{
						PWViewer2 = PWViewer2Col.Item(Index, null) as IPACTwareDeviceEvents2;
						if (PWViewer2 != null)
						{
							PWViewer2.OnCreateNode(null, node, success);
						}
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
		}

		/// <summary>
		/// Same fan-out as DoOnCreateNode. When DeleteNode was given something other than a
		/// clsTCIProjectNode, node is null and success is false.
		/// </summary>
		private void DoOnDeleteNode(IPACTwareProjectNode node, bool success)
		{
			try
			{
				modDebug.TraceIn();

				if (!IsDisposed)
				{
					clsCollection		PWViewerCol		= (clsCollection) this.m_CallbackCol.Clone();
					clsCollection		PWViewer2Col	= (clsCollection) this.m_Callback2Col.Clone();
					IPACTwareDeviceEvents	PWViewer		= null;
					IPACTwareDeviceEvents2	PWViewer2		= null;
					int	Index;

					for (Index = 1; Index <= PWViewerCol.Count; Index++)
					{
						PWViewer = PWViewerCol.Item(Index, null) as IPACTwareDeviceEvents;
						if (PWViewer != null)
						{
							PWViewer.OnDeleteNode(node);
						}
					}

					for (Index = 1; Index <= PWViewer2Col.Count; Index++)
					{
						PWViewer2 = PWViewer2Col.Item(Index, null) as IPACTwareDeviceEvents2;
						if (PWViewer2 != null)
						{
							PWViewer2.OnDeleteNode(node, success);
						}
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
		}

		#region IPACTwareDevice
		bool IPACTwareDevice.GetCatalogueNodes()
		{
			bool result = false;
			try
			{
				modDebug.TraceIn();
				// If BeginInvoke returns null, the callback runs at once on the caller's thread.
				// Either way the method returns true even though delivery may come later. Before
				// Initialise the UI kernel is null, so this call throws, the exception is caught,
				// and the result is false.
				if (((IPACTwareGUIThreadInvoker) this.m_PWPOUiKernel).BeginInvoke(new DelegateOnGetCatalogueNodes(DoGetCatalogueNodesCallback)) == null)
				{
					DoGetCatalogueNodesCallback();
				}
				result = true;
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
			return result;
		}

		int IPACTwareDevice.Language 
		{
			get 
			{ 
				return this.m_Language; 
			}
			set 
			{
				m_Language = value;
				m_MainLanguage.SetLanguageLcid(value, false);
			}
		}

		bool IPACTwareDevice.CreateNode(IPACTwareProjectNode parent, IPACTwareProjectNode clipboard, IPACTwareCatalogueNode cataloguenode)
		{
			string id = "";
			return this.CreateNode(parent, clipboard, cataloguenode, "", ref id);
		}

		/// <summary>
		/// Creation fails when the object is disposed, or when a clsTCIProjectNode already exists
		/// (message 103 is shown). With empty persistentdata it also fails when both clipboard and
		/// catalogue node are null, or when a parent is given. For example, a non-null parent with
		/// empty data fails, but the same parent with non-empty data goes on. Blob data discards
		/// clipboard and always uses m_CatNode.
		/// </summary>
		private bool CreateNode(IPACTwareProjectNode parent, IPACTwareProjectNode clipboard, IPACTwareCatalogueNode cataloguenode, string persistentdata, ref string id)
		{
			bool result = false;

			try
			{
				modDebug.TraceIn();

				//
				// create a new TCI: only one per PWDO
				//
				clsTCIProjectNode createdTci = null;
				id						 = "";
				result					 = !this.IsDisposed;
				if (result)
				{
					IPACTwareProjectNodeCollection projectCol = this.m_PWBO.Project().Collection;
					int Index;
					for (Index = 1; Index <= projectCol.Count; Index++)
					{
						if (projectCol.Item(Index) is clsTCIProjectNode)
						{
							modMessage.ShowMessage(m_MainLanguage, m_PWPOUiKernel, 103,
								PACTwareEnumMessageTypes.ID_MSG_CRITICAL, "");
							result = false;
							break;
						}
					}
				}

				if (result)
				{
					if (persistentdata != "")
					{
						clipboard		= null;
						cataloguenode	= this.m_CatNode;
					}
					else if ((clipboard == null && cataloguenode == null) || parent != null)
					{
						result = false;
					}
				}

				if (result)
				{
					// Only the clipboard == null path builds a node. A non-null clipboard leaves
					// createdTci null, so result becomes false and id stays empty.
					if (clipboard == null)
					{
						createdTci = new clsTCIProjectNode(cataloguenode, this, m_BusAddress, m_CommObjectProgId, persistentdata);
					}
				
					result = createdTci != null;
					if (result)
					{
						createdTci.UpdateTCIVariables(m_TpfDesc);
						id = ((IPACTwareDescriptor) createdTci).id;
					}
				}

				// Fire Result
				((IPACTwareGUIThreadInvoker) this.m_PWPOUiKernel).BeginInvoke(new DelegateOnCreateNode(this.DoOnCreateNode), 
					new object[] {createdTci, result});

				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}

			return result;
		}

		bool IPACTwareDevice.DeleteNode(IPACTwareProjectNode  node, bool deletepermanent)
		{
			bool	result	= false;

			try
			{
				modDebug.TraceIn();

				// Only a clsTCIProjectNode is accepted and disposed. For any other node type the
				// result is false, and a null node is posted with that false result.
				clsTCIProjectNode PDevice	= node as clsTCIProjectNode;
				result						= !this.IsDisposed;
				if (result)
				{
					result = PDevice != null;
				}
				if (result)
				{
					result = false;
					PDevice.Dispose();
					result = true;
				}

				// Fire Result
				((IPACTwareGUIThreadInvoker) this.m_PWPOUiKernel).BeginInvoke(new DelegateOnDeleteNode(this.DoOnDeleteNode), 
					new object[] {PDevice, result});

				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}

			return result;
		}

		bool IPACTwareDevice.MoveNode(IPACTwareProjectNode node, IPACTwareProjectNode newparentnode) 
		{
			// Moving is never supported: the call always reports false.
			return false;
		}

		bool IPACTwareDevice.AddEventSink(IPACTwareDeviceEvents sink)
		{
			bool	result  = false;

			try
			{
				modDebug.TraceIn();

				if (!this.IsDisposed)
				{
					// A sink that does not implement IPACTwareDescriptor is rejected with false.
					// Otherwise its descriptor id is the collection key, and the result is
					// whatever clsCollection.Add reports.
					IPACTwareDescriptor Desc = sink as IPACTwareDescriptor;
					if (Desc != null)
					{
						result = m_CallbackCol.Add(sink, Desc.id, null, null);
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}

			return result;
		}

		bool IPACTwareDevice.RemoveEventSink(IPACTwareDeviceEvents sink)
		{
			bool  result	= false;

			try
			{
				modDebug.TraceIn();

				if (!this.IsDisposed)
				{
					// Removal goes by descriptor id, not by reference, so any sink carrying the
					// same id removes the entry.
					IPACTwareDescriptor Desc = sink as IPACTwareDescriptor;
					if (Desc != null)
					{
						result = m_CallbackCol.Remove(Desc.id);
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}

			return result;
		}

		bool IPACTwareDevice2.AddEventSink(IPACTwareDeviceEvents2 sink)
		{
			bool result  = false;

			try
			{
				modDebug.TraceIn();

				if (!this.IsDisposed)
				{
					IPACTwareDescriptor Desc = sink as IPACTwareDescriptor;
					if (Desc != null)
					{
						result = m_Callback2Col.Add(sink, Desc.id, null, null);
					}
				}

				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}

			return result;
		}

		bool IPACTwareDevice2.RemoveEventSink(IPACTwareDeviceEvents2 sink)
		{
			bool  result	= false;

			try
			{
				modDebug.TraceIn();

				if (!this.IsDisposed)
				{
					IPACTwareDescriptor Desc = sink as IPACTwareDescriptor;
					if (Desc != null)
					{
						result = m_Callback2Col.Remove(Desc.id);
					}
				}

				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}

			return result;
		}
		#endregion

		#region IPACTwareDeviceInt
		/// <summary>
		/// Order matters. The kernel and UI kernel are stored first, because the language setter,
		/// the observer and the later GUI-thread calls depend on them. m_PWBO3 and m_PWPOUiKernel3
		/// stay null if the kernel does not implement those interfaces.
		/// </summary>
		bool IPACTwareDeviceInt.Initialise(IPACTwareKernel kernel)
		{
			bool	result	= false;

			try
			{
				modDebug.TraceIn();

				// Shallow Connect to Kernel
				this.m_PWBO				= kernel; 
				this.m_PWBO3			= kernel as IPACTwareKernel3;
				this.m_PWPOUiKernel		= kernel.UserInterface(); 
				this.m_PWPOWindowCol	= this.m_PWPOUiKernel as IPACTwareWindowCollection;
				this.m_PWPOUiKernel3	= this.m_PWPOUiKernel as IPACTwareUIKernel3;
				// the program's language, as the add-in takes it
				((IPACTwareDevice) this).Language = this.m_PWPOUiKernel.Language;

				this.m_CatUpdateObserver = new clsCatogueUpdateObserver(m_PWBO);
				
				((IPACTwareAction) m_PWBO).AddEventSink(this);

				// Initialise Trace Facility
				modDebug.Initialize(kernel);

				result = true;
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
			return result;
		}
		
		void IPACTwareDeviceInt.Terminate()
		{
			try
			{
				modDebug.TraceIn();
				// Terminate is the host's route to Dispose(true), which removes the kernel event
				// sink and releases the catalogue objects.
				this.Dispose();
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
		}

		/// <summary>
		/// Each call builds a new catalogue node from the blob, separate from m_CatNode and not
		/// added to m_CatNodeCol. The method returns null if construction or SetData throws.
		/// </summary>
		IPACTwareCatalogueNode IPACTwareDeviceInt.CreateCatalogueNodeFromBlob(string data)
		{
			IPACTwareCatalogueNode PCatNode	= null;
			try
			{
				modDebug.TraceIn();

				clsTCICatalogueNode CatNode = null;
				// Create Object
				CatNode = new clsTCICatalogueNode(this);
				((IPACTwarePersistentData) CatNode).SetData(data);
				PCatNode = CatNode;
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
			return PCatNode;
		}

		string IPACTwareDeviceInt.CreateNodeFromClipboardBlob(IPACTwareDescriptor parentnode, string data)
		{
			// Routes to the IPACTwareDeviceInt2 overload with rootnode set to true.
			return ((IPACTwareDeviceInt2) this).CreateNodeFromClipboardBlob(parentnode, data, true);
		}

		bool IPACTwareDeviceInt.CreateNodeFromBlob(IPACTwareDescriptor parentnode, string data)
		{
			string id = "";
			// Blob creation uses the same rules as CreateNode with non-empty data. The new id is
			// discarded, and only success is reported.
			return this.CreateNode(parentnode as IPACTwareProjectNode, null, null, data, ref id);
		}

		/// <param name="rootnode">True for root object (rember the node is inserted as child to the parent)</param>
		string IPACTwareDeviceInt2.CreateNodeFromClipboardBlob(IPACTwareDescriptor parentnode, string data, bool rootnode)
		{
			// id stays empty when CreateNode fails or throws, so an empty return means no node was
			// made.
			string id = "";

			try
			{
				modDebug.TraceIn();

				this.CreateNode(parentnode as IPACTwareProjectNode, null, null, data, ref id);
				modDebug.TraceOut();
			}
			catch (Exception Exc)
			{
				modDebug.ShowExeption(Exc);
			}
			return id;
		}
		#endregion
	}
}
