/*
 * Builds a fixed-size about panel that shows the add-in's name in bold, its version and the file
 * path of the assembly that defines it, the last two in read-only text boxes. Nothing is filled in
 * until IPACTwareControl_Initialise runs. That call keeps the event sink, uses it as the host
 * window whose caption becomes the name plus " Info", and reads the version and name from the
 * add-in object. IPACTwareControl_Unload notifies the sink and drops these references, and the
 * Language property reads and writes the add-in's main language through them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace PWPROJECT3
{
	/// <summary>
	/// About box of the project view add-in: title, version and location of the add-in.
	/// </summary>
	public class ctrlAbout:PWUtil3.ctrlPWBase
	{
		private Label lblTitle = new Label();
		private Label lblVersion = new Label();
		private Label lblPath = new Label();
		private TextBox txtVersion = new TextBox();
		private TextBox txtPath = new TextBox();
		private Button btOK = new Button();
		private ToolTip ToolTip = new ToolTip();
		private PWID.IPACTwareWindow m_PWWindow;
		private PWID.IPACTwareControlEvents m_PWEvent;
		private clsAddin m_Source;
		private PWUtil3.clsControlLanguageHelper m_Language;

		public ctrlAbout()
		{
			lblTitle.Name = "lblTitle";
			lblTitle.Tag = "NOLANG";
			lblTitle.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Bold);
			lblTitle.SetBounds(52, 8, 300, 24);
			lblVersion.Name = "lblVersion";
			lblVersion.Text = "Version";
			lblVersion.SetBounds(52, 38, 50, 16);
			txtVersion.Name = "txtVersion";
			txtVersion.ReadOnly = true;
			txtVersion.SetBounds(112, 36, 82, 20);
			lblPath.Name = "lblPath";
			lblPath.Text = "Path";
			lblPath.SetBounds(52, 62, 50, 16);
			txtPath.Name = "txtPath";
			txtPath.ReadOnly = true;
			txtPath.SetBounds(112, 60, 328, 20);
			btOK.Name = "btOK";
			btOK.Text = "&OK";
			btOK.DialogResult = DialogResult.OK;
			btOK.SetBounds(360, 206, 81, 21);
			Controls.AddRange(new Control[] {lblTitle, lblVersion, txtVersion, lblPath, txtPath, btOK});
			Name = "ctrlAbout";
			Size = new Size(446, 232);
		}

		public override string IPACTwareDescriptor_id
		{
			get
			{
				return Consts.CCLASSID_CTRL_ABOUT;
			}
		}

		/// <summary>
		/// The event sink must also be the host window and srcobj the clsAddin.
		/// </summary>
		public override bool IPACTwareControl_Initialise(PWID.IPACTwareControlEvents eventsink, PWID.IPACTwareDescriptor srcobj, PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
			PWCommon.modDebug.TraceIn();
			base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
			m_PWEvent = eventsink;
			// Throws InvalidCastException when the sink does not also implement IPACTwareWindow.
			// The window reference is needed to set its caption below.
			m_PWWindow = (PWID.IPACTwareWindow) eventsink;
			m_Source = (clsAddin) srcobj;
			// Created only after m_Source is assigned, because it reads the add-in's MainLanguage.
			// The Language setter refreshes it through Update.
			m_Language = new PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, this, null);

			string location = System.Reflection.Assembly.GetAssembly(m_Source.GetType()).Location;
			txtPath.Text = location;
			ToolTip.SetToolTip(txtPath, location);
			txtVersion.Text = ((PWID.IPACTwareDescriptor) m_Source).version;
			lblTitle.Text = ((PWID.IPACTwareInfomation) m_Source).Name;
			m_PWWindow.Caption = lblTitle.Text + " Info";
			PWCommon.modDebug.TraceOut();
			return true;
		}

		public override bool IPACTwareControl_Unload()
		{
			PWCommon.modDebug.TraceIn();
			// OnUnload is sent only if Initialise stored a sink. Clearing m_Source makes the
			// Language getter fall back to the base value.
			if (m_PWEvent != null)
			{
				m_PWEvent.OnUnload();
			}
			m_PWEvent = null;
			m_PWWindow = null;
			m_Source = null;
			PWCommon.modDebug.TraceOut();
			return true;
		}

		public override int IPACTwareControl_Language
		{
			get
			{
				if (m_Source != null && m_Source.MainLanguage != null)
				{
					return m_Source.MainLanguage.SelectedLCID;
				}
				return base.IPACTwareControl_Language;
			}
			set
			{
				base.IPACTwareControl_Language = value;
				// The add-in's shared language changes only while m_Source is set, but the helper,
				// once created, is updated in either case.
				if (m_Source != null && m_Source.MainLanguage != null)
				{
					m_Source.MainLanguage.SetLanguageLcid(value, false);
				}
				if (m_Language != null)
				{
					m_Language.Update();
				}
			}
		}

		/// <summary>
		/// OK serves as both accept and cancel, so Enter and Escape close the dialog.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			// ParentForm is null while the control is not placed on a form, and then Enter and
			// Escape are not wired to OK.
			if (ParentForm != null)
			{
				ParentForm.AcceptButton = btOK;
				ParentForm.CancelButton = btOK;
			}
			base.OnLoad(e);
		}
	}
}
