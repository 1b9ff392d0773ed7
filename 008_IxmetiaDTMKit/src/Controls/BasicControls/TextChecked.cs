/*
 * Text box that tests its text against an optional regular expression on every change. A match
 * raises ValueChangedEvent and a miss raises NoMatchEvent. When ShowErrors is set, the background
 * is also turned white or red.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Ixmetia.DTMKit.Controls.BasicControls
{
	public class TextChecked : TextBox
	{
		public delegate void NoMatchHandler(TextChecked control, Match match);

		public delegate void ValueChangedHandler(TextChecked control, string valstr);
		public event ValueChangedHandler ValueChangedEvent;

		public event NoMatchHandler NoMatchEvent;

		#region PROPERTIES
		private bool mShowErrors = true;
		public bool ShowErrors
		{
			get { return mShowErrors; }
			set { mShowErrors = value; }
		}

		private string mRegExStr;
		private Regex mRegEx;
		public string RegEx
		{
			get{ return mRegExStr; }
			set
			{
				// Null removes the check, so any text counts as valid. A pattern that does not
				// parse makes the Regex constructor throw here.
				mRegExStr = value;
				mRegEx = null;
				if (mRegExStr == null)
				{
					return;
				}
				mRegEx = new Regex(mRegExStr, RegexOptions.Compiled);
			}
		}
		#endregion

		public TextChecked()
		{
			InitializeComponent();
			this.TextChanged += new EventHandler(OnTextChanged);
		}


		#region EVENT HANDLER
		private void OnTextChanged(object o, EventArgs args)
		{
			{
				try
				{
					Match match = null;
					if (Check(out match))
					{
						if (ShowErrors)
						{
							this.BackColor = System.Drawing.Color.White;
						}
						if (ValueChangedEvent != null)
						{
							ValueChangedEvent(this, this.Text);
						}
					}
					else
					{
						if (ShowErrors)
						{
							this.BackColor = System.Drawing.Color.Red;
						}
						if (NoMatchEvent != null)
						{
							NoMatchEvent(this, match);
						}
					}
				}
				catch
				{
				}
			}
		}
		#endregion

		public bool ValidContent
		{
			get
			{
				Match m = null;
				bool ret = this.Check(out m);
				return ret;
			}
		}

		private bool Check(out Match match)
		{
			try
			{
				if (mRegEx == null)
				{
					// no regex defined
					match = null;
					return true;
				}

				string s = this.Text;
				// Match searches anywhere in the text, so "[0-9]+" accepts "a1"; only ^ and $ in
				// the pattern force a whole-text match.
				Match m = mRegEx.Match(s);
				match = m;
				return m.Success;
			}
			catch
			{
			}
			// An exception during matching counts as no match, and NoMatchEvent then receives a
			// null match.
			match = null;
			return false;
		}

		public void PrepareToRelease()
		{
			// A new delegate for the same method and instance equals the one added, so this
			// removes the constructor's subscription.
			this.TextChanged -= new EventHandler(OnTextChanged);
		}

		protected override void Dispose(bool disposing)		{
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// TextChecked
			// 
			this.ResumeLayout(false);

		}
		#endregion
	}
}
