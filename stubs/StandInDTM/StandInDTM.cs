// Stand-in for a vendor's PW-IDL device DTMs (ActiveX configuration DTMs with the PACTwareDTM type
// library's interfaces), and for the field devices behind them. "StandInDTM.Device" is a plain
// device DTM, "StandInDTM.BusMaster" a bus master (communication DTM) that adds device children,
// "StandInDTM.DeviceView" their parameter view control. Parameters are kept in memory; each DTM
// simulates its device: the device's values change only through a download, an upload reads
// them back. Catalogue entries: 019_PWPO/src/PWPO.settings; protocols: PWIDL.INI.
using System;
using System.Collections;
using System.Runtime.InteropServices;
using PACTwareDTM;

namespace StandInDTM
{
    /// <summary>What the device DTM and the bus master share.</summary>
    public abstract class DtmBase : PACTwareConfigDTM
    {
        /// <summary>The simulated device's own values, by parameter name.</summary>
        protected readonly Hashtable m_Device = new Hashtable();
        /// <summary>Where upload and download find the device's values; the DTM's own device here.</summary>
        protected virtual Hashtable Memory { get { return m_Device; } }
        private PACTwareConfigDTMs m_Childs = new ConfigDTMs();

        protected abstract string Nicname { get; }
        protected abstract void AddDefaults(PACTwareParameters pars);

        public string typename { get; set; } = "";
        public int Language { get; set; }
        public object dtmtype { get; set; } = 1;
        public PACTwareParameters Parameter { get; set; }
        public PACTwareConfigDTM ParentDTM { get; set; }
        public PACTwareConfigDTMs ChildDTMs { get { return m_Childs; } set { m_Childs = value; } }
        public PACTwareConfigDTM DTM { get; set; }
        public PACTwareEvent DTMEvent { get; set; }
        public virtual bool Connected { get; private set; }
        public string Caption { get { return typename + " " + Value("TAGNAME"); } }
        public string Name { get { return Nicname; } }
        public string Vendor { get { return "Stand-in Devices"; } }
        public string Description { get { return "Simulated " + Nicname; } }

        public event __PACTwareConfigDTM_ConnectRequestEventHandler ConnectRequest;
        public event __PACTwareConfigDTM_ProtocollEventHandler Protocoll;
        public event __PACTwareConfigDTM_BusyEventHandler Busy;
        public event __PACTwareConfigDTM_ChangeEventHandler Change;

        protected DtmBase()
        {
            SetDefaultParameters();
            foreach (PACTwareParameter p in Parameter) m_Device[p.name] = p.value;
        }

        private object Value(string name)
        {
            foreach (PACTwareParameter p in Parameter) if (p.name == name) return p.value;
            return null;
        }

        public void SetDefaultParameters()
        {
            Parameter = new PACTwareParametersClass();
            AddDefaults(Parameter);
        }

        public virtual PACTwareConfigDTM AddChild(string Class, string typename, ref PACTwareParameters pars)
        {
            return null;
        }

        public string DTMTypeClass(object dtmtype) { return "StandInDTM.DeviceView"; }
        public PACTwareContextMenue QueryContextMenue(object dtmtype) { return null; }

        public bool RemoveChild(PACTwareConfigDTM dtm)
        {
            ChildDTMs.Remove(dtm);
            return true;
        }

        /// <summary>A device under a bus master is reached only while the master is connected, and
        /// only at an address a device answers on: on the stand-in bus master's bus, one of its
        /// addresses; elsewhere, one where the device's memory is found.</summary>
        public bool Connect(PACTwareConfigDTM ctrl)
        {
            if (ParentDTM != null && !ParentDTM.Connected)
                throw new InvalidOperationException("bus master " + ParentDTM.Caption + " is not connected");
            if (ParentDTM != null && (ParentDTM.GetType() == typeof(BusMaster) && Array.IndexOf(BusMaster.BusAddresses, Convert.ToInt32(Value("ADDRESS"))) < 0 || Memory == null))
                throw new InvalidOperationException("no device answers at address " + Value("ADDRESS"));
            Connected = true;
            return true;
        }

        public bool Create(PACTwareConfigDTM parent)
        {
            ParentDTM = parent;
            return true;
        }

        public bool DisConnect(PACTwareConfigDTM ctrl)
        {
            Connected = false;
            return true;
        }

        public object Escape(PACTwareConfigDTM ctrl, string action, object data)
        {
            return action == "PACTWARE_PRINT_SUPPORTED" ? (object)false : null;
        }

        public void LoadParameter() { }
        public void Refresh() { }
        public void SaveParameter() { }
        public stdole.StdPicture LoadResPicture(int id, short format) { return null; }

        /// <summary>200 the class, 201 the catalogue name (Nicname), 202 the catalogue caption.</summary>
        public string LoadResString(int id)
        {
            switch (id)
            {
                case 200: return GetType().FullName;
                case 201: return Nicname;
                case 202: return Description;
            }
            throw new ArgumentException("no string " + id);
        }

        /// <summary>Writes the parameters into the device.</summary>
        public void DownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars)
        {
            if (!Connected) throw new InvalidOperationException("not connected");
            Hashtable memory = Memory;
            foreach (PACTwareParameter p in Parameter) memory[p.name] = p.value;
        }

        /// <summary>Reads the device's values back into the parameters.</summary>
        public void UploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars)
        {
            if (!Connected) throw new InvalidOperationException("not connected");
            Hashtable memory = Memory;
            foreach (PACTwareParameter p in Parameter) if (memory.ContainsKey(p.name)) p.value = memory[p.name];
            if (DTMEvent != null) DTMEvent.Change(this);
        }

        public int AsyncDownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters par) { throw new NotSupportedException(); }
        public int AsyncUploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters par) { throw new NotSupportedException(); }
        public void AsyncCallback(PACTwareConfigDTM ctrl, int id, PACTwareParameters par) { throw new NotSupportedException(); }
        public void AsyncAbort(PACTwareConfigDTM ctrl, int id) { throw new NotSupportedException(); }
        public bool ValidateChildParameter(PACTwareConfigDTM child, PACTwareParameter par) { return true; }
        public virtual void Analyse() { throw new NotSupportedException(); }
        public void PrintParameter(int hdc) { }

        public void AboutBox()
        {
            System.Windows.Forms.MessageBox.Show(Description + " (" + Vendor + ")", Nicname);
        }
    }

    [ProgId("StandInDTM.Device")]
    public class Device : DtmBase
    {
        protected override string Nicname { get { return "standindevice"; } }

        protected override void AddDefaults(PACTwareParameters pars)
        {
            pars.Add("TAGNAME", "TAG1", true);
            pars.Add("ADDRESS", 1, true);
            pars.Add("SETPOINT", 50.0, true);
            pars.Add("UNIT", "%", true);
        }
    }

    /// <summary>A bus master: its children are devices on the simulated bus.</summary>
    [ProgId("StandInDTM.BusMaster")]
    public class BusMaster : DtmBase
    {
        /// <summary>Addresses the simulated bus answers on, when scanned and when a device connects.</summary>
        public static int[] BusAddresses = { 1, 2 };

        protected override string Nicname { get { return "standinbusmaster"; } }

        protected override void AddDefaults(PACTwareParameters pars)
        {
            pars.Add("TAGNAME", "BUS1", true);
            pars.Add("BAUDRATE", 19200, true);
        }

        /// <summary>Creates the child DTM, places it under this one and takes the given values.</summary>
        public override PACTwareConfigDTM AddChild(string Class, string typename, ref PACTwareParameters pars)
        {
            PACTwareConfigDTM child = (PACTwareConfigDTM)Microsoft.VisualBasic.Interaction.CreateObject(Class, "");
            child.typename = typename;
            child.Create(this);
            if (pars != null)
                foreach (PACTwareParameter p in pars)
                    foreach (PACTwareParameter c in child.Parameter) if (c.name == p.name) c.value = p.value;
            ChildDTMs.Add(child);
            return child;
        }

        /// <summary>Scans the bus: one device child per answering address.</summary>
        public override void Analyse()
        {
            if (!Connected) throw new InvalidOperationException("not connected");
            for (int i = ChildDTMs.Count; i >= 1; i--) ChildDTMs.Remove(i);
            foreach (int address in BusAddresses)
            {
                PACTwareParameters pars = new PACTwareParametersClass();
                pars.Add("ADDRESS", address, true);
                pars.Add("TAGNAME", "TAG" + address, true);
                AddChild("StandInDTM.Device", "standindevice", ref pars);
            }
        }
    }

    /// <summary>Child DTMs, by 1-based index.</summary>
    public class ConfigDTMs : PACTwareConfigDTMs
    {
        private readonly ArrayList m_Items = new ArrayList();

        public void Add(PACTwareConfigDTM data) { m_Items.Add(data); }
        public PACTwareConfigDTM Item(object Index) { return (PACTwareConfigDTM)m_Items[Convert.ToInt32(Index) - 1]; }
        public void Remove(object Index)
        {
            if (Index is PACTwareConfigDTM) m_Items.Remove(Index); else m_Items.RemoveAt(Convert.ToInt32(Index) - 1);
        }
        public int Count { get { return m_Items.Count; } }
        public IEnumerator GetEnumerator() { return m_Items.GetEnumerator(); }
    }
}
