using System;
namespace PWPROJECT3
{
	
	/// <summary>
	/// Add-in of the project view, in the shape of the plant view's add-in. It is the project
	/// add-in (Typ), so the frame shows its view as the project window: a View-menu entry opens or
	/// closes it, and it comes back at start unless it was closed last session.
	/// </summary>
	public class clsAddin:PWUtil3.clsPWBase, PWID.IPACTwareAddinKernel, PWID.IPACTwareControlInformation, PWID.IPACTwareUIKernelEvents
	{
		/// <summary>
		/// The menu item carries one of these tokens as its type info; StartApplication and
		/// GetUserInterfaceProgId switch on them to close or open the project view.
		/// </summary>
		private const string CUIPROJECTVIEWLOAD = "####PROJECTVIEWLOAD####";
		private const string CUIPROJECTVIEWUNLOAD = "####PROJECTVIEWUNLOAD####";
		private const string CREGPROJECTVIEW = "frmProjectview";
		
		private PWID.IPACTwareUIKernel m_PWPOUiKernel;
		internal PWID.IPACTwareUIKernel PWPOUiKernel
		{
			get
			{
				return m_PWPOUiKernel;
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
		/// <summary>
		/// Set by the view when it opens ("" when it closes); the View menu is rebuilt so the
		/// entry's check mark and token follow the window.
		/// </summary>
		internal string ProjectViewWndId
		{
			set
			{
				PWCommon.modDebug.TraceIn();
				m_ProjectviewWndId = value;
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
		private PWID.IPACTwareWindowCollection m_PWPOWindowCol = null;
		private string m_NameStr = "";
		private string m_MenuProjectviewStr = "";
		private string m_ProjectviewWndId = "";
		
		public clsAddin() : 
				base()
		{
		}
		
		public override string IPACTwareInfomation_Name
		{
			get
			{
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
				return Consts.CCLASSID_ADDIN;
			}
		}
		
		public override PWID.PACTwareEnumObjectTyp IPACTwareDescriptor_typ
		{
			get
			{
				return PWID.PACTwareEnumObjectTyp.ID_PWADDIN;
			}
		}
		
		/// <summary>
		/// Only the View menu gets an entry, checked with the unload token while the view is open.
		/// </summary>
		public PWID.IPACTwareMenu GetMenu(PWID.PACTwareEnumMenuTyp typ, PWID.IPACTwareProjectNode node)
		{
			PWUtil3.clsMenu b = null;
			PWCommon.modDebug.TraceIn();
			if (typ == PWID.PACTwareEnumMenuTyp.ID_MENU_VIEW)
			{
				b = new PWUtil3.clsMenu();
				b.Add(new PWUtil3.clsMenuItem(m_MenuProjectviewStr, m_ProjectviewWndId != "", true, null, null, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, ((m_ProjectviewWndId != "")?CUIPROJECTVIEWUNLOAD:CUIPROJECTVIEWLOAD)));
			}
			PWCommon.modDebug.TraceOut();
			return b;
		}
		
		/// <summary>
		/// The language object must exist before Language is assigned; the kernel must also be the
		/// window collection.
		/// </summary>
		public bool Initialise(PWID.IPACTwareUIKernel kernel)
		{
			PWCommon.modDebug.TraceIn();
			m_PACTware = new PWUtil3.clsPACTware();
			m_MainLanguage = new PWUtil3.clsLanguage(m_PACTware, "PWPROJECT3LNG", "PWPROJECT3ENG.CHM", "", "", 0);
			Language = kernel.Language;
			m_PWPOUiKernel = kernel;
			m_PWPOUiKernel.AddEventSink(this);
			m_PWPOWindowCol = (PWID.IPACTwareWindowCollection) kernel;
			m_PWBO = kernel.PACTwareKernel();
			PWCommon.modDebug.Initialize(m_PWBO);
			PWCommon.modDebug.TraceOut();
			return true;
		}
		
		public int Language
		{
			get
			{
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
				m_MainLanguage.SetLanguageLcid(value, false);
				// -> Project view
				m_NameStr = m_MainLanguage.GetString("clsAddin", "clsAddin", "Project view");
				// -> &Project
				m_MenuProjectviewStr = m_MainLanguage.GetString("clsAddin", "MenuViewProjectView", "&Project");
				PWCommon.modDebug.TraceOut();
			}
		}
		
		/// <summary>
		/// Only closing is handled here; opening goes through GetUserInterfaceProgId.
		/// </summary>
		public string StartApplication(PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			PWCommon.modDebug.TraceIn();
			if (typinfo == CUIPROJECTVIEWUNLOAD)
			{
				PWID.IPACTwareWindow b = ProjectViewWindow();
				if (b != null)
				{
					b.Unload();
				}
			}
			PWCommon.modDebug.TraceOut();
			return "";
		}
		
		public bool TerminateApplication(string refid)
		{
			return false;
		}
		
		public PWID.PACTwareEnumAddinTyp Typ
		{
			get
			{
				return PWID.PACTwareEnumAddinTyp.ID_ADDIN_PROJECT;
			}
		}
		
		/// <summary>
		/// Stores "0" only when the view was closed, so the project window comes back on the next
		/// start otherwise.
		/// </summary>
		public bool Unload()
		{
			PWCommon.modDebug.TraceIn();
			if (m_PWPOUiKernel != null)
			{
				PWUtil3.clsRegistry.SaveSettingExt(@"Software\PACTware\PACTware 3.5", "Settings", CREGPROJECTVIEW, (ProjectViewWindow() != null) ? "1" : "0");
				try
				{
					m_PWPOUiKernel.RemoveEventSink(this);
				}
				catch
				{
				}
			}
			m_PACTware = null;
			m_MainLanguage = null;
			m_PWPOUiKernel = null;
			m_PWPOWindowCol = null;
			m_PWBO = null;
			PWCommon.modDebug.Dispose();
			PWCommon.modDebug.TraceOut();
			return true;
		}
		
		/// <summary>
		/// The load token maps to the project view, the about dialog to ctrlAbout.
		/// </summary>
		public string GetUserInterfaceProgId(PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			string a = "";
			if (typ == PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT)
			{
				a = "ctrlAbout";
			}
			else if (typ == PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED && typinfo == CUIPROJECTVIEWLOAD)
			{
				a = "ctrlProjectView";
			}
			return a;
		}

		/// <summary>
		/// The open project window, or null; a stale id counts as no window.
		/// </summary>
		private PWID.IPACTwareWindow ProjectViewWindow()
		{
			if (m_ProjectviewWndId == "")
			{
				return null;
			}
			try
			{
				return m_PWPOWindowCol.Item((object) m_ProjectviewWndId);
			}
			catch
			{
				return null;
			}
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
			if (PWUtil3.clsRegistry.GetSettingExt(@"Software\PACTware\PACTware 3.5", "Settings", CREGPROJECTVIEW, "1").Trim() == "1")
			{
				m_PWPOUiKernel.ShowWindow(this, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, CUIPROJECTVIEWLOAD);
			}
			PWCommon.modDebug.TraceOut();
		}
		
		public void OnShowWindow(string seqid, PWID.IPACTwareWindow wnd)
		{
		}
	}
}
