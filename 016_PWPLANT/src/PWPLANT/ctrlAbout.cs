/*
 * Shows an about panel for the add-in inside a host window. The designer code lays out fixed
 * labels, read-only version and path boxes and an OK button. IPACTwareControl_Initialise then
 * takes the owning add-in from the host, fills version, path and title from it, sets the window
 * caption and attaches a language helper. The language property reads and writes the add-in's
 * shared language object.
 */
using System;
namespace PWPLANT
{
	
	public class ctrlAbout:PWUtil3.ctrlPWBase
	{
		#region Windows Form Designer generated code 

		private System.ComponentModel.IContainer components;
		internal System.Windows.Forms.Label lblMail;
		internal System.Windows.Forms.Label lblSelbeRo;
		internal System.Windows.Forms.Label lblDevelopment;
		internal System.Windows.Forms.Label lblCopyright;
		public System.Windows.Forms.PictureBox PictureBox1;
		internal System.Windows.Forms.GroupBox GroupBox1;
		internal System.Windows.Forms.TextBox txtPath;
		internal System.Windows.Forms.Label lblPath;
		internal System.Windows.Forms.TextBox txtVersion;
		internal System.Windows.Forms.Label lblVersion;
		public System.Windows.Forms.Button btOK;
		public System.Windows.Forms.Label lblTitle;
		public System.Windows.Forms.PictureBox Image1;
		#endregion
		private PWID.IPACTwareWindow m_PWWindow;
		private PWID.IPACTwareControlEvents m_PWEvent;
		private clsAddin m_Source;
        private System.Windows.Forms.ToolTip ToolTip;
		private PWUtil3.clsControlLanguageHelper m_Language;
		
		public ctrlAbout()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Disposing the designer container also releases the tooltip, which was created with it.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
				m_Language = null;
			}
			base.Dispose(disposing);
		}

		void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlAbout));
            this.lblMail = new System.Windows.Forms.Label();
            this.lblSelbeRo = new System.Windows.Forms.Label();
            this.lblDevelopment = new System.Windows.Forms.Label();
            this.lblCopyright = new System.Windows.Forms.Label();
            this.PictureBox1 = new System.Windows.Forms.PictureBox();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.txtPath = new System.Windows.Forms.TextBox();
            this.lblPath = new System.Windows.Forms.Label();
            this.txtVersion = new System.Windows.Forms.TextBox();
            this.lblVersion = new System.Windows.Forms.Label();
            this.btOK = new System.Windows.Forms.Button();
            this.lblTitle = new System.Windows.Forms.Label();
            this.Image1 = new System.Windows.Forms.PictureBox();
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            // 
            // lblMail
            // 
            this.lblMail.Location = new System.Drawing.Point(148, 174);
            this.lblMail.Name = "lblMail";
            this.lblMail.Size = new System.Drawing.Size(176, 18);
            this.lblMail.TabIndex = 39;
            this.lblMail.Tag = "NOLANG";
            this.lblMail.Text = "info@vendor.example";
            // 
            // lblSelbeRo
            // 
            this.lblSelbeRo.Location = new System.Drawing.Point(148, 148);
            this.lblSelbeRo.Name = "lblSelbeRo";
            this.lblSelbeRo.Size = new System.Drawing.Size(176, 18);
            this.lblSelbeRo.TabIndex = 38;
            this.lblSelbeRo.Tag = "NOLANG";
            this.lblSelbeRo.Text = "SELBERO";
            // 
            // lblDevelopment
            // 
            this.lblDevelopment.Location = new System.Drawing.Point(148, 124);
            this.lblDevelopment.Name = "lblDevelopment";
            this.lblDevelopment.Size = new System.Drawing.Size(176, 18);
            this.lblDevelopment.TabIndex = 37;
            this.lblDevelopment.Text = "Softwareentwicklung";
            // 
            // lblCopyright
            // 
            this.lblCopyright.Location = new System.Drawing.Point(52, 88);
            this.lblCopyright.Name = "lblCopyright";
            this.lblCopyright.Size = new System.Drawing.Size(294, 18);
            this.lblCopyright.TabIndex = 36;
            this.lblCopyright.Tag = "NOLANG";
            this.lblCopyright.Text = "© PACTware Consortium e.V. 2003-2006";
            // 
            // PictureBox1
            // 
            this.PictureBox1.Cursor = System.Windows.Forms.Cursors.Default;
            this.PictureBox1.Image = new System.Drawing.Bitmap(70, 76);
            this.PictureBox1.Location = new System.Drawing.Point(48, 124);
            this.PictureBox1.Name = "PictureBox1";
            this.PictureBox1.Size = new System.Drawing.Size(70, 76);
            this.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.PictureBox1.TabIndex = 35;
            this.PictureBox1.TabStop = false;
            // 
            // GroupBox1
            // 
            this.GroupBox1.Location = new System.Drawing.Point(4, 110);
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Size = new System.Drawing.Size(440, 7);
            this.GroupBox1.TabIndex = 34;
            this.GroupBox1.TabStop = false;
            this.GroupBox1.Tag = "NOLANG";
            // 
            // txtPath
            // 
            this.txtPath.BackColor = System.Drawing.SystemColors.Control;
            this.txtPath.Location = new System.Drawing.Point(112, 60);
            this.txtPath.Name = "txtPath";
            this.txtPath.ReadOnly = true;
            this.txtPath.Size = new System.Drawing.Size(328, 20);
            this.txtPath.TabIndex = 33;
            this.txtPath.Text = "";
            // 
            // lblPath
            // 
            this.lblPath.Location = new System.Drawing.Point(52, 62);
            this.lblPath.Name = "lblPath";
            this.lblPath.Size = new System.Drawing.Size(50, 16);
            this.lblPath.TabIndex = 32;
            this.lblPath.Text = "Pfad";
            // 
            // txtVersion
            // 
            this.txtVersion.BackColor = System.Drawing.SystemColors.Control;
            this.txtVersion.Location = new System.Drawing.Point(112, 36);
            this.txtVersion.Name = "txtVersion";
            this.txtVersion.ReadOnly = true;
            this.txtVersion.Size = new System.Drawing.Size(82, 20);
            this.txtVersion.TabIndex = 31;
            this.txtVersion.Text = "";
            // 
            // lblVersion
            // 
            this.lblVersion.Location = new System.Drawing.Point(52, 38);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(50, 16);
            this.lblVersion.TabIndex = 30;
            this.lblVersion.Text = "Version";
            // 
            // btOK
            // 
            this.btOK.BackColor = System.Drawing.SystemColors.Control;
            this.btOK.CausesValidation = false;
            this.btOK.Cursor = System.Windows.Forms.Cursors.Default;
            this.btOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btOK.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btOK.Location = new System.Drawing.Point(360, 206);
            this.btOK.Name = "btOK";
            this.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btOK.Size = new System.Drawing.Size(81, 21);
            this.btOK.TabIndex = 27;
            this.btOK.Text = "&OK";
            // 
            // lblTitle
            // 
            this.lblTitle.BackColor = System.Drawing.SystemColors.Control;
            this.lblTitle.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblTitle.Location = new System.Drawing.Point(52, 8);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblTitle.Size = new System.Drawing.Size(200, 24);
            this.lblTitle.TabIndex = 28;
            this.lblTitle.Tag = "NOLANG";
            this.lblTitle.Text = "Addin";
            // 
            // Image1
            // 
            this.Image1.Cursor = System.Windows.Forms.Cursors.Default;
            this.Image1.Image = new System.Drawing.Bitmap(32, 32);
            this.Image1.Location = new System.Drawing.Point(8, 6);
            this.Image1.Name = "Image1";
            this.Image1.Size = new System.Drawing.Size(32, 32);
            this.Image1.TabIndex = 29;
            this.Image1.TabStop = false;
            // 
            // ctrlAbout
            // 
            this.Controls.Add(this.lblMail);
            this.Controls.Add(this.lblSelbeRo);
            this.Controls.Add(this.lblDevelopment);
            this.Controls.Add(this.lblCopyright);
            this.Controls.Add(this.PictureBox1);
            this.Controls.Add(this.GroupBox1);
            this.Controls.Add(this.txtPath);
            this.Controls.Add(this.lblPath);
            this.Controls.Add(this.txtVersion);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.btOK);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.Image1);
            this.Name = "ctrlAbout";
            this.Size = new System.Drawing.Size(446, 232);
            this.ResumeLayout(false);

        }
		
		public override string IPACTwareDescriptor_id
		{
			get
			{
				return "{7A1A8D95-1877-44f6-9919-B60297198F1C}";
			}
		}
		
		
		public override bool IPACTwareControl_Initialise(PWID.IPACTwareControlEvents eventsink, PWID.IPACTwareDescriptor srcobj, PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			bool a = false;
			PWCommon.modDebug.TraceIn();
			base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
			
			m_PWEvent = eventsink;
			m_PWWindow = (PWID.IPACTwareWindow) eventsink;
			
			// srcobj must be the clsAddin that asked for this control, and eventsink must also
			// implement IPACTwareWindow; both casts throw otherwise.
			m_Source = ((clsAddin) (object) srcobj);
			
			m_Language = new PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, this, null);
			
			string title;
			System.Reflection.Assembly assm;
			
			// The path is the file of the assembly that defines the add-in's type; it is repeated
			// in the tooltip because the box may be too narrow to show it.
			assm = System.Reflection.Assembly.GetAssembly(m_Source.GetType());
			txtPath.Text = assm.Location;
			ToolTip.SetToolTip(this.txtPath, assm.Location);
			
			txtVersion.Text = ((PWID.IPACTwareDescriptor) m_Source).version;
			title = ((PWID.IPACTwareInfomation) m_Source).Name;
			lblTitle.Text = title;
			// Example: an add-in name "Plant view" gives the caption "Plant view Info".
			m_PWWindow.Caption = title + " Info";
			
			a = true;
			PWCommon.modDebug.TraceOut();
			return a;
		}
		
		public override bool IPACTwareControl_Unload()
		{
			bool a = false;
			PWCommon.modDebug.TraceIn();
			if (m_PWEvent != null)
			{
				// The host is told about the unload before the references are dropped.
				m_PWEvent.OnUnload();
			}
			m_PWEvent = null;
			m_PWWindow = null;
			m_Source = null;
			
			
			a = true;
			PWCommon.modDebug.TraceOut();
			return a;
		}
		
		public override int IPACTwareControl_Language
		{
			get
			{
				// Falls back to the base value before initialisation or after unload, when
				// m_Source is null.
				if (m_Source != null)
				{
					if (m_Source.MainLanguage != null)
					{
						return m_Source.MainLanguage.SelectedLCID;
					}
				}
				return base.IPACTwareControl_Language;
			}
			set
			{
				PWCommon.modDebug.TraceIn();
				base.IPACTwareControl_Language = value;
				if (m_Source != null)
				{
					if (m_Source.MainLanguage != null)
					{
						// This sets the LCID on the add-in's shared language object, so every
						// other user of MainLanguage sees the change too.
						m_Source.MainLanguage.SetLanguageLcid(value, false);
					}
				}
				m_Language.Update();
				
				PWCommon.modDebug.TraceOut();
			}
		}
		
		protected override void OnLoad(EventArgs e)
		{
			PWCommon.modDebug.TraceIn();
			// Both accept and cancel point at btOK, whose DialogResult is OK, so Enter and Esc
			// close the host form the same way.
			ParentForm.AcceptButton = btOK;
			ParentForm.CancelButton = btOK;
			PWCommon.modDebug.TraceOut();
			base.OnLoad(e);
		}
	}
}
