/*
 * Lets the user pick a file either by typing a path or through an open or save dialog, as chosen
 * by Mode. The name is handed back through FileName and FileChangedEvent. Reading FileName for an
 * existing file asks once whether to overwrite it. The answer is kept until the text changes or
 * ResetOverwriteExistingFilePermission is called.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Ixmetia.DTMKit;
using Ixmetia.DTMKit.Controls;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Trace;
using System.IO;
using Ixmetia.Common.Localization;

namespace Ixmetia.DTMKit.Controls.BasicControls
{
	using Manager = Ixmetia.Common.Localization.Manager;
	public class FlexibleFileSelector : System.Windows.Forms.UserControl
	{
		#region WIDGETS
		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.FileDialog mFileDialog;
		/// <summary>
		/// Becomes true once overwriting is accepted or a file is picked in the dialog. Any edit of
		/// the text box resets it to false.
		/// </summary>
		private bool OverwriteExistingFilesPermission;
		public enum ModeEnum
		{
			OPEN = 1,
			SAVE = 2,
		}
		private ModeEnum mMode = ModeEnum.OPEN;
		/// <summary>
		/// Each assignment creates a fresh dialog of the matching kind; values other than OPEN and
		/// SAVE change nothing.
		/// </summary>
		public ModeEnum Mode
		{
			get { return mMode; }
			set
			{
				switch (value)
				{
					case ModeEnum.OPEN:
						mMode = value;
						mFileDialog = new OpenFileDialog();
						break;
					case ModeEnum.SAVE:
						mMode = value;
						mFileDialog = new SaveFileDialog();
						break;
				}
			}
		}

		private string mFilter;
		private string mDefaultExtension="";

		// Eventdefinition
		public delegate void FileChanged(string newname);
		public event FileChanged FileChangedEvent;

		private System.Windows.Forms.GroupBox mGroupBox;
		public string Description
		{
			get { return mGroupBox.Text; }
			set { mGroupBox.Text = value; }
		}

		private System.Windows.Forms.Panel mPanel;
		private System.Windows.Forms.Button bStartFileDialog;
		private System.Windows.Forms.TextBox txtFileName;
		private Ixmetia.Common.Localization.ResourceManagerSetter resourceManagerSetter1;
		/// <summary>
		/// Returns the text unchanged when permission is held, the box is empty, or FileInfo cannot
		/// parse the path. For an existing file a Yes/No box appears: Yes stores permission and
		/// returns the text, while No empties the box and returns "".
		/// </summary>
		public string FileName
		{
			get
			{
				if (OverwriteExistingFilesPermission || txtFileName.Text == "")
				{
					return txtFileName.Text;
				}
				
				FileInfo file;
				try
				{
					file = new FileInfo(txtFileName.Text);
				}
				catch (Exception)
				{
					return txtFileName.Text;
				}

				if (file.Exists)
				{
					string message = Manager.GetResString(Config.DefaultResource+"MSG_TEXT_OVERWRITEPERMISSION", new object[]{file.FullName});
					string title = Manager.GetResString(Config.DefaultResource+"MSG_TITLE_OVERWRITEPERMISSION");
					if (System.Windows.Forms.MessageBox.Show(message, title, System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.Yes)
					{
						OverwriteExistingFilesPermission = true;
						return txtFileName.Text;
					}
					else
					{
						txtFileName.Text = "";
						return "";
					}
				}
				else
				{
					return txtFileName.Text;
				}
			}
			// Raising the event reads FileName, so setting an existing path without permission
			// prompts the user before listeners are told.
			set
			{
				txtFileName.Text = value;
				if(FileChangedEvent != null)
				{
					FileChangedEvent(FileName);
				}
			}
		}

		public string Filter
		{
			get { return mFilter;}
			set { mFilter = value; }
		}

		public string DefaultExtension
		{
			get { return mDefaultExtension;}
			set { mDefaultExtension = value; }
		}

		public bool LockedControl
		{
			get { return !mGroupBox.Enabled; }
			set
			{
				mGroupBox.Enabled = !value;
				txtFileName.ReadOnly = value;
				bStartFileDialog.Enabled = !value;
			}
		}
		#endregion

		/// <summary>
		/// The default constructor already made an open dialog; setting Mode to SAVE here replaces
		/// it.
		/// </summary>
		public FlexibleFileSelector(string description, ModeEnum mode): this()
		{
			Description = description;
			Mode = mode;

		}

		public FlexibleFileSelector()
		{

			InitializeComponent();
			ttpFileName = new OurToolTip();
			ttpFileName.SetToolTip(txtFileName, " ");
			switch (Mode)
			{
				case ModeEnum.OPEN:
					mFileDialog = new OpenFileDialog();
					break;
				case ModeEnum.SAVE:
					mFileDialog = new SaveFileDialog();
					break;
			}
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = Ixmetia.Common.Localization.ResourceManagerProvider.GetResourceManager(typeof(FlexibleFileSelector));
            this.mGroupBox = new System.Windows.Forms.GroupBox();
            this.mPanel = new System.Windows.Forms.Panel();
            this.bStartFileDialog = new System.Windows.Forms.Button();
            this.txtFileName = new System.Windows.Forms.TextBox();
           this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
            this.mGroupBox.SuspendLayout();
            this.mPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // mGroupBox
            // 
            this.mGroupBox.Controls.Add(this.mPanel);
            resources.ApplyResources(this.mGroupBox, "mGroupBox");
            this.mGroupBox.Name = "mGroupBox";
            this.mGroupBox.TabStop = false;
            // 
            // mPanel
            // 
            resources.ApplyResources(this.mPanel, "mPanel");
            this.mPanel.Controls.Add(this.bStartFileDialog);
            this.mPanel.Controls.Add(this.txtFileName);
            this.mPanel.Name = "mPanel";
            // 
            // bStartFileDialog
            // 
            resources.ApplyResources(this.bStartFileDialog, "bStartFileDialog");
            this.bStartFileDialog.Name = "bStartFileDialog";
            this.bStartFileDialog.Click += new System.EventHandler(this.bStartFileDialog_Click);
            // 
            // txtFileName
            // 
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.TextChanged += new System.EventHandler(this.txtFileName_TextChanged);
            // 
            // FlexibleFileSelector
            // 
            this.Controls.Add(this.mGroupBox);
            this.Name = "FlexibleFileSelector";
            resources.ApplyResources(this, "$this");
            this.mGroupBox.ResumeLayout(false);
            this.mPanel.ResumeLayout(false);
            this.mPanel.PerformLayout();
            this.ResumeLayout(false);

        }
		#endregion

		#region EventHandler
		private void bStartFileDialog_Click(object sender, System.EventArgs e)
		{
			try
			{
				SetupFileDialog();

				if (mFileDialog.ShowDialog() != DialogResult.OK)
				{
					return;
				}

				// Permission is granted first so the FileName read inside the setter does not
				// prompt. TextChanged is detached meanwhile so its handler does not reset that
				// permission.
				this.txtFileName.TextChanged -= this.txtFileName_TextChanged;
				this.OverwriteExistingFilesPermission = true;
				this.FileName = mFileDialog.FileName;
				this.txtFileName.TextChanged += this.txtFileName_TextChanged;
			}
			catch (Exception)
			{
			}
		}
		private OurToolTip ttpFileName;
		#endregion
		
		private void FilenameChangedHandler(object sender, System.EventArgs e)
		{
			ttpFileName.SetToolTip(txtFileName, FileName);
		}
		
		public void PrepareToRelease()
		{
			ttpFileName.RemoveAll();
			ttpFileName.Dispose();
		}
				
		/// <summary>
		/// Starts the dialog in the folder of the current text when that folder exists, and
		/// preselects the name. Open mode requires an existing file. Save mode allows a new one and
		/// appends DefaultExtension when none is typed.
		/// </summary>
		private void SetupFileDialog()
		{
			OpenFileDialog open = mFileDialog as OpenFileDialog;
			SaveFileDialog save = mFileDialog as SaveFileDialog;
		
			if (txtFileName.Text != "")
			{
				FileInfo finfo = new FileInfo(txtFileName.Text);
				if (finfo.Directory.Exists)
				{
					mFileDialog.InitialDirectory = finfo.DirectoryName;
				}
				mFileDialog.FileName = txtFileName.Text;
			}
			mFileDialog.Filter = mFilter;
			mFileDialog.DefaultExt = mDefaultExtension;
		
			if (save != null)
			{
				save.CheckFileExists = false;
				save.CheckPathExists = true;
				save.AddExtension = true;
				save.CreatePrompt = false;
			}
			if (open != null)
			{
				open.CheckFileExists = true;
				open.CheckPathExists = true;
			}
		}

		/// <summary>
		/// Makes the next FileName read of an existing file ask again.
		/// </summary>
		public void ResetOverwriteExistingFilePermission()
		{
			OverwriteExistingFilesPermission = false;
		}

		private void txtFileName_TextChanged(object sender, System.EventArgs e)
		{
			OverwriteExistingFilesPermission = false;
		}
	}
}
