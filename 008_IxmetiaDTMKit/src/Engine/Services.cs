using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.XML;
using Ixmetia.IDTMKit.DtmFunctions;
using Jigfdt.Fdt100;

namespace Ixmetia.DTMKit.Engine
{
    /// <summary>
    /// Base of the kernel's service handlers (information, functions, parameters, channels,
    /// persistence): each is told the kernel's life-cycle steps.
    /// </summary>
    public abstract class Handler
    {
        private readonly DTMBObase mBO;

        protected Handler(DTMBObase bo)
        {
            mBO = bo;
        }

        public DTMBObase BO { get { return mBO; } }

        public virtual bool OnSetDevice(DTMDeviceType _devicetype) { return true; }
        public virtual void OnDeviceTypeLoaded(DTMDeviceType _devicetype) { }
        public virtual void OnAfterMakeKernel() { }
        /// <summary>Communication was set (true) or is to be released (false); false refuses.</summary>
        public virtual bool OnIFdtCommunicationChanged(bool available) { return true; }
        public virtual void OnPrepareToRelease() { }
    }

    /// <summary>
    /// The handlers and the device type a kernel works with. Slots left empty are filled with
    /// the kernel's defaults.
    /// </summary>
    public class KernelConfiguration
    {
        public Information Information { get; set; }
        public Functions Functions { get; set; }
        public Parameters Parameters { get; set; }
        public Channels Channels { get; set; }
        public Persistence Persistence { get; set; }
        public Documentation Documentation { get; set; }
        public DTMDeviceType DeviceType { get; set; }

        /// <summary>The handlers that are set, in a fixed order.</summary>
        public IEnumerable<Handler> Handlers
        {
            get
            {
                Handler[] all = { Information, Functions, Parameters, Channels, Persistence, Documentation };
                foreach (Handler h in all)
                    if (h != null)
                        yield return h;
            }
        }
    }

    /// <summary>IDtmInformation: the DTM's version and device type.</summary>
    public class Information : Handler
    {
        public Information(DTMBObase bo) : base(bo)
        {
        }

        public string VersionNumber
        {
            get { return BO.Kernel.DeviceType.VersionInformation.version; }
        }

        public virtual string GetInformation()
        {
            DTMDeviceType type = BO.Kernel.DeviceType;
            StringBuilder sb = new StringBuilder();
            sb.Append("<FDT xmlns=\"x-schema:DTMInformationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            sb.Append("<DtmInfo>").Append(XML.Util.ToXML(type.VersionInformation));
            sb.Append("<DtmDeviceTypes>").Append(XML.Util.ToXML(type)).Append("</DtmDeviceTypes>");
            sb.Append("</DtmInfo></FDT>");
            return sb.ToString();
        }
    }

    /// <summary>A DTM function (menu entry); a GUI function opens a DTMPO control.</summary>
    public class Function
    {
        public Function(int functionId, string name, Type controlType)
        {
            FunctionId = functionId;
            Name = name;
            ControlType = controlType;
            IsEnabled = true;
            ShowIdentificationArea = true;
        }

        public int FunctionId { get; private set; }
        public string Name { get; private set; }
        /// <summary>The DTMPO type the function opens; null for a function without window.</summary>
        public Type ControlType { get; private set; }
        public bool IsEnabled { get; set; }
        public bool IsOpened { get; set; }
        /// <summary>Edits go straight to the device (online window).</summary>
        public bool DirectDeviceAccess { get; set; }
        public bool ShowIdentificationArea { get; set; }
        /// <summary>The data set the open window works on.</summary>
        public ParameterDataSet DataSet { get; set; }

        /// <summary>Called when the function's window opens.</summary>
        public virtual void Init()
        {
        }

        public string ProgId
        {
            get
            {
                object[] a = ControlType.GetCustomAttributes(typeof(ProgIdAttribute), false);
                return a.Length > 0 ? ((ProgIdAttribute)a[0]).Value : ControlType.FullName;
            }
        }
    }

    /// <summary>A function that shows parameter views (ParameterUI).</summary>
    public class ParameterDisplayFunction : Function
    {
        public ParameterDisplayFunction(int functionId, string name, Type controlType, ParameterViews views)
            : base(functionId, name, controlType)
        {
            Views = views;
        }

        /// <summary>The views shown; null shows all views of the device description.</summary>
        public ParameterViews Views { get; private set; }
        /// <summary>Upload the values cyclically while the window is online.</summary>
        public bool PeriodicUpdate { get; set; }
        /// <summary>Period of the cyclic upload.</summary>
        public TimeSpan UpdateTime { get; set; }
    }

    /// <summary>The DTM's functions by id.</summary>
    public class FunctionList
    {
        private readonly SortedList<int, Function> mFunctions = new SortedList<int, Function>();

        public void Add(Function function)
        {
            mFunctions[function.FunctionId] = function;
        }

        /// <summary>The function with the id, or null.</summary>
        public Function Get(int functionId)
        {
            Function f;
            return mFunctions.TryGetValue(functionId, out f) ? f : null;
        }

        public IList<Function> All { get { return mFunctions.Values; } }
    }

    /// <summary>
    /// IDtm.GetFunctions / InvokeFunctionRequest and IDtmActiveXInformation, and the table of
    /// open GUI functions.
    /// </summary>
    public class Functions : Handler
    {
        private readonly FunctionList mList = new FunctionList();
        private readonly Dictionary<string, IDtmPo> mOpened = new Dictionary<string, IDtmPo>();

        public event EventHandler AllGUIFunctionsClosed;

        public Functions(DTMBObase bo) : base(bo)
        {
        }

        public FunctionList List { get { return mList; } }

        /// <summary>Open GUI functions by invoke id.</summary>
        public Dictionary<string, IDtmPo> OpenedGUIFunctions { get { return mOpened; } }

        public void RegisterGUIFunction(string invokeId, IDtmPo function)
        {
            mOpened[invokeId] = function;
        }

        /// <summary>Forgets the function; when the last one closes, AllGUIFunctionsClosed is raised.</summary>
        public void UnregisterGUIFunction(string invokeId)
        {
            if (mOpened.Remove(invokeId) && mOpened.Count == 0 && AllGUIFunctionsClosed != null)
                AllGUIFunctionsClosed(this, EventArgs.Empty);
        }

        /// <summary>The functions document; disabled functions are marked.</summary>
        public virtual string GetFunctions(string doc)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<FDT xmlns=\"x-schema:DTMFunctionsSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><DtmFunctions>");
            foreach (Function f in mList.All)
            {
                sb.Append("<Function functionId=\"").Append(f.FunctionId.ToString(CultureInfo.InvariantCulture))
                  .Append("\" name=\"").Append(System.Security.SecurityElement.Escape(Ixmetia.Common.Localization.Manager.GetResString(f.Name)))
                  .Append("\" enabled=\"").Append(XML.Util.ToXML(f.IsEnabled && BO.Kernel.CanFunctionExecute))
                  .Append("\" activeX=\"").Append(XML.Util.ToXML(f.ControlType != null)).Append("\"/>");
            }
            sb.Append("</DtmFunctions></FDT>");
            return sb.ToString();
        }

        /// <summary>
        /// A GUI function is opened through the frame (IFdtActiveX); false for unknown or
        /// disabled functions.
        /// </summary>
        public virtual bool InvokeFunctionRequest(string invokeId, string doc)
        {
            Function f = FunctionOf(doc);
            if (f == null || !f.IsEnabled || f.ControlType == null)
                return false;
            return BO.Kernel.OpenActiveXControlRequest(f.FunctionId);
        }

        public string GetActiveXGuid(string fcall)
        {
            Function f = FunctionOf(fcall);
            return f == null || f.ControlType == null ? "" : "{" + f.ControlType.GUID.ToString().ToUpperInvariant() + "}";
        }

        public string GetActiveXProgId(string fcall)
        {
            Function f = FunctionOf(fcall);
            return f == null || f.ControlType == null ? "" : f.ProgId;
        }

        /// <summary>Tells the frame that the functions (their enabled state) changed.</summary>
        public void Changed()
        {
            IDtmEvents events = BO.Kernel.IDtmEvents;
            if (events != null)
                events.OnFunctionChanged(BO.Kernel.Systemtag);
        }

        private Function FunctionOf(string fcall)
        {
            XMLFunctionCall call = new XMLFunctionCall(BO.Kernel.XMLManager);
            return call.Load(fcall) ? mList.Get(call.FunctionId) : null;
        }
    }

    /// <summary>A channel of a communication DTM.</summary>
    public class FdtChannel
    {
        public virtual bool OnPrepareToRelease()
        {
            return true;
        }
    }

    /// <summary>IDtmChannel: the DTM's channels (none for a device DTM).</summary>
    public class Channels : Handler, IFdtChannelCollection
    {
        private readonly List<FdtChannel> mChannels = new List<FdtChannel>();

        public Channels(DTMBObase bo) : base(bo)
        {
        }

        public int Count { get { return mChannels.Count; } }

        public FdtChannel Get(int index)
        {
            return mChannels[index];
        }

        public void Add(FdtChannel channel)
        {
            mChannels.Add(channel);
        }
    }

    /// <summary>Thrown when a persisted DTM cannot be read back.</summary>
    public class PersistenceLoadException : Exception
    {
        public PersistenceLoadException(string message, Exception inner) : base(message, inner)
        {
        }
    }

    /// <summary>
    /// IPersistStreamInit: the parameter handler's serialized data, written as a 4-byte length
    /// and UTF-8 text.
    /// </summary>
    public class Persistence : Handler
    {
        public Persistence(DTMBObase bo) : base(bo)
        {
        }

        public virtual void InitNew()
        {
            BO.Kernel.IsLoadedByPersistence = false;
        }

#pragma warning disable 618
        public virtual void Save(UCOMIStream stream)
        {
            byte[] data = Encoding.UTF8.GetBytes(BO.Kernel.Parameters.Serialize());
            stream.Write(BitConverter.GetBytes(data.Length), 4, IntPtr.Zero);
            stream.Write(data, data.Length, IntPtr.Zero);
            BO.Kernel.Parameters.StorageState = StorageState.Persistent;
        }

        public virtual void Load(UCOMIStream stream)
        {
            try
            {
                byte[] length = new byte[4];
                stream.Read(length, 4, IntPtr.Zero);
                byte[] data = new byte[BitConverter.ToInt32(length, 0)];
                stream.Read(data, data.Length, IntPtr.Zero);
                BO.Kernel.Parameters.DeSerialize(Encoding.UTF8.GetString(data));
                BO.Kernel.Parameters.StorageState = StorageState.Persistent;
            }
            catch (Exception ex)
            {
                throw new PersistenceLoadException("The DTM's data could not be read: " + ex.Message, ex);
            }
        }
#pragma warning restore 618
    }

    /// <summary>The DTM's documentation (none by default).</summary>
    public class Documentation : Handler
    {
        public Documentation(DTMBObase bo) : base(bo)
        {
        }
    }

    /// <summary>A DTM in the frame's topology.</summary>
    public class DtmNode
    {
        public DtmNode(DTMBObase dtm)
        {
            Dtm = dtm;
        }

        public DTMBObase Dtm { get; private set; }
    }

    /// <summary>The topology around the DTM: here only the DTM itself.</summary>
    public class TopologyManager : ITopologyManager
    {
        private readonly DtmNode mNode;

        public TopologyManager(DTMBObase bo)
        {
            mNode = new DtmNode(bo);
        }

        public DtmNode GetCurrentDtmNode() { return mNode; }
        public DtmNode GetRootDtmNode() { return mNode; }
    }

    /// <summary>Progress of a long action, shown by the frame (IDtmEvents.OnProgress).</summary>
    public class Progress
    {
        private readonly Kernel mKernel;

        public Progress(Kernel kernel)
        {
            mKernel = kernel;
            Max = 100;
        }

        public int Max { get; set; }

        public void OnProgress(int current, string message)
        {
            short percent = (short)(Max > 0 ? Math.Min(100, current * 100 / Max) : 0);
            Show(message, percent, true);
        }

        public void Done()
        {
            Show("", 100, false);
        }

        private void Show(string message, short percent, bool show)
        {
            if (mKernel.IDtmEvents != null)
                mKernel.IDtmEvents.OnProgress(mKernel.Systemtag, message, percent, show);
            ((Ixmetia.DTMKit.Remoting.IBOInternal)mKernel.BO).RaiseProgressChangedEvent(percent, message, show);
        }
    }
}
