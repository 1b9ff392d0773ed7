/*
 * Header panel showing a device icon, a company logo, the product and family names, and a device
 * tag. The overload that takes a parameter id reads the tag from a data set and stays subscribed
 * to that value, so later changes update the label. The string overload fills the panel once. The
 * subscription is dropped on reconfiguration or disposal.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using Ixmetia.DTMKit;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Trace;
using System.IO;

namespace Ixmetia.DTMKit.Controls.BasicControls
{
	using Parameter = Ixmetia.DTMKit.DeviceDescription.Parameter;
	public class IdentificationArea : UserControl
	{
		private System.Windows.Forms.PictureBox pictureBoxDeviceLogo;
		private System.Windows.Forms.PictureBox pictureBoxCompanyLogo;
		private System.Windows.Forms.Panel panelDeviceInfos;
		private System.Windows.Forms.Label labelDeviceName;
		private System.Windows.Forms.Label labelDeviceSpecificInfo;
		private Ixmetia.Common.Localization.ResourceManagerSetter resourceManagerSetter1;
		private System.Windows.Forms.Label labelDeviceDescription;
		/// <summary>
		/// The value currently subscribed to, kept so that its handler can be detached later.
		/// </summary>
		private ParameterValue deviceTagValue;

		public string LabelDeviceName
		{
			set { labelDeviceName.Text = value; }
			get { return labelDeviceName.Text; }
		}

		public string LabelDeviceDescription
		{
			set { labelDeviceDescription.Text = value; }
			get { return labelDeviceDescription.Text; }
		}

		public string LabelDeviceSpecificInfo
		{
			set { labelDeviceSpecificInfo.Text = value; }
			get{ return labelDeviceSpecificInfo.Text; }
		}

		public Image DeviceIcon
		{
			set { pictureBoxDeviceLogo.Image = value; }
			get { return pictureBoxDeviceLogo.Image; }
		}

		public Image CompanyIcon
		{
			set { pictureBoxCompanyLogo.Image = value; }
			get { return pictureBoxCompanyLogo.Image; }
		}

		public Color BackgroundColor
		{
			// The chained assignment paints the control and both picture boxes the same color.
			set { this.BackColor = this.pictureBoxCompanyLogo.BackColor = this.pictureBoxDeviceLogo.BackColor = value; }
			get { return this.BackColor; }
		}


		public IdentificationArea()
		{
			InitializeComponent();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Detaching here stops the parameter value from calling into a disposed control.
				UnsubscribeDeviceTag();
			}
			base.Dispose(disposing);
		}

		private void UnsubscribeDeviceTag()
		{
			if (deviceTagValue != null)
			{
				deviceTagValue.ParameterChangedEvent -= OnParameterDeviceTagChanged;
				deviceTagValue = null;
			}
		}

		private void LogAndAssertDeviceTagParameterError(string errorDetail)
		{
			// Writes the fixed sentence, followed directly by the detail, to the error logger;
			// nothing is thrown.
			string error = string.Format("The identification area cannot display the device tag parameter.");
			error += errorDetail;
			KitLogger.GetErrorLogger().Error(error);
		}

		/// <summary>
		/// A delegate to show the changed DeviceTag on the identification area.
		/// </summary>
		/// <param name="e">The event arguments containing informations about the changed parameter.</param>
		private void OnParameterDeviceTagChanged(ParameterChangedEventArgs e)
		{ 
			// Changes may come from another thread, so BeginInvoke reposts this handler to the UI
			// thread, where the label is updated.
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new ParameterValue.ParameterChangedHandler(OnParameterDeviceTagChanged), new object[] { e });
			}
			else
			{
				LabelDeviceSpecificInfo = Convert.ToString(e.NewValue);
			}
		}

		public void ConfigureIdentificationArea(DTMBO bo, ParameterDataSet dataSet, uint deviceTag)
		{
			string tag = "";
			// Dropping the old subscription first means reconfiguring never leaves two values
			// feeding the label.
			UnsubscribeDeviceTag();
			Parameter param = ((Parameters)bo.Kernel.Parameters).Manager.GetParameter(deviceTag);

			if(param != null)
			{
				ParameterValue value = dataSet.Read(param);

				if (value != null)
				{
					tag = value.DisplayValue;
					value.ParameterChangedEvent += OnParameterDeviceTagChanged;
					deviceTagValue = value;
				}
				else
				{
					// The id is written in lowercase hex, so 255 appears as 'ff'.
					LogAndAssertDeviceTagParameterError(string.Format("The value for the parameter '{0}' could not be found in the dataset.", deviceTag.ToString("x")));
				}
			}
			else
			{
				LogAndAssertDeviceTagParameterError(string.Format("The parameter '{0}' could not be found in the dataset.", deviceTag.ToString("x")));
			}
			
			// If either lookup fails, the tag stays "" and the rest of the panel is still filled.
			ConfigureIdentificationArea(bo, tag);
	
		}

		public void ConfigureIdentificationArea(DTMBO bo, string deviceTag)
		{
			BackgroundColor = Color.White;
		    // A missing icon or logo file leaves that picture box as it was, and no error is
		    // raised.
		    if (File.Exists(bo.DeviceIconFile))
            {
				DeviceIcon = new Bitmap(bo.DeviceIconFile);
            }
            if (File.Exists(bo.CompanyLogoFile))
            {
				CompanyIcon = new Bitmap(bo.CompanyLogoFile);
            }
			LabelDeviceName = bo.Kernel.DeviceProductDisplayedName;
			LabelDeviceDescription = bo.Kernel.DeviceFamilyDisplayedName;
			LabelDeviceSpecificInfo = deviceTag;
		}        

		#region Component Designer generated code
		private void InitializeComponent()
		{
			this.pictureBoxDeviceLogo = new System.Windows.Forms.PictureBox();
			this.pictureBoxCompanyLogo = new System.Windows.Forms.PictureBox();
			this.panelDeviceInfos = new System.Windows.Forms.Panel();
			this.labelDeviceSpecificInfo = new System.Windows.Forms.Label();
			this.labelDeviceDescription = new System.Windows.Forms.Label();
			this.labelDeviceName = new System.Windows.Forms.Label();
			this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
			System.ComponentModel.ComponentResourceManager resources = Ixmetia.Common.Localization.ResourceManagerProvider.GetResourceManager(typeof(IdentificationArea));
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxDeviceLogo)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxCompanyLogo)).BeginInit();
			this.panelDeviceInfos.SuspendLayout();
			this.SuspendLayout();
			// 
			// pictureBoxDeviceLogo
			// 
			resources.ApplyResources(this.pictureBoxDeviceLogo, "pictureBoxDeviceLogo");
			this.pictureBoxDeviceLogo.Name = "pictureBoxDeviceLogo";
			this.pictureBoxDeviceLogo.TabStop = false;
			// 
			// pictureBoxCompanyLogo
			// 
			resources.ApplyResources(this.pictureBoxCompanyLogo, "pictureBoxCompanyLogo");
			this.pictureBoxCompanyLogo.Name = "pictureBoxCompanyLogo";
			this.pictureBoxCompanyLogo.TabStop = false;
			// 
			// panelDeviceInfos
			// 
			resources.ApplyResources(this.panelDeviceInfos, "panelDeviceInfos");
			this.panelDeviceInfos.Controls.Add(this.labelDeviceSpecificInfo);
			this.panelDeviceInfos.Controls.Add(this.labelDeviceDescription);
			this.panelDeviceInfos.Controls.Add(this.labelDeviceName);
			this.panelDeviceInfos.Controls.Add(this.pictureBoxDeviceLogo);
			this.panelDeviceInfos.Name = "panelDeviceInfos";
			// 
			// labelDeviceSpecificInfo
			// 
			resources.ApplyResources(this.labelDeviceSpecificInfo, "labelDeviceSpecificInfo");
			this.labelDeviceSpecificInfo.Name = "labelDeviceSpecificInfo";
			// 
			// labelDeviceDescription
			// 
			resources.ApplyResources(this.labelDeviceDescription, "labelDeviceDescription");
			this.labelDeviceDescription.Name = "labelDeviceDescription";
			// 
			// labelDeviceName
			// 
			resources.ApplyResources(this.labelDeviceName, "labelDeviceName");
			this.labelDeviceName.Name = "labelDeviceName";
			// 
			// IdentificationArea
			// 
			this.Controls.Add(this.panelDeviceInfos);
			this.Controls.Add(this.pictureBoxCompanyLogo);
			this.Name = "IdentificationArea";
			resources.ApplyResources(this, "$this");
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxDeviceLogo)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxCompanyLogo)).EndInit();
			this.panelDeviceInfos.ResumeLayout(false);
			this.panelDeviceInfos.PerformLayout();
			this.ResumeLayout(false);
		}
		#endregion
	}
}
