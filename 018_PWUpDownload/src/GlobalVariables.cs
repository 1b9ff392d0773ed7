/*
 * Holds the add-in's constants and its process-wide static state. The constants cover the registry
 * path, class ids and node-function names. The static state is the language object, error handler
 * and error behaviour that AddinBase.Initialise assigns.
 */
using System.Windows.Forms;
using PWUtil3;
using PWID;
using PWUpDownload.BusinessObjects;


namespace PWUpDownload
{    
    internal struct GlobalConstants
	{
		internal const	string			CREG_PACTWARE = "Software\\PACTware\\PACTware 3.5\\";

        internal const string CSETTINGS = "Settings";
        internal const string CWINDOWS = "Windows";

        /// <summary>
        /// Returned by AddinBase.id and used as a registry lookup key in GetErrorBehaviour.
        /// </summary>
        internal const string CCLASSUUID_AddinBase = "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}";
        internal const string CCLASSUUID_ctrlAbout = "{687F5D98-3D8D-40b8-9E32-D690E1BF1438}";

        internal const string CVERSION               = "3.5.0.16";

        internal const string CCONNECTFUNCTION       = "Connect Nodefunction";
        internal const string CDISCONNECTFUNCTION    = "Disconnect Nodefunction";
        internal const string CDOWNLOADFUNCTION      = "Download Nodefunction";
        internal const string CUPLOADFUNCTION        = "Upload Nodefunction";
        
    }


    internal sealed class GlobalVariables
    {
		public static	clsLanguage				MainLanguage;

        /// <summary>
        /// Until Initialise runs, this holds the default value 0, which matches neither CONTINUE
        /// (1) nor ABORT (2).
        /// </summary>
        public static PWUpDownload.BusinessObjects.ErrorBehaviourEnum ErrorBehaviour;
		public static IPACTwareErrorHandler PWErrorHandler;
    }
}
