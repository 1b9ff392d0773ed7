/*
 * A user control that shows an information panel for an add-in inside a host window. The host
 * calls Initialise once, passing an event sink that also serves as the window, plus the add-in
 * descriptor. Initialise fills in the title, the window caption, the fixed version and the path of
 * the assembly on disk, and then attaches a language helper. The Language property and the OK
 * button both depend on the fields Initialise sets, so they work only after that call. When the
 * control loads, the OK button becomes both the accept and the cancel button of its parent form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

using PWID;

namespace PWUpDownload.GUI
{
	/// <summary>
	/// Summary description for ctrlAbout.
	/// </summary>
	public class ctrlAbout : System.Windows.Forms.UserControl, IPACTwareDescriptor, IPACTwareInfomation, IPACTwareControl
	{
        private System.Windows.Forms.PictureBox pwLogo;
        private System.Windows.Forms.Label lblTitle;
        private System.Windows.Forms.Label lblVersion;
        private System.Windows.Forms.Label lblPath;
        private System.Windows.Forms.TextBox txtVersion;
        private System.Windows.Forms.TextBox txtPath;
        private System.Windows.Forms.Label lblCopyright;
        private System.Windows.Forms.GroupBox gpBottom;
        private System.Windows.Forms.Button bOk;
        private System.Windows.Forms.Label lblMail;
        private System.Windows.Forms.Label lblCompany;
        private System.Windows.Forms.Label lblDevelopment;
        private System.Windows.Forms.PictureBox pbIxmetiaLogo;
        /// <summary>
        /// Holds the same object as mPWEvents, cast to its window interface, so that the control
        /// can set the caption and close the window.
        /// </summary>
        private IPACTwareWindow mPWWindow;
        private IPACTwareControlEvents mPWEvents;
        private AddinBase mAddinBase;
        private PWUtil3.clsControlLanguageHelper mLangHelper;
        /// <summary> 
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.Container components = null;

		public ctrlAbout()
		{
			// This call is required by the Windows Form Designer.
			InitializeComponent();
		}

		#region Events
		private void bOk_Click(object sender, System.EventArgs e)
		{
			// The window is closed through the host rather than through the parent form, which
			// leaves the unload sequence to the host.
			this.mPWWindow.Unload();
		}
        #endregion

		#region Realisierung des Interfaces IPACTwareControl

        #region Property id
        public string id
        {
            // A fixed identifier, so every instance reports the same id.
            get { return "{687F5D98-3D8D-40b8-9E32-D690E1BF1438}";}
        }
        #endregion

        #region Property typ
        public PWID.PACTwareEnumObjectTyp typ
        {
            get { return PACTwareEnumObjectTyp.ID_PWUSERINTERFACE;}
        }
        #endregion

        #region Property version
        public string version
        {
            get { return "3.5.0.16";}
        }
        #endregion

        #region Property Company
        public string Company
        {
            get { return "ixmetia GmbH"; }
        }
        #endregion

        #region Property CompanyIcon
        public System.Drawing.Icon CompanyIcon
        {
            get { return null;}
        }
        #endregion

        #region Property Description
        public string Description
        {
            get { return "PACTware Up-/Download-Manager Info"; }
        }
        #endregion

        #region Property Icon
        public System.Drawing.Icon Icon
        {
            get { return null;}
        }
        #endregion

        #region Method Initialise
        /// <summary>
        /// Must run before Language is used, because it creates mAddinBase and mLangHelper. The
        /// event sink must also implement IPACTwareWindow, or the cast throws.
        /// </summary>
        public bool Initialise(IPACTwareControlEvents eventsink, IPACTwareDescriptor srcobj, PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            bool ret = true;
            this.mPWEvents = eventsink;
            this.mPWWindow = (IPACTwareWindow)eventsink;
            // If srcobj is not an AddinBase, this gives null and the next line throws.
            this.mAddinBase = srcobj as AddinBase;
            lblTitle.Text = this.mAddinBase.Name;
            this.mPWWindow.Caption = this.mAddinBase.Name + " Info";
            this.txtVersion.Text = this.version;
            // Takes the assembly that contains this type, so the path shown is this add-in's file
            // and not the host executable.
            System.Reflection.Assembly asm = System.Reflection.Assembly.GetAssembly(this.GetType());
            this.txtPath.Text = asm.Location;
            this.mLangHelper = new PWUtil3.clsControlLanguageHelper(this.mAddinBase.MainLanguage, this, null);

            return ret;
        }
        #endregion

        #region Property Language
        public int Language
        {
            get { return this.mAddinBase.MainLanguage.SelectedLCID; }
            // The language is changed first with SetLanguageLcid, and only then does the helper
            // refresh the control's texts in the new language.
            set { this.mAddinBase.MainLanguage.SetLanguageLcid(value, false); this.mLangHelper.Update();}
        }
        #endregion

        #region Method Unload
        public bool Unload()
        {
            // Notifies the host through the event sink and always reports success.
            this.mPWEvents.OnUnload();
            return true;
        }
        #endregion

        #endregion
        #region Cleanup
        /// <summary> 
        /// Bereinigen aller verwendeten Ressourcen.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
		#endregion

		#region Vom Komponenten-Designer generierter Code
		/// <summary> 
		/// Erforderliche Methode für die Designerunterstützung. 
		/// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
		/// </summary>
		private void InitializeComponent()
		{
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctrlAbout));
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblPath = new System.Windows.Forms.Label();
            this.txtVersion = new System.Windows.Forms.TextBox();
            this.txtPath = new System.Windows.Forms.TextBox();
            this.lblCopyright = new System.Windows.Forms.Label();
            this.gpBottom = new System.Windows.Forms.GroupBox();
            this.bOk = new System.Windows.Forms.Button();
            this.lblMail = new System.Windows.Forms.Label();
            this.lblCompany = new System.Windows.Forms.Label();
            this.lblDevelopment = new System.Windows.Forms.Label();
            this.pbIxmetiaLogo = new System.Windows.Forms.PictureBox();
            this.pwLogo = new System.Windows.Forms.PictureBox();
            this.gpBottom.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblTitle
            // 
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Regular | System.Drawing.FontStyle.Bold))));
            this.lblTitle.Location = new System.Drawing.Point(52, 10);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(200, 24);
            this.lblTitle.TabIndex = 1;
            this.lblTitle.Text = "PWUpDownload Addin";
            // 
            // lblVersion
            // 
            this.lblVersion.Location = new System.Drawing.Point(52, 40);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(50, 16);
            this.lblVersion.TabIndex = 2;
            this.lblVersion.Text = "Version";
            // 
            // lblPath
            // 
            this.lblPath.Location = new System.Drawing.Point(52, 64);
            this.lblPath.Name = "lblPath";
            this.lblPath.Size = new System.Drawing.Size(50, 16);
            this.lblPath.TabIndex = 3;
            this.lblPath.Text = "Path";
            // 
            // txtVersion
            // 
            this.txtVersion.Location = new System.Drawing.Point(112, 38);
            this.txtVersion.Name = "txtVersion";
            this.txtVersion.ReadOnly = true;
            this.txtVersion.Size = new System.Drawing.Size(82, 20);
            this.txtVersion.TabIndex = 4;
            this.txtVersion.Text = "";
            // 
            // txtPath
            // 
            this.txtPath.Location = new System.Drawing.Point(112, 62);
            this.txtPath.Name = "txtPath";
            this.txtPath.ReadOnly = true;
            this.txtPath.Size = new System.Drawing.Size(328, 20);
            this.txtPath.TabIndex = 5;
            this.txtPath.Text = "";
            // 
            // lblCopyright
            // 
            this.lblCopyright.Location = new System.Drawing.Point(52, 90);
            this.lblCopyright.Name = "lblCopyright";
            this.lblCopyright.Size = new System.Drawing.Size(294, 18);
            this.lblCopyright.TabIndex = 6;
            this.lblCopyright.Text = "© PACTware Consortium e.V. 2003-2004";
            // 
            // gpBottom
            // 
            this.gpBottom.BackColor = System.Drawing.SystemColors.Control;
            this.gpBottom.Controls.Add(this.bOk);
            this.gpBottom.Controls.Add(this.lblMail);
            this.gpBottom.Controls.Add(this.lblCompany);
            this.gpBottom.Controls.Add(this.lblDevelopment);
            this.gpBottom.Controls.Add(this.pbIxmetiaLogo);
            this.gpBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.gpBottom.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gpBottom.Location = new System.Drawing.Point(0, 127);
            this.gpBottom.Name = "gpBottom";
            this.gpBottom.Size = new System.Drawing.Size(446, 184);
            this.gpBottom.TabIndex = 7;
            this.gpBottom.TabStop = false;
            // 
            // bOk
            // 
            this.bOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.bOk.Location = new System.Drawing.Point(360, 160);
            this.bOk.Name = "bOk";
            this.bOk.Size = new System.Drawing.Size(81, 21);
            this.bOk.TabIndex = 17;
            this.bOk.Text = "OK";
            this.bOk.Click += new System.EventHandler(this.bOk_Click);
            // 
            // lblMail
            // 
            this.lblMail.Location = new System.Drawing.Point(120, 136);
            this.lblMail.Name = "lblMail";
            this.lblMail.Size = new System.Drawing.Size(204, 12);
            this.lblMail.TabIndex = 16;
            this.lblMail.Text = "office@ixmetia.example";
            this.lblMail.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblCompany
            // 
            this.lblCompany.Location = new System.Drawing.Point(120, 108);
            this.lblCompany.Name = "lblCompany";
            this.lblCompany.Size = new System.Drawing.Size(204, 12);
            this.lblCompany.TabIndex = 15;
            this.lblCompany.Text = "ixmetia gmbh";
            this.lblCompany.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblDevelopment
            // 
            this.lblDevelopment.Location = new System.Drawing.Point(120, 80);
            this.lblDevelopment.Name = "lblDevelopment";
            this.lblDevelopment.Size = new System.Drawing.Size(204, 12);
            this.lblDevelopment.TabIndex = 14;
            this.lblDevelopment.Text = "Development";
            this.lblDevelopment.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // pbIxmetiaLogo
            // 
            this.pbIxmetiaLogo.Image = new System.Drawing.Bitmap(201, 50);
            this.pbIxmetiaLogo.Location = new System.Drawing.Point(120, 8);
            this.pbIxmetiaLogo.Name = "pbIxmetiaLogo";
            this.pbIxmetiaLogo.Size = new System.Drawing.Size(201, 50);
            this.pbIxmetiaLogo.TabIndex = 13;
            this.pbIxmetiaLogo.TabStop = false;
            // 
            // pwLogo
            // 
            this.pwLogo.Image = new System.Drawing.Bitmap(32, 32);
            this.pwLogo.Location = new System.Drawing.Point(8, 8);
            this.pwLogo.Name = "pwLogo";
            this.pwLogo.Size = new System.Drawing.Size(32, 32);
            this.pwLogo.TabIndex = 0;
            this.pwLogo.TabStop = false;
            // 
            // ctrlAbout
            // 
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.gpBottom);
            this.Controls.Add(this.lblCopyright);
            this.Controls.Add(this.txtPath);
            this.Controls.Add(this.txtVersion);
            this.Controls.Add(this.lblPath);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.pwLogo);
            this.Name = "ctrlAbout";
            this.Size = new System.Drawing.Size(446, 311);
            this.Load += new System.EventHandler(this.ctrlAbout_Load);
            this.gpBottom.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		#endregion

        #region IPACTwareInfomation Member

        string IPACTwareInfomation.Name
        {
            get
            {
                // Returns the control's own Name, which InitializeComponent sets to "ctrlAbout",
                // not the add-in name shown in the title.
                return base.Name;
            }
        }

        #endregion

        private void ctrlAbout_Load(object sender, System.EventArgs e)
        {
            // Cancel Buttons
            this.ParentForm.AcceptButton = this.bOk;
            // With OK set as both buttons, pressing Enter or Escape activates it too, and so
            // closes the window through bOk_Click.
            this.ParentForm.CancelButton = this.bOk;
        }
	}
}
