/*
 * A small always-on-top dialog that takes a search text and runs the next search on the
 * ParameterSearch it holds. It closes on a hit and shows a no-match message otherwise. Closing
 * only hides it, so one instance can be reused and retargeted through CurrentParameterSearch.
 */
using System;
using System.Windows.Forms;
using Ixmetia.Common.Localization;

namespace Ixmetia.DTMKit.Controls.Parameter
{
	/// <summary>
	/// Summary description for ParameterSearchDialog.
	/// </summary>
	public class ParameterSearchDialog : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Button bStartSearch;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox tbSearchText;
        private System.Windows.Forms.Label lblSearchNote;

        private Ixmetia.Common.Localization.ResourceManagerSetter resourceManagerSetter1;

        #region class members
        private ParameterSearch mParameterSearch;
        #endregion

        #region constructors
        /// <summary>
        /// Private, so every instance is created with a search through the public constructor; the
        /// Closing handler is wired here.
        /// </summary>
        private ParameterSearchDialog()
        {
            this.InitializeComponent();

            this.Closing += new System.ComponentModel.CancelEventHandler(this.ParameterSearchDialog_Closing);
        }

        public ParameterSearchDialog(ParameterSearch parameterSearch) : this()
        {
            this.mParameterSearch = parameterSearch;
        }
        #endregion


        #region public properties
        public ParameterSearch CurrentParameterSearch
        {
            get { return this.mParameterSearch; }
            set { this.mParameterSearch = value; }
        }
        #endregion


        #region event handlers

        private void bStartSearch_Click(object sender, System.EventArgs e)
        {
            try
            {
                if (this.mParameterSearch != null)
                {
                    // Each click copies the text into the search and forces case-insensitive
                    // matching; the search continues from the currently focused control.
                    this.mParameterSearch.Filter = this.tbSearchText.Text;
                    this.mParameterSearch.IgnoreCase = true;

                    if (this.mParameterSearch.SearchNext())
                    {
                        this.Close();
                    }
                    else
                    {
                        // The no-match text includes the filter, and the dialog stays open with
                        // focus back in the text box.
                        string caption = Manager.GetResString(Config.DefaultResource + "MSG_TITLE_SEARCH_NOMATCH");
                        MessageBox.Show(Manager.GetResString(Config.DefaultResource + "MSG_TEXT_SEARCH_NOMATCH", new object[] { this.mParameterSearch.Filter }), caption);
                        this.tbSearchText.Focus();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is shown to the user in a message box.
                MessageBox.Show(ex.ToString());
            }
        }

        
        private void ParameterSearchDialog_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Cancelling keeps the form alive, so later Show calls reuse the same instance.
            this.Hide();
            // don't really close the dialog, only hide it
            e.Cancel = true;
        }
        #endregion

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ParameterSearchDialog));
			this.bStartSearch = new System.Windows.Forms.Button();
			this.label1 = new System.Windows.Forms.Label();
			this.tbSearchText = new System.Windows.Forms.TextBox();
            this.lblSearchNote = new System.Windows.Forms.Label();
            this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
            System.ComponentModel.ComponentResourceManager resourceManager = Ixmetia.Common.Localization.ResourceManagerProvider.GetResourceManager(typeof(ParameterSearchDialog));
			this.SuspendLayout();
			// 
			// bStartSearch
			// 
            resourceManager.ApplyResources(this.bStartSearch, "bStartSearch");
			this.bStartSearch.Name = "bStartSearch";
			this.bStartSearch.Click += new System.EventHandler(this.bStartSearch_Click);
			// 
			// label1
			// 
            resourceManager.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			// 
			// tbSearchText
			// 
            resourceManager.ApplyResources(this.tbSearchText, "tbSearchText");
			this.tbSearchText.Name = "tbSearchText";
			// 
			// lblSearchNote
			// 
            resourceManager.ApplyResources(this.lblSearchNote, "lblSearchNote");
			this.lblSearchNote.Name = "lblSearchNote";
			// 
			// ParameterSearchDialog
			// 
			this.AcceptButton = this.bStartSearch;
            resourceManager.ApplyResources(this, "$this");
			this.Controls.Add(this.lblSearchNote);
			this.Controls.Add(this.tbSearchText);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.bStartSearch);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ParameterSearchDialog";
			this.TopMost = true;
			this.ResumeLayout(false);
			this.PerformLayout();

        }
		#endregion
	}


}
