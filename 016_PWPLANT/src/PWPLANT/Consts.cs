using System;
using System.Windows.Forms;
using PWCommon;
using PWID;


namespace PWPLANT
{
	/// <summary>
	/// Shared string constants for the add-in; identifiers must stay unchanged, since catalog
	/// entries and saved registry data refer to them.
	/// </summary>
	public class Consts
	{
		/// <summary>
		/// GUID for the ADD-IN, used in *.cat catalog file
		/// </summary>
		public const string CCLASSID_ADDIN = "{46D40014-EF62-42a1-82D9-83CEF704E978}";

		/// <summary>
		/// Registry key for the plant view
		/// </summary>
		public const string CREGPLANTVIEW = "frmPlantview";

		/// <summary>
		/// for the Access in the Registry
		/// </summary>
		public const string CSETTINGS = "Settings";

		/// <summary>
		/// registry root path
		/// </summary>
		public const string CREGPATH = @"Software\PACTware\PACTware 3.5";
		/// <summary>
		/// Both paths extend CREGPATH, so a change to the root path must be repeated here.
		/// </summary>
		public const string CREGPATH_CURRENTUSER = @"Software\PACTware\PACTware 3.5\Settings";
		public const string CREGPATH_HKEYLOCALMACHINE = @"Software\PACTware\PACTware 3.5\PWADDIN";

		/// <summary>
		/// Table ColWidth
		/// </summary>
		public const string CREGPLANTVIEW_COLWIDTH = "ColWidth";

		/// <summary>
		/// Class identifiers of the add-in's controls, kept apart from the add-in's own identifier.
		/// </summary>
		public const String CCLASSID_CTRL_PLANTVIEW = "{4220B2E1-129A-4759-B39E-A0AA2295C523}";
		public const String CCLASSID_CTRL_ABOUT = "{7A1A8D95-1877-44f6-9919-B60297198F1C}";
	}
}
