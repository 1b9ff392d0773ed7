using System;
using System.Windows.Forms;

namespace Ixmetia.DTMKit.Controls
{
	/// <summary>
	/// Basisklasse für alle Controls
	/// </summary>
	public abstract class AbstractControl : UserControl
    {
        #region Construction and Destruction
        /// <summary>
		/// Default-Constructor
		/// </summary>
		public AbstractControl()
		{
		}

        
		/// <summary>
		/// Never expire -> remoting
		/// </summary>
		public override Object InitializeLifetimeService() 
		{
			// A null lease keeps a remoted instance alive until its app domain ends instead of
			// letting the lease expire.
			return null;
		}
		#endregion
        /// <summary>
        /// Derived controls release subscriptions and resources here before the control is
        /// discarded.
        /// </summary>
        public abstract void PrepareToRelease();
	}
}
