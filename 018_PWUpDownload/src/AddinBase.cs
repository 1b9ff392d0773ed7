/*
 * Plugs the up/download manager into the PACTware host as a general add-in. The host calls
 * Initialise first. It stores the kernel, project and error handler, builds the language object,
 * and publishes the language, error handler and error behaviour into GlobalVariables. GetMenu
 * decides whether to offer the context menu item and remembers the node it was built for.
 * StartApplication later builds a Manager over the project and that remembered node, shows
 * MainForm modally, and disposes the Manager once the dialog closes.
 */
#region Using

using System;
using System.ComponentModel;


using PWID;
using PWUtil3;
using PWUpDownload.BusinessObjects;
using PWUpDownload.GUI;
#endregion



namespace PWUpDownload
{
    public class AddinBase : IPACTwareDescriptor, IPACTwareInfomation, IPACTwareAddinKernel, IPACTwareControlInformation
    {        

        #region Properties and Fields

        /// <summary>
        /// Tag handed to clsMenuItem as its last argument when GetMenu builds the menu entry.
        /// </summary>
        private const	string				CUIPWUPDOWNLOADPLUGINLOAD = "###PWUPDOWNLOADPLUGINLOAD###";                

		/// <summary>
		/// Null until the first StartApplication call, which replaces it on each start.
		/// </summary>
		BusinessObjects.Manager				mManager;
		IPACTwareProject					mPWProject;

		MainForm							mMainForm;		
		IPACTwareUIKernel					mPWUIKernel;
		IPACTwareKernel						mPWKernel;
		IPACTwareErrorHandler				mPWErrorHandler;

		clsLanguage							mMainLanguage;
		
		public	BusinessObjects.Manager	Manager
		{
			get { return mManager; }			
		}

		internal IPACTwareKernel PWBO
		{
			get { return mPWKernel; }			
		}


		public	clsLanguage			MainLanguage
		{
			get { return mMainLanguage; }
			set { mMainLanguage = value; }
		}

       /// <summary>
       /// Overwritten by every GetMenu call that builds a menu, and may be set to null.
       /// StartApplication passes whatever node was stored last.
       /// </summary>
       private IPACTwareProjectNode mRootNode = null;
        
        #endregion
 

        #region Construction
        public AddinBase()
		{
		}

        public string version
        {
            get
            {
                return "3.5.0.16";
            }
        }

        public PACTwareEnumObjectTyp typ
        {
            get
            {
                return PACTwareEnumObjectTyp.ID_PWADDIN;
            }
        }

        public string id
        {
            get
            {
                return GlobalConstants.CCLASSUUID_AddinBase;
            }
        }

        public System.Drawing.Icon CompanyIcon
        {
            get
            {
                return null;
            }
        }

        public string Description
        {
            get
            {
                return "PACTware Up-/Download-Manager";
            }
        }

        public string Name
        {
            get
            {
                return "Up-/Download-Manager";
            }
        }

        public System.Drawing.Icon Icon
        {
            get
            {
                return null;
            }
        }

        public string Company
        {
            get
            {
                return "ixmetia gmbh";
            }
        }
        #endregion

        #region Methods

        public bool Initialise(IPACTwareUIKernel kernel)
        {
            mPWUIKernel = kernel;
            mPWKernel = kernel.PACTwareKernel();
            mPWProject = mPWKernel.Project();
			// The as-cast yields null when the kernel does not implement IPACTwareErrorHandler, so
			// GlobalVariables.PWErrorHandler would then be null.
			mPWErrorHandler = mPWKernel as IPACTwareErrorHandler;

            PWUtil3.clsPACTware clsPW = new PWUtil3.clsPACTware();
            mMainLanguage = new clsLanguage( clsPW,				// clsPACTware - Instance für Language-Management
							            "PWUPDOWNLOADADDINLNG",	// Resource-Handler-Name für die Language-Resource
							            "PWHLPENG.CHM",			// Hilfedatei
							            "ENG",					// Projectziel-TypInfo
							            "English",				// Sprachenname
							            1033 );					// locale-Identifier

            // The Language setter forwards to mMainLanguage, so this line must come after the
            // clsLanguage is constructed above.
            Language = kernel.Language;
			GlobalVariables.MainLanguage = mMainLanguage;
			GlobalVariables.PWErrorHandler = mPWErrorHandler;
			GetErrorBehaviour();

            return true;
        }



        public PACTwareEnumAddinTyp Typ
        {
            get
            {
                return PACTwareEnumAddinTyp.ID_ADDIN_GENERAL;
            }
        }

        public bool Unload()
        {
            return true;
        }

        public string StartApplication(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            // The Manager sees the node stored by the most recent GetMenu call, or null if none
            // was stored.
            mManager        = new Manager(mPWProject, mRootNode);
			mMainForm       = new MainForm(mManager, this);
            // ShowDialog blocks until the form closes, so the Manager is disposed only after the
            // user finishes with it.
            mMainForm.ShowDialog();
            mManager.Dispose();
            return null;
        }

        

        public IPACTwareMenu GetMenu(PACTwareEnumMenuTyp typ, IPACTwareProjectNode node)
        {
            IPACTwareMenu mnu = null;

			// A menu is returned only for the device menu type with a non-empty project. Every
			// other case returns null.
			if (typ == PACTwareEnumMenuTyp.ID_MENU_DEVICE && mPWProject.Collection.Count > 0)
			{
				if(node != null)
				{
					// A selected node whose catalogue object lists no supported protocols gets no
					// menu at all.
					if (node.CatalogueObject.SupportedProtocols == null || node.CatalogueObject.SupportedProtocols.Count == 0)
					{
						return null;
					}
				}
				// This flag becomes clsMenuItem's third argument. It is true for a null node, or
				// when any child is a device or a channel that has its own children. For example,
				// a node whose children are only empty channels gives false.
				bool sichtbarerKnoten = false;
				if (node == null)
				{
					sichtbarerKnoten = true;
				}
				else if (node != null && node.Childs != null)
				{
					for(int i=0;i < node.Childs.Count;i++ )
					{
						// Childs.Item is indexed from 1, hence i+1 while the loop counts from 0.
						IPACTwareProjectNode knoten = node.Childs.Item(i+1);
						if (knoten.Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE)
						{
							sichtbarerKnoten = true;
							break;
						}
						else if(knoten.Typ == PACTwareEnumProjectNodeTyp.ID_CHANNEL && knoten.Childs != null && knoten.Childs.Count > 0)
						{
							sichtbarerKnoten = true;
							break;
						}
					}
				}
				clsMenuItem itmUpDownloadPlugin = new clsMenuItem("Up-/Download-Manager", false, sichtbarerKnoten, null, null,
													PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, CUIPWUPDOWNLOADPLUGINLOAD);
                clsMenu mnuContext = new clsMenu();
				mnuContext.Add(itmUpDownloadPlugin);
                mRootNode = node;
				mnu = mnuContext;
			}
			return mnu;            
        }

        public bool TerminateApplication(string refid)
        {
            return true;
        }

        /// <summary>
        /// The getter reads SelectedLCID from mMainLanguage. The setter calls SetLanguageLcid with
        /// true as its second argument.
        /// </summary>
        public int Language
        {
            get
            {
                return mMainLanguage.SelectedLCID;

            }
            set
            {
                mMainLanguage.SetLanguageLcid(value, true);
            }
        }

        /// <summary>
        /// Only the About type maps to a ProgId. Every other type returns an empty string.
        /// </summary>
        public string GetUserInterfaceProgId(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            String progId = "";
            

            switch (typ)
            {
                case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT:
                {
                    progId = "PWUpDownload.GUI.ctrlAbout";
                }
                break;

                default:
                {
                    progId = "";
                }
                break;
            }
            return progId;
        }

    	
		/// <summary>
		/// Only the exact text CONTINUE selects CONTINUE. ABORT, any other text, an empty string or
		/// any exception while reading the registry all select ABORT.
		/// </summary>
		private void GetErrorBehaviour() 
		{
			try 
			{
				Microsoft.Win32.RegistryKey BaseKey = 
					Microsoft.Win32.Registry.LocalMachine.OpenSubKey(GlobalConstants.CREG_PACTWARE);
            
				// "CONTINUE" is passed as the last argument of GetRegValue, and the result's
				// ToString is compared against the cases below.
				string errorbehaviour = PWUtil3.clsRegistry.GetRegValue(BaseKey, "PWADDIN", GlobalConstants.CCLASSUUID_AddinBase, "ErrorBehaviour", "CONTINUE").ToString();
				if (errorbehaviour != null && errorbehaviour != "") 
				{
					switch (errorbehaviour) 
					{
						case "CONTINUE":
							GlobalVariables.ErrorBehaviour = BusinessObjects.ErrorBehaviourEnum.CONTINUE;
							break;
						case "ABORT":
							GlobalVariables.ErrorBehaviour = BusinessObjects.ErrorBehaviourEnum.ABORT;
							break;
						default:
							GlobalVariables.ErrorBehaviour = BusinessObjects.ErrorBehaviourEnum.ABORT;
							break;
					}
				}
				else
					GlobalVariables.ErrorBehaviour = BusinessObjects.ErrorBehaviourEnum.ABORT;		
			} 
			catch ( Exception ) 
			{
				GlobalVariables.ErrorBehaviour = BusinessObjects.ErrorBehaviourEnum.ABORT;
			}
        }
        #endregion
    }
}
