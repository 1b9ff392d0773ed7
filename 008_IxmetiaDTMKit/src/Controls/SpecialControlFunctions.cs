using System.Windows.Forms;

namespace Ixmetia.DTMKit.Controls
{
	/// <summary>
	/// Summary description for SpecialFunctions.
	/// </summary>
	public class SpecialControlFunctions
	{
		/// <summary>
		/// Only static members, so no instance is ever created.
		/// </summary>
		private SpecialControlFunctions()
		{
			
		}

		/// <summary>
		/// Check if the control or child controls are focused
		/// </summary>
		/// <param name="control"></param>
		/// <returns></returns>
		public static bool IsFocused(Control control)
		{
			// Looks one level down only: grandchildren that have focus are not found.
			if (control.Focused)
			{
				return true;
			}

			if (control.Controls.Count > 0)
			{
				foreach (Control childControl in control.Controls)
				{
					if (childControl.Focused)
					{
						return true;
					}
				}
			}

			return false;
		}
	}
}
