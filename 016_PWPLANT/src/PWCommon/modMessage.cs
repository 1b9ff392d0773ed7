/*
 * Looks up user-facing message texts by numeric id and shows them through the host's message box.
 */
namespace PWCommon
{
	public class modMessage
	{
		public const int MSG_REMOVE_NODE = 501;
		public const int MSG_NODE_CONNECTED = 502;
		
		public modMessage()
		{
		}
		
		/// <summary>
		/// Lookup order is the language table's Errors section keyed by the id as text, then
		/// built-in English for the two known ids, then a fallback; for example, id 999 with no
		/// table entry yields "Unknown message id 999", so the result is never empty.
		/// </summary>
		public static string GetMessage(PWUtil3.clsLanguage mlanuguage, int id)
		{
			string stemp = "";
			// -> Error
			stemp = mlanuguage.GetString("Errors", id.ToString(), "");
			if (stemp == "")
			{
					switch (id)
					{
						case MSG_REMOVE_NODE:
							// -> Remove node <%s>?
							stemp = "Remove node <%s>?";
							break;
						case MSG_NODE_CONNECTED:
							// -> Node is connected
							stemp = "The device is connected. Disconnect it before removing it.";
							break;
					}
			}
			if (stemp == "")
			{
				// -> Unknown message id
				stemp = "Unknown message id " + id.ToString();
			}
			return stemp;
		}
		
		public static PWID.PACTwareEnumMessageReturn ShowMessage(PWUtil3.clsLanguage mlanguage, PWID.IPACTwareUIKernel kernel, int id, PWID.PACTwareEnumMessageTypes buttons, string fstr)
		{
			string title;
			string msg;

			// -> PACTware
			title = mlanguage.GetString("frmMessage", "frmMessage", "PACTware");
			msg = GetMessage(mlanguage, id);
			msg = PWUtil3.clsStringUtil.FillString(msg, fstr);
			msg = PWUtil3.clsStringUtil.FormatString(msg);
			
			return kernel.ShowMessageBox(null, msg, title, buttons);
		}
	}
}
