namespace PWDO_TCI
{
	/// <summary>
	/// Commands of the add-in's device menu (the menu item's typinfo, "command|argument").
	/// </summary>
	internal class modCommon
	{
		internal const string cmdSelectTCIDevice	= clsConsts.CUI_SELECT_TCI_DEVICE;
		internal const string cmdShowTCIDeviceInfo	= clsConsts.CUI_SHOW_TCI_DEVICE_INFO;
		internal const string strPipe				= "|";
	}
}
