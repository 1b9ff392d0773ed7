/*
 * An About control with a fixed layout, which the frame fills through IPACTwareControl_Initialise.
 * The descriptor's name becomes the title and the window caption, and its version and assembly
 * path fill read-only boxes. Unload passes the stored event sink's OnUnload on and drops the sink,
 * and OnLoad makes OK the form's Enter and Escape button.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace PWDO_TCI
{
	/// <summary>
	/// About box of the TCI add-in: name, version and location of the add-in.
	/// </summary>
	public class ctrlAbout : PWUtil3.ctrlPWBase
	{
		private Label lblTitle = new Label();
		private TextBox txtVersion = new TextBox();
		private TextBox txtPath = new TextBox();
		private Button btOK = new Button();
		private PWID.IPACTwareControlEvents m_PWEvent;

		public ctrlAbout()
		{
			lblTitle.Name = "lblTitle";
			lblTitle.Tag = "NOLANG";
			lblTitle.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Bold);
			lblTitle.SetBounds(8, 8, 300, 24);
			txtVersion.ReadOnly = true;
			txtVersion.SetBounds(8, 36, 82, 20);
			txtPath.ReadOnly = true;
			txtPath.SetBounds(8, 60, 340, 20);
			btOK.Name = "btOK";
			btOK.Text = "&OK";
			btOK.DialogResult = DialogResult.OK;
			btOK.SetBounds(268, 92, 81, 21);
			Controls.AddRange(new Control[] {lblTitle, txtVersion, txtPath, btOK});
			Name = "ctrlAbout";
			Size = new Size(356, 120);
		}

		public override string IPACTwareDescriptor_id
		{
			get { return clsConsts.CCLASSID_CTRL_ABOUT; }
		}

		public override bool IPACTwareControl_Initialise(PWID.IPACTwareControlEvents eventsink, PWID.IPACTwareDescriptor srcobj, PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
			m_PWEvent = eventsink;
			// The casts require srcobj to be an IPACTwareInfomation and eventsink an
			// IPACTwareWindow; otherwise an InvalidCastException is thrown.
			lblTitle.Text = ((PWID.IPACTwareInfomation) srcobj).Name;
			txtVersion.Text = srcobj.version;
			// This is the file of the assembly that defines srcobj's runtime type.
			txtPath.Text = srcobj.GetType().Assembly.Location;
			((PWID.IPACTwareWindow) eventsink).Caption = lblTitle.Text + " Info";
			return true;
		}

		public override bool IPACTwareControl_Unload()
		{
			if (m_PWEvent != null)
			{
				m_PWEvent.OnUnload();
			}
			// With the sink cleared, a second Unload skips OnUnload.
			m_PWEvent = null;
			return true;
		}

		protected override void OnLoad(EventArgs e)
		{
			if (ParentForm != null)
			{
				ParentForm.AcceptButton = btOK;
				// Escape closes the dialog as OK too, since btOK's DialogResult is OK.
				ParentForm.CancelButton = btOK;
			}
			base.OnLoad(e);
		}
	}
}
