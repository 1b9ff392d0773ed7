/*
 * Holds compile-time string constants: braced GUID identifiers, registry value names and relative
 * registry subkey paths.
 */
namespace PWPROJECT3
{
	public class Consts
	{
		public const string CCLASSID_ADDIN = "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}";
		
		public const string CREGPROJECTVIEW_COLWIDTH = "ColWidth";
		public const string CREGPROJECTVIEW_COLSORT = "ColSort";

		/// <summary>
		/// Each doubled backslash is a C# escape, so the stored path has single backslash
		/// separators.
		/// </summary>
		public const string CREGPATH_CURRENTUSER = "Software\\PACTware\\PACTware 3.5\\Settings";
		public const string CREGPATH_HKEYLOCALMACHINE = "Software\\PACTware\\PACTware 3.5\\PWADDIN";
        public const string CCLASSID_CTRL_PROJECTVIEW = "{938C697A-8182-452e-9B52-FCC9D404F7F1}";
		public const string CCLASSID_CTRL_ABOUT = "{748BADF8-1203-4945-92D1-FBFA1B0D3DEC}";
	}
}
