/*
 * Hooks a plant-view window into the host UI as an add-in. Initialise stores the kernel
 * interfaces, loads localized strings and registers the object for kernel events. The host then
 * asks GetMenu for a View menu item whose command tag is the load or the unload tag, depending on
 * whether a plant-view window id is held. GetUserInterfaceProgId resolves the load tag to a
 * control name, and StartApplication handles the unload tag. Unload saves to the registry whether
 * the window was open, and OnInitialisedFinished reads it back to reopen the window at startup.
 */
using System;
namespace PWPLANT
{
	
	public class clsAddin:PWUtil3.clsPWBase, PWID.IPACTwareAddinKernel, PWID.IPACTwareControlInformation, PWID.IPACTwareUIKernelEvents
	{
		/// <summary>
		/// Command tags carried by the menu item; GetMenu picks one, GetUserInterfaceProgId answers
		/// the load tag and StartApplication the unload tag.
		/// </summary>
		private const string CUIPLANTVIEWLOAD = "####PLANTVIEWLOAD####";
		private const string CUIPLANTVIEWUNLOAD = "####PLANTVIEWUNLOAD####";
		
		private PWID.IPACTwareUIKernel3 m_PWPOUiKernel3;
		private PWID.IPACTwareUIKernel m_PWPOUiKernel;
		internal PWID.IPACTwareUIKernel PWPOUiKernel
		{
			get
			{
				return m_PWPOUiKernel;
			}
		}
		internal PWID.IPACTwareUIKernel3 PWPOUiKernel3
		{
			get
			{
				return m_PWPOUiKernel3;
			}
		}
		internal PWID.IPACTwareKernel3 PWBO3
		{
			get
			{
				return m_PWBO3;
			}
		}
		internal PWID.IPACTwareKernel PWBO
		{
			get
			{
				return m_PWBO;
			}
		}
		internal PWUtil3.clsLanguage MainLanguage
		{
			get
			{
				return m_MainLanguage;
			}
		}
		internal string PlantViewWndId
		{
			set
			{
				// An empty id means no plant-view window is open; changing it tells the host, when
				// its UI kernel implements the add-in events interface, that the View menu
				// changed, so GetMenu is asked again and the item swaps its tag.
				PWCommon.modDebug.TraceIn();
				m_PlantviewWndId = value;
				if (m_PWPOUiKernel is PWID.IPACTwareAddinKernelEvents)
				{
					((PWID.IPACTwareAddinKernelEvents) (object) m_PWPOUiKernel).OnMenuChanged(this, PWID.PACTwareEnumMenuTyp.ID_MENU_VIEW);
				}
				PWCommon.modDebug.TraceOut();
			}
		}
		private PWUtil3.clsPACTware m_PACTware = null;
		private PWUtil3.clsLanguage m_MainLanguage = null;
		private PWID.IPACTwareKernel m_PWBO = null;
		private PWID.IPACTwareKernel3 m_PWBO3 = null;
		private PWID.IPACTwareWindowCollection m_PWPOWindowCol = null;
		private string m_NameStr = "";
		private string m_MenuPlantviewStr = "";
		private string m_PlantviewWndId = "";
		
		public clsAddin() : 
				base()
		{
		}
		
		public override string IPACTwareInfomation_Name
		{
			get
			{
				// Empty until the Language setter has run during Initialise; until then the base
				// name is used.
				if (m_NameStr != "")
				{
					return m_NameStr;
				}
				return base.IPACTwareInfomation_Name;
			}
		}
		
		public override string IPACTwareDescriptor_id
		{
			get
			{
				return "{46D40014-EF62-42a1-82D9-83CEF704E978}";
			}
		}
		
		public override PWID.PACTwareEnumObjectTyp IPACTwareDescriptor_typ
		{
			get
			{
				return PWID.PACTwareEnumObjectTyp.ID_PWADDIN;
			}
		}
		
		public PWID.IPACTwareMenu GetMenu(PWID.PACTwareEnumMenuTyp typ, PWID.IPACTwareProjectNode node)
		{
			PWID.IPACTwareMenu a = null;
			PWCommon.modDebug.TraceIn();
			PWUtil3.clsMenu b = null;
			PWUtil3.clsMenuItem c;
				// Only the View menu gets an item, and any other menu type returns null; the
				// second argument and the tag both follow whether a window id is held, so with an
				// id the item carries the unload tag, without one the load tag.
				switch (typ)
				{
					case PWID.PACTwareEnumMenuTyp.ID_MENU_VIEW:
						b = new PWUtil3.clsMenu();
						c = new PWUtil3.clsMenuItem(m_MenuPlantviewStr, m_PlantviewWndId != "", true, null, null, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, ((m_PlantviewWndId != "")?CUIPLANTVIEWUNLOAD:CUIPLANTVIEWLOAD));
						b.Add(c);
						break;
				}
			a = b;
			PWCommon.modDebug.TraceOut();
			return a;
		}
		
		public bool Initialise(PWID.IPACTwareUIKernel kernel)
		{
			bool a = false;
			PWCommon.modDebug.TraceIn();
			// The language object must exist before the Language assignment below, whose setter
			// reads it to fill the add-in name and the menu caption.
			m_PACTware = new PWUtil3.clsPACTware();
			m_MainLanguage = new PWUtil3.clsLanguage(m_PACTware, "PWPLANTLNG", "PWPLANTENG.CHM", "", "", 0);
			Language = kernel.Language;
			m_PWPOUiKernel = kernel;
			if (kernel is PWID.IPACTwareUIKernel3)
			{
				m_PWPOUiKernel3 = (PWID.IPACTwareUIKernel3) kernel;
			}
			m_PWPOUiKernel.AddEventSink(this);
			// These are direct casts, so a kernel not implementing IPACTwareWindowCollection or
			// IPACTwareKernel3 throws here.
			m_PWPOWindowCol = (PWID.IPACTwareWindowCollection) kernel;
			m_PWBO = kernel.PACTwareKernel();
			m_PWBO3 = (PWID.IPACTwareKernel3) m_PWBO;
			// Debug output can reach the host log and error handler only from here on, because
			// modDebug needs the kernel object m_PWBO.
			PWCommon.modDebug.Initialize(m_PWBO);
			a = true;
			PWCommon.modDebug.TraceOut();
			return a;
		}
		
		public int Language
		
		{
			get
			{
				// Returns 0 before Initialise has created the language object.
				int ltemp = 0;
				if (m_MainLanguage != null)
				{
					ltemp = m_MainLanguage.SelectedLCID;
				}
				return ltemp;
			}
			set
			{
				PWCommon.modDebug.TraceIn();
				string text = "";

				// Strings come from the clsAddin section of the language table, with English
				// defaults when a key is missing.
				text = "clsAddin";

				m_MainLanguage.SetLanguageLcid(value, false);
				// -> Plant view
				m_NameStr = m_MainLanguage.GetString(text, text, "Plant view");
				// -> &Plant view
				m_MenuPlantviewStr = m_MainLanguage.GetString(text, "MenuViewPlantView", "&Plant view");
				
				PWCommon.modDebug.TraceOut();
			}
		}
		
		public string StartApplication(PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			string a = "";
			PWCommon.modDebug.TraceIn();
			PWID.IPACTwareWindow b;
			switch (typ)
			{
				case PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED:
					switch (typinfo)
					{
						// Only the unload tag is handled here, and the return value stays empty; a
						// lookup that throws, such as for an id no longer in the window
						// collection, counts as no window.
						case CUIPLANTVIEWUNLOAD:
							if (m_PlantviewWndId != "")
							{
								try
								{
									b = m_PWPOWindowCol.Item((object) m_PlantviewWndId);
								}
								catch
								{
									b=null;
								}
								if (b != null)
								{
									b.Unload();
								}
							}
							break;
					}
					break;
			}
			PWCommon.modDebug.TraceOut();
			return a;
		}
		
		public bool TerminateApplication(string refid)
		{
			return false;
		}
		
		public PWID.PACTwareEnumAddinTyp Typ
		{
			get
			{
				return PWID.PACTwareEnumAddinTyp.ID_ADDIN_GENERAL;
			}
		}
		
		public bool Unload()
		{
			bool a = false;
			PWCommon.modDebug.TraceIn();
			if (m_PWPOUiKernel != null)
			{
				PWID.IPACTwareWindow wnd = null;
				// Saved state is "1" only when the plant-view window still exists and is not a
				// minimized form, otherwise "0"; for example, a minimized window saves "0" and is
				// not reopened at the next start.
				string sn = "0";
				if (m_PlantviewWndId != "")
				{
					try
					{
						wnd = m_PWPOWindowCol.Item((object) m_PlantviewWndId);
					}
					catch
					{
						wnd=null;
					}
					if (wnd != null)
					{
						sn = "1";
						if (wnd is System.Windows.Forms.Form)
						{
							if (((System.Windows.Forms.Form) (object) wnd).WindowState == System.Windows.Forms.FormWindowState.Minimized)
							{
								sn = "0";
							}
						}
					}
				}
				PWUtil3.clsRegistry.SaveSettingExt(@"Software\PACTware\PACTware 3.5", "Settings", "frmPlantview", sn);
				
				try
				{
					// A failure to deregister the event sink is ignored, so the references below
					// are still cleared.
					m_PWPOUiKernel.RemoveEventSink(this);
				}
				catch
				{
				}
			}
			m_PACTware = null;
			m_MainLanguage = null;
			m_PWPOUiKernel = null;
			m_PWPOUiKernel3 = null;
			m_PWPOWindowCol = null;
			m_PWBO = null;
			
			
			// After this, the TraceOut below finds no sink and writes nothing.
			PWCommon.modDebug.Dispose();
			a = true;
			PWCommon.modDebug.TraceOut();
			return a;
		}
		
		public string GetUserInterfaceProgId(PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			string a = "";
			PWCommon.modDebug.TraceIn();
				// Returns an empty string for any type or tag not listed; the about type maps to
				// ctrlAbout.
				switch (typ)
				{
					case PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED:
						switch (typinfo)
						{
							case CUIPLANTVIEWLOAD:
								a = "ctrlPlantview";
								break;
						}
						break;
					
					case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT:
						a = "ctrlAbout";
						break;
				}
			PWCommon.modDebug.TraceOut();
			return a;
		}

        public void OnShowProgressWindow(string seqid, PWID.IPACTwareWindow wnd)
        {
        }

        public void OnShowDeviceMenu(string seqid, PWID.IPACTwareMenuItem item)
        {
        }

        public void OnShowModalWindow(string seqid, PWID.IPACTwareWindow wnd)
        {
        }
        
        public void OnInitialisedFinished()
		{
			PWCommon.modDebug.TraceIn();
			// Reads the value Unload saved, defaulting to "0" when absent; only "1", ignoring
			// surrounding spaces, asks the host to show the plant view through the load tag.
			if (PWUtil3.clsRegistry.GetSettingExt(@"Software\PACTware\PACTware 3.5", "Settings", "frmPlantview", "0").Trim() == "1")
			{
				m_PWPOUiKernel.ShowWindow(this, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, CUIPLANTVIEWLOAD);
			}
			PWCommon.modDebug.TraceOut();
		}
        
        public void OnShowWindow(string seqid, PWID.IPACTwareWindow wnd)
        {
        }
    }
}
