namespace PWDO_TCI
{
	/// <summary>
	/// One device of a TPF description: its reference (kept by the project node linked to it),
	/// subsystem, name, bus address, additional info and whether it is the selected one.
	/// </summary>
	public class clsTPFDevice
	{
		private string	m_DeviceReference;
		private string	m_SubsystemName;
		private string	m_DeviceName;
		private string	m_BusAddress;
		private string	m_AdditionalInfo;
		private bool	m_DeviceSelected;

		internal clsTPFDevice(string reference, string subsystem, string name, string busaddress, string info, bool selected)
		{
			m_DeviceReference	= reference;
			m_SubsystemName		= subsystem;
			m_DeviceName		= name;
			m_BusAddress		= busaddress;
			m_AdditionalInfo	= info;
			m_DeviceSelected	= selected;
		}

		public string DeviceReference { get { return m_DeviceReference; } }
		public string SubsystemName { get { return m_SubsystemName; } }
		public string DeviceName { get { return m_DeviceName; } }
		public string BusAddress { get { return m_BusAddress; } }
		public string AdditionalInfo { get { return m_AdditionalInfo; } }
		public bool DeviceSelected { get { return m_DeviceSelected; } }
	}
}
