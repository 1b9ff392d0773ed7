using System;
using System.Collections;
using System.IO;
using PWCommon;
using PWUtil3;

namespace PWDO_TCI
{
	/// <summary>
	/// The TPF description handed over with /TCI=&lt;file&gt;: the PLC's name, the ProgId of the
	/// communication server and the devices on its bus. The file is plain INI text:
	/// <code>
	/// [TPF]
	/// PLCName=PLC1
	/// CommServerProgId=StandInTCI.CommServer
	/// [Device1]
	/// Reference=DEV-0001
	/// Subsystem=Line 1
	/// Name=Pressure 1
	/// BusAddress=5
	/// Info=any text
	/// Selected=1
	/// </code>
	/// Devices are numbered from 1 without gaps; a missing entry reads as empty (Selected as not
	/// selected).
	/// </summary>
	public class clsTPFDescription : clsPWBase
	{
		private string		m_PLCName			= "";
		private string		m_CommServerProgId	= "";
		private ArrayList	m_DeviceList		= new ArrayList();

		/// <summary>
		/// Reads the file; null when it cannot be read or has no [TPF] section.
		/// </summary>
		public static clsTPFDescription CreateObject(string file)
		{
			clsTPFDescription desc = null;
			try
			{
				modDebug.TraceIn();
				Hashtable sections = ReadIni(file);
				Hashtable tpf = sections["TPF"] as Hashtable;
				if (tpf != null)
				{
					desc = new clsTPFDescription();
					desc.m_PLCName = Entry(tpf, "PLCName");
					desc.m_CommServerProgId = Entry(tpf, "CommServerProgId");
					Hashtable dev;
					for (int i = 1; (dev = sections["Device" + i] as Hashtable) != null; i++)
					{
						desc.m_DeviceList.Add(new clsTPFDevice(Entry(dev, "Reference"), Entry(dev, "Subsystem"),
							Entry(dev, "Name"), Entry(dev, "BusAddress"), Entry(dev, "Info"), Entry(dev, "Selected") == "1"));
					}
				}
				modDebug.TraceOut();
			}
			catch (Exception e)
			{
				modDebug.ShowExeption(e);
				desc = null;
			}
			return desc;
		}

		/// <summary>
		/// Sections by name (case-insensitive), each a table of its entries.
		/// </summary>
		private static Hashtable ReadIni(string file)
		{
			Hashtable sections = new Hashtable(StringComparer.OrdinalIgnoreCase);
			Hashtable section = null;
			foreach (string raw in File.ReadAllLines(file))
			{
				string line = raw.Trim();
				if (line == "" || line.StartsWith(";"))
					continue;
				if (line.StartsWith("[") && line.EndsWith("]"))
				{
					section = new Hashtable(StringComparer.OrdinalIgnoreCase);
					sections[line.Substring(1, line.Length - 2).Trim()] = section;
				}
				else if (section != null && line.IndexOf('=') > 0)
				{
					section[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim();
				}
			}
			return sections;
		}

		private static string Entry(Hashtable section, string key)
		{
			return section[key] as string ?? "";
		}

		protected override bool Dispose(bool disposing)
		{
			m_DeviceList.Clear();
			return true;
		}

		public string PLCName
		{
			get { return m_PLCName; }
		}

		public string CommServerProgId
		{
			get { return m_CommServerProgId; }
		}

		/// <summary>The devices (clsTPFDevice) in the order of the file, indexed from 0.</summary>
		public ArrayList DeviceList
		{
			get { return m_DeviceList; }
		}

		/// <summary>The first device with that reference, else null.</summary>
		public clsTPFDevice GetDeviceByReference(string reference)
		{
			foreach (clsTPFDevice device in m_DeviceList)
			{
				if (device.DeviceReference == reference)
					return device;
			}
			return null;
		}
	}
}
