// Stand-in for a vendor's HART communication DTM (an FDT DTM the PW-IDL device object hosts), its
// channels, the HART network behind each channel, and HART device DTMs. "StandInHART.CommDtm" is the
// communication DTM: it makes its channel DTMs itself ("StandInHART.Channel", one per channel of
// Network), takes observers of its scan callbacks through the escape PACTWARE_ADD_CALLBACK_OBSERVER
// and describes its device type (IDtmInformation). A channel answers the FDT topology scan, connect,
// HART command-0 transaction and disconnect from Network, each answer posted to the UI thread as a
// DTM would send it later. "StandInHART.Device" is a HART device DTM; its catalogue entry's name
// selects the device type it describes (Catalogue). Registry entries: 019_PWPO/src/PWPO.settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using Jigfdt.Fdt100;
using PACTwareDTM;

namespace StandInHART
{
    /// <summary>One simulated HART field device.</summary>
    public class HartDevice
    {
        public int ShortAddress; public int ManufacturerId; public int DeviceType;
        public int CommandRevision = 5; public int DeviceRevision; public int SoftwareRevision = 1; public int HardwareRevision = 2;
        public int DeviceId;
        /// <summary>A mute device answers the scan but not a connect.</summary>
        public bool Mute;
        /// <summary>The device's values by DTM parameter name: its tag, and what a download wrote.</summary>
        public readonly Hashtable Values = new Hashtable();
        public string Tag { get { return (string)Values["TAGNAME"]; } set { Values["TAGNAME"] = value; } }

        public HartDevice(int address, string tag, int manufacturer, int type, int revision, int id)
        {
            ShortAddress = address; Tag = tag; ManufacturerId = manufacturer; DeviceType = type; DeviceRevision = revision; DeviceId = id;
        }

        /// <summary>The reply data of HART command 0 as hex text: 254, manufacturer, device type,
        /// preambles, universal and device revision, software revision, hardware revision (upper five
        /// bits), flags, three bytes of device id.</summary>
        public string CommandZero()
        {
            return string.Format("FE{0:X2}{1:X2}05{2:X2}{3:X2}{4:X2}{5:X2}00{6:X6}", ManufacturerId, DeviceType,
                CommandRevision, DeviceRevision, SoftwareRevision, HardwareRevision << 3, DeviceId);
        }
    }

    public static class Network
    {
        public const string HART = "036D1498-387B-11D4-86E1-00E0987270B9";

        /// <summary>Channels by name, each with the devices that answer on it.</summary>
        public static readonly Dictionary<string, List<HartDevice>> Channels = new Dictionary<string, List<HartDevice>>
        {
            { "COM1", new List<HartDevice> {
                new HartDevice(0, "PT-100", 38, 100, 1, 0x0000A1),
                new HartDevice(1, "TT-200", 38, 200, 2, 0x0000A2) } },
            { "COM2", new List<HartDevice> {
                new HartDevice(2, "LT-300", 38, 101, 1, 0x0000A3),
                new HartDevice(3, "FT-400", 99, 1, 1, 0x0000A4) } },
        };

        /// <summary>Channels whose scan request is refused.</summary>
        public static readonly List<string> Refusing = new List<string>();

        /// <summary>Device DTM catalogue entries (their names) with manufacturer id, device type and
        /// sub device type (the device revision they are for, or "").</summary>
        public static readonly Dictionary<string, string[]> Catalogue = new Dictionary<string, string[]>
        {
            { "standinhartpressure", new[] { "38", "100", "" } },
            { "standinharttemp1", new[] { "38", "200", "1" } },
            { "standinharttemp2", new[] { "38", "200", "2" } },
        };

        /// <summary>The FDT device type description of a DTM: HART as "required" (device) or
        /// "supported" (communication DTM).</summary>
        public static string DeviceType(string name, string vendor, string manufacturer, string type, string sub, string communication)
        {
            return "<fdt:DtmDeviceType xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\" manufacturerId=\"" + manufacturer
                + "\" deviceTypeId=\"" + type + "\" subDeviceType=\"" + sub + "\"><fdt:VersionInformation name=\"" + name
                + "\" vendor=\"" + vendor + "\" version=\"1.0\" date=\"2026-01-01\"/><fdt:BusCategories><fdt:BusCategory busCategory=\""
                + HART + "\"><fdt:CommunicationTypeEntry communicationType=\"" + communication
                + "\"/></fdt:BusCategory></fdt:BusCategories></fdt:DtmDeviceType>";
        }

        /// <summary>Runs the answer later on the thread of the caller's message loop.</summary>
        internal static void Later(Action answer)
        {
            SynchronizationContext context = SynchronizationContext.Current;
            if (context == null) answer(); else context.Post(delegate { answer(); }, null);
        }
    }

    [ProgId("StandInHART.CommDtm")]
    public class CommDtm : StandInDTM.DtmBase, PACTwareConfigDTM, IDtm, IDtmChannel, IDtmInformation
    {
        /// <summary>Observers of the scan callbacks (IDtmEvents).</summary>
        internal readonly List<IDtmEvents> Observers = new List<IDtmEvents>();

        protected override string Nicname { get { return "standinhartcomm"; } }
        protected override void AddDefaults(PACTwareParameters pars) { pars.Add("TAGNAME", "HART", true); }

        public new bool Create(PACTwareConfigDTM parent)
        {
            base.Create(parent);
            foreach (string name in Network.Channels.Keys)
            {
                Channel channel = new Channel(name);
                channel.Create(this);
                ChildDTMs.Add(channel);
            }
            return true;
        }

        public new object Escape(PACTwareConfigDTM ctrl, string action, object data)
        {
            IDtmEvents sink = data as IDtmEvents;
            if (action == "PACTWARE_ADD_CALLBACK_OBSERVER" && sink != null) { Observers.Add(sink); return true; }
            if (action == "PACTWARE_REMOVE_CALLBACK_OBSERVER" && sink != null) return Observers.Remove(sink);
            return base.Escape(ctrl, action, data);
        }

        public IFdtChannelCollection GetChannels()
        {
            ChannelCollection channels = new ChannelCollection();
            foreach (PACTwareConfigDTM child in ChildDTMs) if (child is Channel) channels.Items.Add((Channel)child);
            return channels;
        }

        public string GetInformation()
        {
            return Network.DeviceType("HART Communication", "Stand-in HART Devices", "", "", "", "supported");
        }

        public bool Config(string user) { return true; }
        public bool Environment(string systemTag, IFdtContainer container) { return true; }
        public bool InitNew(string deviceType) { return true; }
        public bool PrepareToDelete() { return true; }
        public bool PrepareToRelease() { return true; }
        public bool SetCommunication(IFdtCommunication communication) { return true; }
        public bool PrepareToReleaseCommunication() { return true; }
        public bool ReleaseCommunication() { return true; }
        public bool PrivateDialogEnabled(bool enabled) { return true; }
        public bool SetLanguage(int languageId) { return true; }
        public bool InvokeFunctionRequest(string invokeId, string functionCall) { return false; }
        public string GetFunctions(string operationState) { return ""; }
    }

    /// <summary>The channels of a communication DTM; Item is 1-based.</summary>
    public class ChannelCollection : IFdtChannelCollection
    {
        internal readonly List<Channel> Items = new List<Channel>();
        public int Count { get { return Items.Count; } }
        public IFdtChannel Item(int index) { return Items[index - 1]; }
    }

    /// <summary>A channel of the communication DTM, online with it, and the HART network behind it.</summary>
    [ProgId("StandInHART.Channel")]
    public class Channel : StandInDTM.BusMaster, PACTwareConfigDTM, IFdtChannel, IFdtCommunication, IFdtChannelSubTopology
    {
        private readonly Dictionary<string, HartDevice> m_Connections = new Dictionary<string, HartDevice>();
        private IFdtCommunicationEvents m_Callback;

        public Channel() : this("COM1") { }
        public Channel(string name) { Parameter.Item("CHANNEL").value = name; typename = "standinhartchannel"; }

        /// <summary>The channel's name is a parameter, so a project keeps it.</summary>
        protected override void AddDefaults(PACTwareParameters pars) { base.AddDefaults(pars); pars.Add("CHANNEL", "COM1", true); }
        private string m_Name { get { return (string)Parameter.Item("CHANNEL").value; } }

        protected override string Nicname { get { return "standinhartchannel"; } }
        public new string Caption { get { return m_Name; } }
        public override bool Connected { get { return ParentDTM != null && ParentDTM.Connected; } }
        public override void Analyse() { throw new NotSupportedException(); }

        internal List<HartDevice> Devices { get { return Network.Channels[m_Name]; } }

        public string GetChannelPath() { return "HART/" + m_Name; }

        public string GetSupportedProtocols()
        {
            return "<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><fdt:BusCategories><fdt:BusCategory busCategory=\"" + Network.HART + "\"/></fdt:BusCategories></FDT>";
        }

        /// <summary>Answers with the devices of this channel through the communication DTM's observers.</summary>
        public bool ScanRequest(string invokeId)
        {
            if (!Connected || Network.Refusing.Contains(m_Name)) return false;
            string response = "<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\" xmlns:fdthart=\"x-schema:FDTHARTDataTypesSchema.xml\" xmlns:fdthartdevice=\"x-schema:FDTHARTDeviceTypeIdentSchema.xml\">";
            foreach (HartDevice d in Devices)
                response += "<fdthartdevice:HARTDevice fdthart:shortAddress=\"" + d.ShortAddress + "\" fdt:tag=\"" + d.Tag + "\" fdthart:manufacturerId=\"" + d.ManufacturerId
                    + "\" fdthart:deviceTypeId=\"" + d.DeviceType + "\" fdthart:subDeviceType=\"\"/>";
            response += "</FDT>";
            CommDtm comm = (CommDtm)ParentDTM;
            Network.Later(delegate
            {
                foreach (IDtmEvents sink in comm.Observers.ToArray()) sink.OnProgress(Caption, "Scan", 100, false);
                foreach (IDtmEvents sink in comm.Observers.ToArray()) sink.OnScanResponse(invokeId, response);
            });
            return true;
        }

        private const string CHEAD = "<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">";

        private static string Attribute(string xml, string name)
        {
            int pos = xml.IndexOf(name + "=\"");
            if (pos < 0) return "";
            pos += name.Length + 2;
            return xml.Substring(pos, xml.IndexOf('"', pos) - pos);
        }

        /// <summary>Connects the device at the request's short address; a missing device fails.</summary>
        public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string fieldbusFrame)
        {
            if (!Connected) return false;
            m_Callback = callBack;
            string address = Attribute(fieldbusFrame, "shortAddress");
            HartDevice device = Devices.Find(d => d.ShortAddress.ToString() == address && !d.Mute);
            string reference = device == null ? "" : Guid.NewGuid().ToString("B");
            if (device != null) m_Connections[reference] = device;
            Network.Later(() => callBack.OnConnectResponse(invokeId, CHEAD + "<ConnectResponse communicationReference=\"" + reference + "\"/></FDT>"));
            return true;
        }

        /// <summary>Answers HART command 0 of a connected device.</summary>
        public bool TransactionRequest(string invokeId, string fieldbusFrame)
        {
            HartDevice device;
            string reference = Attribute(fieldbusFrame, "communicationReference");
            if (m_Callback == null || !m_Connections.TryGetValue(reference, out device) || Attribute(fieldbusFrame, "commandNumber") != "0") return false;
            IFdtCommunicationEvents callBack = m_Callback;
            string data = device.CommandZero();
            Network.Later(() => callBack.OnTransactionResponse(invokeId, CHEAD + "<DataExchangeResponse communicationReference=\"" + reference + "\"><fdt:CommunicationData byteArray=\"" + data + "\"/></DataExchangeResponse></FDT>"));
            return true;
        }

        public bool DisconnectRequest(string invokeId, string fieldbusFrame)
        {
            if (m_Callback == null || !m_Connections.Remove(Attribute(fieldbusFrame, "communicationReference"))) return false;
            IFdtCommunicationEvents callBack = m_Callback;
            Network.Later(() => callBack.OnDisconnectResponse(invokeId, CHEAD + "<DisconnectResponse/></FDT>"));
            return true;
        }

        public void Abort(string fieldbusFrame) { m_Connections.Clear(); }
        public bool SequenceBegin(string fieldbusFrame) { return false; }
        public bool SequenceStart(string fieldbusFrame) { return false; }
        public bool SequenceEnd(string fieldbusFrame) { return false; }
    }

    /// <summary>A HART device DTM; its catalogue entry's name (typename) picks its device type. Its
    /// device is its channel's network device at its address (none: it does not connect).</summary>
    [ProgId("StandInHART.Device")]
    public class Device : StandInDTM.Device, PACTwareConfigDTM, IDtmInformation, IDtmParameter
    {
        protected override string Nicname { get { return typename; } }

        public string GetInformation()
        {
            string[] type;
            if (!Network.Catalogue.TryGetValue(typename, out type)) throw new NotSupportedException("no device type " + typename);
            return Network.DeviceType(typename, "Stand-in HART Devices", type[0], type[1], type[2], "required");
        }

        private object Address
        {
            get { foreach (PACTwareParameter p in Parameter) if (p.name == "ADDRESS") return p.value; return null; }
            set { foreach (PACTwareParameter p in Parameter) if (p.name == "ADDRESS") p.value = value; }
        }

        protected override Hashtable Memory
        {
            get
            {
                HartDevice device = ((Channel)ParentDTM).Devices.Find(d => d.ShortAddress == Convert.ToInt32(Address));
                return device == null ? null : device.Values;
            }
        }

        public string GetParameters(string parameterPath)
        {
            return "<DtmDevice xmlns=\"x-schema:DTMParameterSchema.xml\"><BusInformation><SlaveAddress slaveAddress=\"" + Address + "\"/></BusInformation></DtmDevice>";
        }

        public bool SetParameters(string parameterPath, string xmlDocument)
        {
            int pos = xmlDocument.IndexOf("slaveAddress=\"");
            if (pos < 0) return false;
            pos += 14;
            Address = Convert.ToInt32(xmlDocument.Substring(pos, xmlDocument.IndexOf('"', pos) - pos));
            return true;
        }
    }
}
