// The rest of the PACTwareDTM type library interop that pactwaredtm_42_interop.cs refers to:
// the DTM, parameter, child and context menu interfaces, the event source interface with its
// delegates, and the frame's event interface a DTM calls back. Only members the device object
// (PWDO_PWIDL) uses are declared. PACTwareParameterClass and PACTwareParametersClass are
// created by the frame itself, so they are plain managed classes here.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace PACTwareDTM
{
    /// <summary>
    /// The flag is passed by reference, so a value a handler sets is seen by the event source after
    /// the call returns.
    /// </summary>
    public delegate void __PACTwareConfigDTM_ConnectRequestEventHandler(ref bool pCancel);
    public delegate void __PACTwareConfigDTM_ProtocollEventHandler(int protocoll, string cmdline);
    /// <summary>
    /// Busy and Change carry no arguments, so a handler learns only that the event fired, not which
    /// DTM raised it; PACTwareEvent's callbacks pass the DTM instead.
    /// </summary>
    public delegate void __PACTwareConfigDTM_BusyEventHandler();
    public delegate void __PACTwareConfigDTM_ChangeEventHandler();

    /// <summary>Source interface of PACTwareConfigDTM events</summary>
    [Guid("CF55012A-985C-11D4-9515-0050DA5F994D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface __PACTwareConfigDTM
    {
        /// <summary>
        /// The four members of the dispatch source interface have the same names and parameter
        /// lists as the four delegates above, one to one.
        /// </summary>
        void ConnectRequest(ref bool pCancel);
        void Protocoll(int protocoll, string cmdline);
        void Busy();
        void Change();
    }

    /// <summary>
    /// Ties this managed event interface to the COM source interface and to the provider class; the
    /// runtime uses the provider to turn += and -= on a COM object cast to this interface into
    /// connection point advise and unadvise calls.
    /// </summary>
    [ComEventInterface(typeof(__PACTwareConfigDTM), typeof(__PACTwareConfigDTM_EventProvider))]
    public interface __PACTwareConfigDTM_Event
    {
        event __PACTwareConfigDTM_ConnectRequestEventHandler ConnectRequest;
        event __PACTwareConfigDTM_ProtocollEventHandler Protocoll;
        event __PACTwareConfigDTM_BusyEventHandler Busy;
        event __PACTwareConfigDTM_ChangeEventHandler Change;
    }

    internal sealed partial class __PACTwareConfigDTM_EventProvider
    {
        /// <summary>
        /// Each explicit add and remove forwards to the add_ and remove_ methods of the class's
        /// other part.
        /// </summary>
        event __PACTwareConfigDTM_ConnectRequestEventHandler __PACTwareConfigDTM_Event.ConnectRequest { add { add_ConnectRequest(value); } remove { remove_ConnectRequest(value); } }
        event __PACTwareConfigDTM_ProtocollEventHandler __PACTwareConfigDTM_Event.Protocoll { add { add_Protocoll(value); } remove { remove_Protocoll(value); } }
        event __PACTwareConfigDTM_BusyEventHandler __PACTwareConfigDTM_Event.Busy { add { add_Busy(value); } remove { remove_Busy(value); } }
        event __PACTwareConfigDTM_ChangeEventHandler __PACTwareConfigDTM_Event.Change { add { add_Change(value); } remove { remove_Change(value); } }

        /// <summary>
        /// The finalizer runs on the finalizer thread and unadvises any sinks still held when the
        /// provider is collected.
        /// </summary>
        ~__PACTwareConfigDTM_EventProvider() { Unadvise(); }

        /// <summary>Unadvises every sink still held and releases the connection point.</summary>
        private void Unadvise()
        {
            // The lock on the provider instance keeps two concurrent calls from unadvising the
            // same sinks or releasing the connection point twice.
            lock (this)
            {
                // Returns at once when no connection point is held, as after an earlier call, so a
                // second call does nothing.
                if (m_ConnectionPoint == null) return;
                // Each helper's cookie identifies the sink it advised, so each advised sink is
                // removed separately.
                foreach (__PACTwareConfigDTM_SinkHelper helper in m_aEventSinkHelpers)
                    m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                // Releases the wrapper's reference to the connection point; the two fields are
                // then cleared so the early return above applies from now on.
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
            }
        }
    }

    /// <summary>A configuration DTM (also the DTM's view control)</summary>
    [Guid("CF550128-985C-11D4-9515-0050DA5F994D")]
    public interface _PACTwareConfigDTM
    {
        /// <summary>
        /// The parameters are passed by reference, so the callee may hand back a different
        /// collection in pars.
        /// </summary>
        PACTwareConfigDTM AddChild(string Class, string typename, ref PACTwareParameters pars);
        string DTMTypeClass(object dtmtype);
        PACTwareContextMenue QueryContextMenue(object dtmtype);
        bool RemoveChild(PACTwareConfigDTM dtm);
        bool Connect(PACTwareConfigDTM ctrl);
        bool Create(PACTwareConfigDTM parent);
        bool DisConnect(PACTwareConfigDTM ctrl);
        object Escape(PACTwareConfigDTM ctrl, string action, object data);
        void LoadParameter();
        void Refresh();
        void SaveParameter();
        /// <summary>
        /// Returns stdole.StdPicture, an OLE picture type, so code using this interface needs a
        /// reference to the stdole library.
        /// </summary>
        stdole.StdPicture LoadResPicture(int id, short format);
        string LoadResString(int id);
        void SetDefaultParameters();
        void UploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars);
        void DownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars);
        int AsyncDownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters par);
        int AsyncUploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters par);
        void AsyncCallback(PACTwareConfigDTM ctrl, int id, PACTwareParameters par);
        void AsyncAbort(PACTwareConfigDTM ctrl, int id);
        bool ValidateChildParameter(PACTwareConfigDTM child, PACTwareParameter par);
        void Analyse();
        void PrintParameter(int hdc);

        string typename { get; set; }
        int Language { get; set; }
        object dtmtype { get; set; }
        PACTwareParameters Parameter { get; set; }
        PACTwareConfigDTM ParentDTM { get; set; }
        PACTwareConfigDTMs ChildDTMs { get; set; }
        PACTwareConfigDTM DTM { get; set; }
        /// <summary>
        /// DTMEvent holds the PACTwareEvent object the DTM's callbacks go to; the last five
        /// properties have getters only.
        /// </summary>
        PACTwareEvent DTMEvent { get; set; }
        bool Connected { get; }
        string Caption { get; }
        string Name { get; }
        string Vendor { get; }
        string Description { get; }
    }

    /// <summary>
    /// Carries the same GUID as _PACTwareConfigDTM and joins the method interface with the event
    /// interface, so one reference gives both the calls and += on the events.
    /// </summary>
    [Guid("CF550128-985C-11D4-9515-0050DA5F994D")]
    public interface PACTwareConfigDTM : _PACTwareConfigDTM, __PACTwareConfigDTM_Event { }

    public partial class PACTwareConfigDTMClass
    {
        /// <summary>
        /// These members are extern with InternalCall, so they have no managed body and the runtime
        /// supplies the call.
        /// </summary>
        public virtual extern string typename { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern int Language { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern object dtmtype { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern PACTwareParameters Parameter { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern PACTwareConfigDTM ParentDTM { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern PACTwareConfigDTMs ChildDTMs { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern PACTwareConfigDTM DTM { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern PACTwareEvent DTMEvent { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }
        public virtual extern bool Connected { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern string Caption { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern string Name { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern string Vendor { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern string Description { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        /// <summary>
        /// The events are extern as well, with no managed add or remove body in this part of the
        /// class.
        /// </summary>
        public virtual extern event __PACTwareConfigDTM_ConnectRequestEventHandler ConnectRequest;
        public virtual extern event __PACTwareConfigDTM_ProtocollEventHandler Protocoll;
        public virtual extern event __PACTwareConfigDTM_BusyEventHandler Busy;
        public virtual extern event __PACTwareConfigDTM_ChangeEventHandler Change;
    }

    /// <summary>Child DTMs of a DTM</summary>
    public interface _PACTwareConfigDTMs : IEnumerable
    {
        void Add(PACTwareConfigDTM data);
        PACTwareConfigDTM Item(object Index);
        void Remove(object Index);
        int Count { get; }
    }

    public interface PACTwareConfigDTMs : _PACTwareConfigDTMs { }

    public partial class PACTwareConfigDTMsClass
    {
        /// <summary>
        /// Count is the only member this part of the class declares.
        /// </summary>
        public virtual extern int Count { [MethodImpl(MethodImplOptions.InternalCall)] get; }
    }

    /// <summary>One named parameter value of a DTM</summary>
    public interface _PACTwareParameter
    {
        string name { get; set; }
        object value { get; set; }
        bool persistent { get; set; }
    }

    public interface PACTwareParameter : _PACTwareParameter { }

    public class PACTwareParameterClass : PACTwareParameter
    {
        /// <summary>
        /// name starts as "" and value as null; persistent starts false.
        /// </summary>
        public string name { get; set; } = "";
        public object value { get; set; }
        public bool persistent { get; set; }
    }

    /// <summary>A DTM's parameters, by index (1-based) or by name</summary>
    public interface _PACTwareParameters : IEnumerable
    {
        PACTwareParameter Add(string name, object value, bool persistent);
        PACTwareParameter Item(object Index);
        void Remove(object Index);
        int Count { get; }
    }

    public interface PACTwareParameters : _PACTwareParameters { }

    public class PACTwareParametersClass : PACTwareParameters
    {
        /// <summary>
        /// The ArrayList keeps insertion order, which the 1-based numeric lookup in Item relies on.
        /// </summary>
        private readonly ArrayList m_Items = new ArrayList();

        /// <summary>
        /// Names are not checked for duplicates: a second Add with the same name appends another
        /// entry, and a lookup by that name finds the one added first.
        /// </summary>
        public PACTwareParameter Add(string name, object value, bool persistent)
        {
            PACTwareParameter p = new PACTwareParameterClass { name = name, value = value, persistent = persistent };
            m_Items.Add(p);
            return p;
        }

        public PACTwareParameter Item(object Index)
        {
            // A string index is matched by linear search with case-sensitive ordinal equality,
            // first match wins; with no match an ArgumentException naming the index is thrown.
            if (Index is string) { foreach (PACTwareParameter p in m_Items) if (p.name == (string)Index) return p; throw new System.ArgumentException("no parameter " + Index); }
            // Any other index is converted and shifted to 0-based: after adding A and B, Item(2)
            // reads m_Items[1], which is B. Item(0), a null index (converted to 0) or Count + 1
            // throws ArgumentOutOfRangeException, and a double such as 1.5 is rounded by
            // Convert.ToInt32, here to 2.
            return (PACTwareParameter)m_Items[System.Convert.ToInt32(Index) - 1];
        }

        /// <summary>
        /// Resolves the index through Item, so the same 1-based numbers, name matching and
        /// exceptions apply; ArrayList.Remove then drops the first element equal to that object.
        /// </summary>
        public void Remove(object Index) { m_Items.Remove(Item(Index)); }
        public int Count { get { return m_Items.Count; } }
        /// <summary>
        /// Enumerates the ArrayList directly, so adding or removing during a foreach throws
        /// InvalidOperationException.
        /// </summary>
        public IEnumerator GetEnumerator() { return m_Items.GetEnumerator(); }
    }

    /// <summary>A DTM's context menu</summary>
    public interface _PACTwareContextMenue : IEnumerable
    {
        PACTwareContextMenueItem Add(int Index, string text, object typeid);
        void Clear();
        PACTwareContextMenueItem Item(object Index);
        void Remove(object Index);
    }

    public interface PACTwareContextMenue : _PACTwareContextMenue { }

    public interface PACTwareContextMenueItem
    {
        string text { get; set; }
        object typeid { get; set; }
    }

    /// <summary>Callbacks a DTM makes into the frame</summary>
    public interface PACTwareEvent
    {
        /// <summary>
        /// Unlike the events of the source interface, each callback here passes the DTM it
        /// concerns; ConnectRequest answers with a bool return instead of a reference flag.
        /// </summary>
        void Busy(PACTwareConfigDTM dtm);
        void Change(PACTwareConfigDTM dtm);
        bool ConnectRequest(PACTwareConfigDTM dtm);
        bool IsWindowLoaded(PACTwareConfigDTM dtm, object typid);
        void Protocoll(PACTwareConfigDTM dtm, int typ, string data);
        bool RemoveWindow(PACTwareConfigDTM dtm, object typid);
        bool ShowWindow(PACTwareConfigDTM dtm, object typid);
        int StateChanged(PACTwareConfigDTM dtm, int newstate);
    }

    public enum PACTwareProtocolTypes
    {
        /// <summary>
        /// The four protocol kinds are the consecutive values 0 to 3.
        /// </summary>
        eGeneralInfo = 0,
        eError = 1,
        eSerialTransmittedDatas = 2,
        eSerialReceivedDatas = 3,
    }

    /// <summary>View kinds a DTM is probed for; the same bits as DTM_TYPE</summary>
    public enum enumDTMType
    {
        /// <summary>
        /// Each kind is a single bit, so kinds combine by OR: ID_DEVICE | ID_DATA is 1 + 8 = 9.
        /// </summary>
        ID_DEVICE = 1,
        ID_COMMUNICATION = 2,
        ID_NAVIGATION = 4,
        ID_DATA = 8,
        ID_EXTRA1 = 16,
        ID_EXTRA2 = 32,
        ID_EXTRA3 = 64,
        ID_EXTRA4 = 128,
        ID_EXTRA5 = 256,
    }
}
