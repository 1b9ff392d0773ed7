/*
 * A holder of fixed strings for the PWDO_TCI component: class ids of the add-in and of its About,
 * select-device and device-info controls, and markers for the two TCI user-interface commands. It
 * also has the vendor, catalogue and group texts, a version value, the key names used for
 * catalogue and project data, and an identifier for Profibus DPV1. The class has no instance
 * members.
 */
using System;
using System.Windows.Forms;

namespace PWDO_TCI
{
    internal class clsConsts
    {
        internal clsConsts()
        {
        }

        internal const string CCOMPONENT_NAME = "PWDO_TCI";
        internal const string CCOMPONENT_CLASSID = "{767A7544-0312-4EAA-A1DE-6A46FA9D5977}";

        internal const string CCLASSID_ADDIN = "{41A8E35D-F73D-4A69-B8E7-BC335E60FD0D}";

        internal const string CCLASSID_CTRL_ABOUT = "{6ED1255D-DFA9-447F-94CD-CC2CC4015B0E}";

        /// <summary>
        /// ctrlSelectDevice returns this same GUID as a literal instead of referring to this
        /// constant, so both have to be changed together.
        /// </summary>
        internal const string CCLASSID_CTRL_SELECTDEVICE = "{0E912FBA-DA4D-4641-A762-8A8AFDC0B426}";

        /// <summary>
        /// ctrlDeviceInfo returns this value as its IPACTwareDescriptor_id.
        /// </summary>
        internal const string CCLASSID_CTRL_DEVICEINFO = "{0A065644-9EAE-44F0-9C86-A1AB20EA3253}";

        internal const string CUI_SELECT_TCI_DEVICE = "#######SELECT_TCI_DEVICE########";
        internal const string CUI_SHOW_TCI_DEVICE_INFO = "#######SHOW_TCI_DEVICE_INFO########";

        internal const string CTCI_VENDOR = "PACTware Consortium e.V.";
        internal const string CTCI_DEVICE_NAME = "TCI Communication";

        internal const string CTCI_CATALOGUE_DESC = "TCI communication interface";
        internal const string CTCI_GROUP = "TCI";

        internal const string CAKTVERSION = "1";


        internal const string CCAT_VERSION = "Version";
        internal const string CCAT_DATAID = "DataId";
        internal const string CCAT_DATA = "Data";

        /// <summary>
        /// The project keys repeat the catalogue key strings but stay separate constants, so either
        /// set can be renamed on its own.
        /// </summary>
        internal const string CPROJ_VERSION = "Version";
        internal const string CPROJ_DATAID = "DataId";
        internal const string CPROJ_DATA = "Data";
        internal const string CPROJ_TAGNAME = "Tagname";
        internal const string CPROJ_SYSTEMTAG = "SystemTag";

        internal const string CPROFIBUSDPV1_ID = "{036D1499-387B-11D4-86E1-00E0987270B9}"; // id of profibus DD
        internal const string CPROFIBUSDPV1_DESC = "Profibus_DPV1";

        internal const string CTCI_APP_ID = "{4F4E43A1-4705-4C9B-9BB6-6DCED66EBAF0}";
    }


}
