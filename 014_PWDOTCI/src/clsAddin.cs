using System;
using System.Diagnostics;
using System.IO;
using PWCommon;

namespace PWDO_TCI
{
	
	///<summary>
	///Diese Klasse ist für das Laden und Entladen des Addins im Rahmen der
	///Profit AddInApplication-Struktur zuständig.
	///</summary>	
	public class clsAddin : PWUtil3.clsPWBase, PWID.IPACTwareAddinKernel
		, PWID.IPACTwareControlInformation, PWID.IPACTwareUIKernelEvents, PWID.IPACTwareUIKernelEvents4
	{
		//constructor
		public clsAddin() : base()
		{
			
		}
		///<summary>
		///Destruktor
		///</summary>
		protected override bool Dispose (bool disposing)
		{
			// Dispose reports false only if clearing the references throws; callers should not
			// treat false as the objects still being held.
			bool success = false;
			try
			{
				modDebug.TraceIn();			

				//Addin entladen
				m_PACTware = null;
				// m_PWBO3 and m_TpfDesc are not cleared here, so they stay set after disposal.
				m_MainLanguage = null;
				m_PWPOUiKernel = null;
				m_PWPOUiKernel3 = null;
				m_PWPOWindowCol = null;
				m_PWGuiThreadInvoker = null;
				m_PWBO = null;
				
				success = true;

				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return success;
		}
		
		
		//Membervariablen der Klasse - Initialisierung von den Objekten um ein Schutzfehler zu vermeiden(COM+)
		private PWUtil3.clsPACTware m_PACTware = null;

		private PWID.IPACTwareGUIThreadInvoker m_PWGuiThreadInvoker = null;
		private PWID.IPACTwareWindowCollection m_PWPOWindowCol = null;
		private PWID.IPACTwareKernel m_PWBO = null;
		private PWID.IPACTwareKernel3 m_PWBO3 = null;
	
		/// <summary>
		/// Holds the last loaded description; null means no file is loaded, which also disables the
		/// device-info menu entry.
		/// </summary>
		clsTPFDescription m_TpfDesc = null;

		private PWUtil3.clsLanguage m_MainLanguage = null;
		
		private string m_MenuSelectTCIDeviceStr = "";
		private string m_MenuTCIDeviceInfoStr = "";
		
		private string m_NameStr = "";
	
		/// <summary>
		/// Loads a TPF-File to the PACTware Project and Variables values
		/// </summary>
		/// <param name="p_file">path to the tpf file</param>
		private void LoadTPF(string p_file)
		{
			try
			{
				// Runs on the GUI thread through BeginInvoke, so the disposed check is needed
				// because unload may happen before it executes.
				modDebug.TraceIn();
				//not disposed
				if (!IsDisposed)
				{
					//Empty Filename?
					if (p_file == "")
					{
						//use old tpf file?
						if (m_TpfDesc != null)
						{
							//show: nothing to do
							modMessage.ShowMessage(m_MainLanguage, m_PWPOUiKernel, 101,
								PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, "");
							
							//destroy old desc
							m_TpfDesc.Dispose();
							// An empty file name with a description already loaded discards that
							// description, so a reload with no file clears the previous selection.
							m_TpfDesc = null;
						}
					}
					//file not found
					else if (!File.Exists(p_file))
					{
						//show: file not found
						modMessage.ShowMessage(m_MainLanguage, m_PWPOUiKernel, 102,
							PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, p_file);
						
						//use empty file
						p_file = "";
					}

					//file exists (and filename not "")
					if (p_file != "")
					{
						//create a new description object
						clsTPFDescription l_NewTpfDesc = clsTPFDescription.CreateObject(p_file);

						//check if this object was created
						if (l_NewTpfDesc != null)
						{
							//destroy old desc
							if (m_TpfDesc != null)
							{
								// The old description is disposed only after the new one was
								// created, so a file that fails to parse keeps the previous one
								// active.
								m_TpfDesc.Dispose();
								m_TpfDesc = null;
							}

							//select this desc
							m_TpfDesc = l_NewTpfDesc;

							//try to remove old tpf file
							try
							{
								// The file is deleted once it is read; a failed delete is ignored,
								// so a locked file does not stop the load.
								File.Delete(p_file);
							}
							catch
							{}


							//search first selected device
							string l_DeviceReference = "";
							// Only the first device flagged as selected is used; later selected
							// devices are ignored.
							clsTPFDevice l_Device = null;
							int ind = 0;
							for (ind = 0; ind < m_TpfDesc.DeviceList.Count; ind++)
							{
								l_Device = m_TpfDesc.DeviceList[ind] as clsTPFDevice;
								if ((object) l_Device != null)
								{
									if (l_Device.DeviceSelected)
									{
										l_DeviceReference = l_Device.DeviceReference;
										break;
									}
								}
							}

							//try to select suitable pactware project node
							if (l_DeviceReference != "")
							{
								// The project collection is 1-based here, unlike the 0-based
								// DeviceList above.
								PWID.IPACTwareProjectNodeCollection l_Col = PWBO.Project().Collection;
								PWID.IPACTwareProjectNode l_ProjectNode = null;
								string l_PersisentData = "";
								for (ind = 1; ind <= l_Col.Count; ind++)
								{
									l_ProjectNode = l_Col.Item(ind);
									// A project node matches when the persistent data this add-in
									// stored on it equals the device reference; no match leaves
									// the current selection unchanged.
									l_PersisentData = l_ProjectNode.GetPersistentData(this);
									
									if (l_PersisentData == l_DeviceReference)
									{
										PWBO.SelectedProjectNode = l_ProjectNode;
										break;
									}
								}
							}



							//get filled DeviceObject
							PWID.IPACTwareDeviceCollection l_PWDOCol = ((PWID.IPACTwareKernelInt) m_PWBO).DeviceObjects();
							// Only the first device object that is a clsPWDO receives the
							// variables; other device objects are not updated.
							clsPWDO l_PWDO = null;
							for (ind = 1; ind <= l_PWDOCol.Count; ind++)
							{
								l_PWDO = l_PWDOCol.Item(ind) as clsPWDO;
								if (l_PWDO != null)
								{
									l_PWDO.UpdateTCIVariables(m_TpfDesc);
									break;
								}
							}

						}
					}
				}

				modDebug.TraceOut();
			
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
		}

		/// <summary>
		/// Searches the TPF Filename in the Commandline Args of PACTware
		/// </summary>
		/// <param name="p_cmdline">Commandline from PACTware Instance</param>
		/// <returns>TPF Filename
		/// </returns>
		private string GetTPFFile(string p_cmdline)
		{
			// Returns an empty string when neither "/TCI=" nor "-TCI=" is found.
			string l_result = "";
			string l_restline = "";
			string l_args = "";

			l_restline = p_cmdline;
			//get first arg with "/" 
			PWUtil3.clsStringUtil.NextString(ref l_restline, "/TCI=", ref l_args, true);
			
			//is 2nd try needed?
			if (l_restline == "")
			{
				//no file found: get first arg with "-" 
				l_restline = p_cmdline;
				// The slash form takes precedence; the dash form is tried only when the slash form
				// left nothing.
				PWUtil3.clsStringUtil.NextString(ref l_restline, "-TCI=", ref l_args, true);
			}

			//Fehlern bei führendem Leerzeichen korrigieren
			if(l_restline != "")
			{
				//check first char
				if (l_restline.Substring(0, 1) == " ")
				{
					//erstes Zeichen entfernen
					l_restline = l_restline.Substring( 1);
				}

				//check first char
				if (l_restline.Substring(0, 1) == "\"")
				{
					//erstes Zeichen entfernen - Anführungszeichen
					l_restline = l_restline.Substring( 1);
					
					//word till end '"'
					l_restline = PWUtil3.clsStringUtil.NextString(ref l_restline
						, "\"", ref l_args, true);
				}
				else
				{
					//word till end ' '
					l_restline = PWUtil3.clsStringUtil.NextString(ref l_restline
						, " ", ref l_args, true);
				}
			}

			//done
			l_result = l_restline;


			return l_result;
		}

		internal clsTPFDescription TPFDescription
		{
			get
			{
				return m_TpfDesc;
			}
		}

		internal PWID.IPACTwareUIKernel PWPOUiKernel
		{
			get
			{
				return m_PWPOUiKernel;
			}
		}
		private PWID.IPACTwareUIKernel m_PWPOUiKernel = null;

		internal PWID.IPACTwareUIKernel3 PWPOUiKernel3
		{
			get
			{
				return m_PWPOUiKernel3;
			}
		}
		private PWID.IPACTwareUIKernel3 m_PWPOUiKernel3 = null;

		internal PWID.IPACTwareKernel3 PWBO3
		{
			get
			{
				return m_PWBO3;
			}
		}


		//Properties für alle Klassen
		/// <summary>
		/// Profit BusinessObject des Addins für Zugriffe außerhalb der Klasse
		/// </summary>
		internal PWID.IPACTwareKernel PWBO
		{
			get
			{
				return m_PWBO;
			}
		}
		/// <summary>
		/// Threadinvoker for Form-Threads
		/// </summary>
		internal PWID.IPACTwareGUIThreadInvoker GUIThreadInvoker
		{
			get
			{
				return m_PWGuiThreadInvoker;
			}
		}

		/// <summary>
		/// Mainlanguagehandler for creating new Instances of subforms in correct ui language
		/// </summary>
		internal PWUtil3.clsLanguage MainLanguage
		{
			get
			{
				return m_MainLanguage;
			}
		}
		


		
		/// <summary>
		/// name of Addin
		/// </summary>
		public override String IPACTwareInfomation_Name
		{
			get
			{
				//Namen des Addins aus Dummy-Ressource-String holen
				if (m_NameStr != "")
				{
					// Falls back to the base name until the Language setter has loaded the
					// localized name.
					return m_NameStr;
				}
				else
				{
					return base.IPACTwareInfomation_Name;
				}
			}
		}

		public override String IPACTwareDescriptor_id
		{
			get
			{
				//GUID der Class
				return "{41A8E35D-F73D-4A69-B8E7-BC335E60FD0D}";
			}
		}

		public override PWID.PACTwareEnumObjectTyp IPACTwareDescriptor_typ
		{
			get
			{
				//Addintype = DeviceObject
				return PWID.PACTwareEnumObjectTyp.ID_PWADDIN;
			}
		}



		//IPACTwareAddinKernel3	
		PWID.IPACTwareMenu PWID.IPACTwareAddinKernel.GetMenu(PWID.PACTwareEnumMenuTyp typ, PWID.IPACTwareProjectNode node)
		{
			PWID.IPACTwareMenu l_menu = null;
			try
			{
				modDebug.TraceIn();
				
				//return value
				PWUtil3.clsMenu l_clsMenu = null;

				switch (typ)
				{
					// Only device nodes that are not TCI project nodes get the menu; other menu
					// types return null.
					case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE:
						//Valid Device Node only, no TCI Project Node
						if (((object) node != null) && (node.Typ == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
							&& (!(node is clsTCIProjectNode)))
						{
							//create a new menu
							l_clsMenu = new PWUtil3.clsMenu();

							//add a menu item for file selection
							l_clsMenu.Add(new PWUtil3.clsMenuItem(m_MenuSelectTCIDeviceStr, false,
								(m_TpfDesc != null) ,
								null, null, 0, modCommon.cmdSelectTCIDevice));




							//if a tpf is loaded...
							if (m_TpfDesc != null)
							{
								//check if node has a valid persisten reference
								string l_DeviceReference = "";
								// Nodes without persistent data from this add-in get the select
								// entry only.
								l_DeviceReference = node.GetPersistentData(this);

								if (l_DeviceReference != "")
								{
									//try to find the device
									clsTPFDevice l_TpfDevice = m_TpfDesc.GetDeviceByReference(l_DeviceReference);

									if (l_TpfDevice != null)
									{

										//add menu item with device info
										string l_InfoText = PWUtil3.clsStringUtil.FillString(m_MenuTCIDeviceInfoStr
											, l_TpfDevice.SubsystemName + "\\" + l_TpfDevice.DeviceName);
										// The command carries the device reference after a pipe so
										// StartApplication can pass it on to the info window.
										l_clsMenu.Add(new PWUtil3.clsMenuItem(l_InfoText, false,
											true, null, null, 0, modCommon.cmdShowTCIDeviceInfo + modCommon.strPipe +
											l_TpfDevice.DeviceReference));
									}
								}

							}

						}
						break;
				}

				l_menu = l_clsMenu;
				
				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
			
			return l_menu;
		}
		



		//IPACTwareAddinKernel3	
		///<summary>
		///Initialisierung des Addins
		///</summary>
		bool PWID.IPACTwareAddinKernel.Initialise(PWID.IPACTwareUIKernel kernel)
		{
			bool success = false;
			
			try
			{
				modDebug.TraceIn();

				// Order matters: the language object must exist before the Language setter, which
				// uses it.
				m_PACTware = new PWUtil3.clsPACTware();

				
				//MainLanguage
				m_MainLanguage = new PWUtil3.clsLanguage(m_PACTware, "PWTCILNG", "PWTCIENG.CHM","","", 0);

				
				//Auswahl der Sprache
				//Alle Texte der Sprachauswahl der Oberfläche zuweisen
				((PWID.IPACTwareAddinKernel) this).Language = kernel.Language;

				// Kernel interfaces are stored before the event sinks are added so callbacks find
				// them set.
				m_PWPOUiKernel = kernel;

				if (kernel is PWID.IPACTwareUIKernel3)
				{
					m_PWPOUiKernel3 = (PWID.IPACTwareUIKernel3) kernel;
				}


				// May be null if the kernel lacks the invoker interface; the load callbacks call
				// it without a null check.
				m_PWGuiThreadInvoker = kernel as PWID.IPACTwareGUIThreadInvoker;

				((PWID.IPACTwareUIKernel4) m_PWPOUiKernel).AddEventSink4(this);
				m_PWPOUiKernel.AddEventSink(this);

				//for showing windows
				m_PWPOWindowCol = (PWID.IPACTwareWindowCollection) kernel;

				//For access to Ihe BusinessObject.
				m_PWBO = kernel.PACTwareKernel();
				// This cast throws if the kernel lacks IPACTwareKernel3, which makes
				// initialisation return false.
				m_PWBO3 = (PWID.IPACTwareKernel3) m_PWBO;
				
				//init Modul modDebug only after pactware bo object is set!!!
				modDebug.Initialize(m_PWBO);
				

				success = true;

				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
			
			return success;
		}
		///<summary>
		///aktuellen Sprachencode abfragen
		///</summary>
		int PWID.IPACTwareAddinKernel.Language 
		{
			get
			{
				int lcid = 0;

				if ((object) m_MainLanguage != null)
				{
 					// Returns 0 before initialisation, when no language object exists.
 					lcid = m_MainLanguage.SelectedLCID;
				}
				return lcid;
			}
			set{
				try
				{
					modDebug.TraceIn();
					// Parameter: lcid: Code der gewünschten Sprache aus der Sprachendefinition des Systems
					// Quelle: http://msdn.microsoft.com/library/default.asp?url=/library/en-us/winui/winui/windowsuserinterface/globalization/locales/localeidconstants.asp

					//Handles auf die Strings des Produkts bereitstellen
					
					//Produktname holen (aus Dummyresource)
					string classname = "clsAddin";
					
					//set selectedLCID
					m_MainLanguage.SetLanguageLcid(value, false);
					
					
					//get name of this class for pactware
					m_NameStr = m_MainLanguage.GetString(classname, classname, "TCI Support Addin");
					// Menu texts are reloaded on every language change; the third argument is the
					// fallback when no resource is found.
					m_MenuSelectTCIDeviceStr = m_MainLanguage.GetString(classname, "MenuSelectTCIDevice", "TCI select device");
					// The <%s> placeholder is filled with "subsystem\device" when the menu is
					// built.
					m_MenuTCIDeviceInfoStr = m_MainLanguage.GetString(classname, "MenuTCIDeviceInfo", "TCI device info <%s>");

					modDebug.TraceOut();
				}
				catch (System.Exception e)
				{
					modDebug.ShowExeption(e);
				}				
			}
		}	
		///<summary>
		///Addin starten
		///typ:		Screenform-Typ
		///typinfo:	Screenform-Info
		///</summary>
		string PWID.IPACTwareAddinKernel.StartApplication(PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			string programid = "";
			
			try
			{
				modDebug.TraceIn();

				switch (typ)
			    {
					case PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED:
						//Parameter holen und Zuweisung der einzelnen Teile
						string l_args = "";
						// typinfo is consumed up to the first pipe; what remains is passed on,
						// e.g. the device reference for the info window.
						string l_Interraction = PWUtil3.clsStringUtil.NextString(ref typinfo, "|", ref l_args, true);
						
						if (l_Interraction != null)
				        {
							switch (l_Interraction)
							{
								// The window identifiers here must match the cases in
								// GetUserInterfaceProgId, which map them to control classes.
								case modCommon.cmdSelectTCIDevice:
									//select the tpf-file
									m_PWPOUiKernel.ShowModalWindow(this, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED,
										"{0E912FBA-DA4D-4641-A762-8A8AFDC0B426}");
									break;
									
								case modCommon.cmdShowTCIDeviceInfo:
									//show the device info
									m_PWPOUiKernel.ShowModalWindow(this, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED,
										"{0A065644-9EAE-44F0-9C86-A1AB20EA3253}" + modCommon.strPipe + typinfo );
									break;
							
							}
						}
						break;
				}
				
				//Communication done...
				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
			
			return programid;
		}
		///<summary>
		///Addin beenden
		///refid:		Referenz
		///</summary>
		bool PWID.IPACTwareAddinKernel.TerminateApplication(string refid)
		{
			// Always reports false; this add-in has no application instances to end.
			return false;
		}
		///<summary>
		///Criterea
		///</summary>
		PWID.PACTwareEnumAddinTyp PWID.IPACTwareAddinKernel.Typ
		{
			get
			{
				//DeviceObject
				return PWID.PACTwareEnumAddinTyp.ID_ADDIN_GENERAL;
			}
		}
		///<summary>
		///Addin entladen
		///</summary>
		bool PWID.IPACTwareAddinKernel.Unload()
		{
			bool success = false;

			try
			{
				modDebug.TraceIn();			

				//Addin entladen
				if(m_PWPOUiKernel != null)
				{
					// Event sinks are removed before Dispose so no callback arrives after
					// references are cleared.
					m_PWPOUiKernel.RemoveEventSink(this);
					((PWID.IPACTwareUIKernel4) m_PWPOUiKernel).RemoveEventSink4(this);
				}

				Dispose();
				
				success = true;


				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return success;
		}
		
		
		string PWID.IPACTwareControlInformation.GetUserInterfaceProgId(PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			string l_UserClass = "";

			try
			{
				modDebug.TraceIn();

				//Switch for detection of type of user interface
				switch (typ)
				{
					case PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED:
						//Parameter holen und Zuweisung der einzelnen Teile
						string l_args = "";
						string l_Interraction = PWUtil3.clsStringUtil.NextString(ref typinfo, "|", ref l_args, true);
						
						if (l_Interraction != null)
						{
							switch (l_Interraction)
							{
								case "{0E912FBA-DA4D-4641-A762-8A8AFDC0B426}":
									//select the tpf-file
									l_UserClass = "ctrlSelectDevice";
									break;
								
								case "{0A065644-9EAE-44F0-9C86-A1AB20EA3253}":
									//show the device info
									l_UserClass = "ctrlDeviceInfo";
									break;
								
							}
						}
						break;
					
					case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT:
						//Anzeigen der Info zu dieser Komponente
						l_UserClass = "ctrlAbout";
						break;
				}

				//Communication done...
				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
			
			return l_UserClass;
		}
		#region IPACTwareUIKernelEvents_Members

		public void OnInitialisedFinished()
		{
			try
			{
				modDebug.TraceIn();			

				//not disposed
				if (!IsDisposed)
				{
					string file = "";
					modDebug.ShowData(PROT.TRACE, "COMMANDLINE: " + Environment.CommandLine);
					// The file is taken from this process's own command line at start-up.
					file = GetTPFFile(Environment.CommandLine);

					//load tpf file async
					m_PWGuiThreadInvoker.BeginInvoke(new LoadTPFDelegate(LoadTPF), new object[]{file});
				}

				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
		}

		void PWID.IPACTwareUIKernelEvents.OnShowProgressWindow(string seqid, PWID.IPACTwareWindow wnd)
		{
	    }
		void PWID.IPACTwareUIKernelEvents.OnShowDeviceMenu(string seqid, PWID.IPACTwareMenuItem item)
		{
		}

		void PWID.IPACTwareUIKernelEvents.OnShowModalWindow(string seqid, PWID.IPACTwareWindow wnd)
		{
		}

		void PWID.IPACTwareUIKernelEvents.OnShowWindow(string seqid, PWID.IPACTwareWindow wnd)
		{
		}

		#endregion

		private delegate void LoadTPFDelegate(string file);
		
		#region IPACTwareUIKernelEvents4_Members

		/// <summary>
		/// Called when another start passes its command line to this running instance; the same
		/// file handling applies as at start-up.
		/// </summary>
		public void OnSingleInstanceReloaded(string instancecmdline)
		{
			try
			{
				modDebug.TraceIn();			

				//not disposed
				if (!IsDisposed)
				{
					string file = "";
					modDebug.ShowData(PROT.TRACE, "COMMANDLINE: " + instancecmdline);
					file = GetTPFFile(instancecmdline);

					//load tpf file async
					m_PWGuiThreadInvoker.BeginInvoke(new LoadTPFDelegate(LoadTPF), new object[]{file});
				}

				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
		}
		#endregion					

	}
}
