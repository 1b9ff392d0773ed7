/*
 * Defines three numbered message kinds: information, error and trace.
 */
using System.Windows.Forms;
using System.Drawing.Imaging;

namespace PWCommon
{
	public enum PROT
	{
		/// <summary>
		/// Zero, so a default or unset PROT value equals INFO.
		/// </summary>
		INFO	=0,
		ERROR	=1,
		TRACE	=2
	}

}
