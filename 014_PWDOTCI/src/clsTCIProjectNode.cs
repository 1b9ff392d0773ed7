/*
 * Models a TCI communication node in a PACTware project. It saves and restores its own settings,
 * tracks its tag name, bus address and caption, and passes FDT communication calls from child DTMs
 * on to a communication server created at run time from a ProgId. The constructor restores saved
 * data and registers the node with the project database, and Dispose removes it again. Connect
 * creates the server and Disconnect drops it; each posts its result through the GUI thread invoker
 * to DoConnectCallback or DoDisconnectCallback, which update the online state and notify the plain
 * and internal sink lists. UpdateTCIVariables supplies the bus address, server ProgId and device
 * list, and ConnectRequest uses that list to write the matching device reference into each request
 * before forwarding it.
 */
using System;
using PWID;
using PWUtil3;
using Jigfdt.Fdt100;
using System.Xml;
using PWCommon;
using System.Drawing;
using System.Resources;
using System.Text;
using System.IO;
using System.Windows.Forms;

namespace PWDO_TCI
{
    /// <summary>
    /// Plays three roles at once: a node in the project tree, a persistent object saved through the
    /// project database, and an FDT communication channel for its children, since
    /// GetCommunicationParent returns this node and OnAddChild passes it to each child DTM.
    /// </summary>
    public class clsTCIProjectNode : clsPWBase, IPACTwareProjectNode
                                              , IPACTwareProjectNodeInt
                                              , IPACTwarePersistentData
                                              , IPACTwareProjectNode3
                                              , IPACTwareProjectNodeTopology
                                              , IFdtCommunication
                                              , PWFDTCONNECTOR.IPWFDTConnector
    {
        // +++++++++++++++++++++++++++++++++
        // PRIVATE DECLARATIONS
        // +++++++++++++++++++++++++++++++++
        private IPACTwareCatalogueNode m_CatalogueNode = null;

        // my parents
        private IPACTwareDevice m_PWDO = null; // Projectwizard DeviceObject
        /// <summary>
        /// The same object as m_PWDO, held as the concrete clsPWDO so the code can reach PWBO
        /// (database and error handler), MainLanguage and PWPOUiKernel. The cast in the constructor
        /// throws if a device of another class is passed in.
        /// </summary>
        private clsPWDO m_PWDOInt = null; // Projectwizard DeviceObject
        
        //persistent data
        private clsCollection m_PersistentCol = null;

        // all communications objects
        private clsCollection m_CallbackCol = null;
        /// <summary>
        /// Sinks for the internal node events, keyed by their descriptor id. They hear every
        /// connect and disconnect result, including failures if they implement the version-2 events
        /// interface.
        /// </summary>
        private clsCollection m_CallbackIntCol = null;
        /// <summary>
        /// Sinks for the version-3 events, keyed by descriptor id. SetTagname and
        /// UpdateTCIVariables notify them before the field changes, so each sink receives both the
        /// old and the new value.
        /// </summary>
        private clsCollection m_Callback3Col = null;

        // topology stuff
        private clsProjectNodeCollection m_ParentCol = null;
        /// <summary>
        /// Filled by OnAddChild and emptied by OnRemoveChild. Dispose disposes it along with the
        /// parent collection.
        /// </summary>
        private clsProjectNodeCollection m_ChildrenCol = null;
     
        // other stuff
        private bool m_Changed = false;
        /// <summary>
        /// SetChangeFlag updates this only when the flag actually flips. The constructor sets
        /// m_Changed directly for a new node, so that first change keeps the creation time here.
        /// </summary>
        private DateTime m_ChangeDate = System.DateTime.Now;
        private DateTime m_CreationDate = System.DateTime.Now;
        /// <summary>
        /// Set only by the connect and disconnect callbacks, and only when they report success. A
        /// failed connect leaves the previous state in place.
        /// </summary>
        private PACTwareEnumNodeOnlineState m_OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION;

        /// <summary>
        /// The constructor adds one named protocol entry to this list. GetSupportedProtocols does
        /// not read it; it asks the communication server instead.
        /// </summary>
        private clsProtocolCollection m_SupportedProtocollCol = null;

        private clsProtocolCollection m_RequiredProtocollCol = null;
        private Icon m_Icon = null;

        // node internals
        private string m_Comment = "";
        /// <summary>
        /// Starts as the catalogue node's name. SetData replaces it with the saved name and
        /// SetTagname with a new one.
        /// </summary>
        private string m_Tagname = "";
        /// <summary>
        /// Set first from the constructor argument and later from the TPF description's PLC name.
        /// It appears in the caption and is returned as IPACTwareProjectNode3.Address, but GetData
        /// does not save it.
        /// </summary>
        private string m_BusAddress = "";
        /// <summary>
        /// Written only by UpdateCaption, which compares against it so that callbacks fire only
        /// when the text really changes.
        /// </summary>
        private string m_Caption = "";

        /// <summary>
        /// The ProgId that Connect passes to CreateObject. When it is empty, Connect logs an error
        /// and reports failure without trying to create anything.
        /// </summary>
        private string m_CommObjectProgId = "";
        /// <summary>
        /// The server from the last successful Connect. It is null before that and after
        /// Disconnect, and while it is null every IFdtCommunication method returns false, an empty
        /// string or nothing.
        /// </summary>
        private IFdtCommunication m_CommServer = null;

        /// <summary>
        /// Filled lazily from the base descriptor id the first time the id is read. GetData saves
        /// it and SetData restores it, so a restored node keeps the id it was saved with.
        /// </summary>
        private string m_SystemTag = "";

        /// <summary>
        /// The last description passed to UpdateTCIVariables. ConnectRequest searches its device
        /// list to route a request by the bus address it carries.
        /// </summary>
        private clsTPFDescription m_TpfDesc = null;

        /// <summary>
        /// Every collection is created before any data is applied. The tag name taken from the
        /// catalogue node is only a default: a non-empty persistentdata string replaces it with the
        /// saved one.
        /// </summary>
        internal clsTCIProjectNode(IPACTwareCatalogueNode cataloguenode, IPACTwareDevice pwdo, string busaddress, string commobjectprogid, string persistentdata)
        {
            m_CatalogueNode = cataloguenode;
            m_PWDO = pwdo;
            m_PWDOInt = (clsPWDO)pwdo;
            m_PersistentCol = new clsCollection();
            m_CallbackCol = new clsCollection();
            m_CallbackIntCol = new clsCollection();
            m_Callback3Col = new clsCollection();
            m_ParentCol = new clsProjectNodeCollection();
            m_ChildrenCol = new clsProjectNodeCollection();
            m_SupportedProtocollCol = new clsProtocolCollection();
            m_SupportedProtocollCol.Add(new clsProtocol("{036D1499-387B-11D4-86E1-00E0987270B9}", "Profibus_DPV1"));
            m_RequiredProtocollCol = new clsProtocolCollection();
            // Icon(Type, string) loads an embedded resource named relative to this type's
            // namespace. If the resource is missing, the constructor throws.
            m_Icon = new Icon(this.GetType(), "COMMUNICATION.ICO");
            m_Tagname = cataloguenode.Name;
            m_BusAddress = busaddress;
            m_CommObjectProgId = commobjectprogid;

            // Saved data restores the data items, tag name and system tag and leaves the node
            // unmodified. A brand-new node starts marked as changed, set directly so that no
            // change callback fires, since no sink can be registered yet.
            if (persistentdata != "")
            {
                ((IPACTwarePersistentData)this).SetData(persistentdata);
            }
            else
            {
                m_Changed = true;
            }
            ((clsPWDO)pwdo).PWBO.Database().AddPersistentObject(this);
            // false, because callbacks would reach no one at this point: nothing can have
            // registered a sink yet.
            UpdateCaption(false);
        }

        /// <summary>
        /// Returns true once all references are released. Any exception is shown through modDebug
        /// and makes the method return false, even if part of the cleanup has already run.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (disposing)
                {
                    // dispose child objects here
                    m_ParentCol.Dispose();
                    m_ChildrenCol.Dispose();
                    m_Icon.Dispose();
                    // Each link in the chain is checked because the device object or its kernel
                    // may already be torn down. If any link is null, the node simply stays
                    // registered.
                    if (m_PWDOInt != null && m_PWDOInt.PWBO != null && m_PWDOInt.PWBO.Database() != null)
                    {
                        m_PWDOInt.PWBO.Database().RemovePersistentObject(this);
                    }
                }
                // free shared resources
                m_PersistentCol = null;
                m_CallbackCol = null;
                m_CallbackIntCol = null;
                m_Callback3Col = null;
                m_ParentCol = null;
                m_ChildrenCol = null;
                m_SupportedProtocollCol = null;
                m_RequiredProtocollCol = null;
                m_CatalogueNode = null;
                m_PWDO = null;
                m_PWDOInt = null;
                m_Icon = null;

                functionReturnValue = true;
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Connect and Disconnect pass their result through this signature to
        /// IPACTwareGUIThreadInvoker.BeginInvoke, wrapped as a one-element object array. The
        /// callbacks therefore run later on the GUI thread, not inside the Connect or Disconnect
        /// call.
        /// </summary>
        private delegate void ConnectDisconnectCallbackDelegate(bool success);
        /// <summary>
        /// Runs on the GUI thread after Connect. On success it first marks the node online and
        /// tells every plain sink, then reports the result to the internal sinks. If the node was
        /// disposed in the meantime, nothing is sent.
        /// </summary>
        private void DoConnectCallback(bool success)
        {
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    // The loop runs over a copy, so a sink that adds or removes sinks during its
                    // callback does not shift the indices being walked. Indices run from 1 to
                    // Count.
                    clsCollection col = (clsCollection)m_CallbackCol.Clone();
                    IPACTwareProjectNodeEvents cb = null;
                    int i = 0;
                    object o = null;

                    if (success)
                    {
                        m_OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE;
                        for (i = 1; i <= col.Count; i++)
                        {
                            cb = col.Item(i) as IPACTwareProjectNodeEvents;
                            cb.OnOnlineState(this, PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE);
                        }
                    }

                    // A version-2 sink always hears the outcome with the success flag. A sink that
                    // implements only the older interface hears only a success. For example, with
                    // success false, only version-2 sinks get OnConnect(m_SystemTag, false).
                    col = (clsCollection)m_CallbackIntCol.Clone();
                    for (i = 1; i <= col.Count; i++)
                    {
                        o = col.Item(i);
                        if (o is IPACTwareProjectNodeIntEvents2)
                        {
                            ((IPACTwareProjectNodeIntEvents2)o).OnConnect(m_SystemTag, success);
                        }
                        else if (success && o is IPACTwareProjectNodeIntEvents)
                        {
                            ((IPACTwareProjectNodeIntEvents)o).OnConnect(m_SystemTag);
                        }
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
        }

        /// <summary>
        /// Mirrors DoConnectCallback: on success it sets the state to no connection and tells the
        /// plain sinks, then reports the result to the internal sinks under the same version rules.
        /// </summary>
        private void DoDisconnectCallback(bool success)
        {
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    clsCollection col = (clsCollection)m_CallbackCol.Clone();
                    IPACTwareProjectNodeEvents cb = null;
                    int i = 0;
                    object o = null;

                    if (success)
                    {
                        m_OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION;
                        for (i = 1; i <= col.Count; i++)
                        {
                            cb = col.Item(i) as IPACTwareProjectNodeEvents;
                            cb.OnOnlineState(this, PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION);
                        }
                    }

                    col = (clsCollection)m_CallbackIntCol.Clone();
                    for (i = 1; i <= col.Count; i++)
                    {
                        o = col.Item(i);
                        if (o is IPACTwareProjectNodeIntEvents2)
                        {
                            ((IPACTwareProjectNodeIntEvents2)o).OnDisConnect(m_SystemTag, success);
                        }
                        else if (success && o is IPACTwareProjectNodeIntEvents)
                        {
                            ((IPACTwareProjectNodeIntEvents)o).OnDisConnect(m_SystemTag);
                        }
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
        }

        /// <summary>
        /// Looks up message id in the device's main language and adds the text to the error log,
        /// with this node as the source.
        /// </summary>
        private void ShowLogError(int id)
        {
            ((IPACTwareErrorHandler)m_PWDOInt.PWBO).Add(this, modMessage.GetMessage(m_PWDOInt.MainLanguage, id));
        }

        /// <summary>
        /// Same as the overload above, but also passes fstr, such as a ProgId and an error text
        /// joined by '|', to clsStringUtil.FillString together with the looked-up message before
        /// logging.
        /// </summary>
        private void ShowLogError(int id, string fstr)
        {
            string s = modMessage.GetMessage(m_PWDOInt.MainLanguage, id);
            s = clsStringUtil.FillString(s, fstr);
            ((IPACTwareErrorHandler)m_PWDOInt.PWBO).Add(this, s);
        }

        /// <summary>
        /// Does nothing when the flag already has the requested value, so sinks hear only real
        /// transitions: modified when it turns true, loaded when it turns false. Every transition
        /// also stamps m_ChangeDate.
        /// </summary>
        private void SetChangeFlag(bool newflag)
        {
            if (newflag != m_Changed)
            {
                m_Changed = newflag;
                m_ChangeDate = System.DateTime.Now;

                // send an event callback
                clsCollection col = (clsCollection)m_CallbackCol.Clone();
                IPACTwareProjectNodeEvents cb = null;
                // This starting value is always overwritten by the branch below.
                PACTwareEnumNodeChangeState t = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED;
                if (m_Changed)
                {
                    t = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED;
                }
                else
                {
                    t = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED;
                }
                for (int i = 1; i <= col.Count; i++)
                {
                    cb = col.Item(i) as IPACTwareProjectNodeEvents;
                    // A registered sink that does not implement the events interface is skipped
                    // rather than called.
                    if ((cb != null))
                    {
                        cb.OnChangeState(this, t);
                    }
                }
            }
        }

        /// <summary>
        /// Builds the caption from the bus address and the tag name. With bus address "3" and tag
        /// "Coupler", the text becomes "&lt;3, Coupler&gt;TCI Communication"; with both empty, it
        /// is just "TCI Communication".
        /// </summary>
        private void UpdateCaption(bool docallbacks)
        {
            string s = "";

            if (m_BusAddress != "")
            {
                s = s + (s != "" ? ", " : "") + m_BusAddress;
            }
            if (m_Tagname != "" )
            {
                s = s + (s != "" ? ", " : "") + m_Tagname;
            }
            if (s != "")
            {
                s = "<" + s + ">";
            }
            s = s + "TCI Communication";
            // Sinks hear OnCaption only when the text differs from the stored caption, and only
            // when docallbacks is true.
            if (s != m_Caption)
            {
                m_Caption = s;
                if (docallbacks)
                {
                    IPACTwareProjectNodeEvents cb = null;
                    clsCollection col = (clsCollection)m_CallbackCol.Clone();
                    for (int i = 1; i <= col.Count; i++)
                    {
                        cb = col.Item(i) as IPACTwareProjectNodeEvents;
                        cb.OnCaption(this, m_Caption);
                    }
                }
            }
        }

        /// <summary>
        /// Takes the bus address and server ProgId from the description. A null description clears
        /// both to empty, so a later Connect logs an error and ConnectRequest skips routing.
        /// </summary>
        internal void UpdateTCIVariables(clsTPFDescription tpfdesc)
        {
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    string busaddress = "";
                    string commserverprogid = "";
                    m_TpfDesc = tpfdesc;
                    if (tpfdesc != null)
                    {
                        busaddress = tpfdesc.PLCName;
                        commserverprogid = tpfdesc.CommServerProgId;
                    }
                    // The ProgId is replaced even when the address stays the same. A server that
                    // is already connected keeps running until the next Disconnect and Connect.
                    m_CommObjectProgId = commserverprogid;
                    if (busaddress != m_BusAddress)
                    {
                        // send callback for every change
                        IPACTwareProjectNodeEvents3 cb = null;
                        clsCollection col = (clsCollection)m_Callback3Col.Clone();
                        for (int i = 1; i <= col.Count; i++)
                        {
                            cb = col.Item(i) as IPACTwareProjectNodeEvents3;
                            if (cb != null)
                            {
                                // Sinks receive the old address, still stored in m_BusAddress, and
                                // the new one, because the field is updated only after the loop.
                                cb.OnAddress(this, m_BusAddress, busaddress);
                            }
                        }
                        m_BusAddress = busaddress;
                        // No change flag is set here, since GetData does not save the bus address.
                        // The caption is rebuilt with callbacks so tree views show the new
                        // address.
                        UpdateCaption(true);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
        }

        // +++++++++++++++++++++++++++++++++
        // IPACTwareDescriptor
        // +++++++++++++++++++++++++++++++++
        public override string IPACTwareDescriptor_id
        {
            // Once m_SystemTag is filled, it wins over the base id. A restored node therefore
            // keeps its saved id, and only an empty saved value falls back to the base id.
            get
            {
                if (m_SystemTag == "")
                {
                    m_SystemTag = base.IPACTwareDescriptor_id;
                }
                return m_SystemTag;
            }
        }

        public override PACTwareEnumObjectTyp IPACTwareDescriptor_typ
        {
            // Identifies the object as a project node, whatever the node type reported through
            // IPACTwareProjectNode.Typ.
            get { return PACTwareEnumObjectTyp.ID_PWPROJECTNODE; }
        }
        // +++++++++++++++++++++++++++++++++
        // IPACTwareProjectNode Members
        // +++++++++++++++++++++++++++++++++
        IPACTwareProjectNodeCollection IPACTwareProjectNode.Parents
        {
            get { return m_ParentCol; }
        }

        IPACTwareProjectNodeCollection IPACTwareProjectNode.Childs
        {
            get { return m_ChildrenCol; }
        }

        /// <summary>
        /// Object callback observers are not accepted: both add and remove report false and store
        /// nothing.
        /// </summary>
        bool IPACTwareProjectNode.AddObjectCallbackObserver(object sink)
        {
            return false;
        }

        bool IPACTwareProjectNode.RemoveObjectCallbackObserver(object sink)
        {
            return false;
        }

        IPACTwareCatalogueNode IPACTwareProjectNode.CatalogueObject
        {
            get { return m_CatalogueNode; }
        }

        /// <summary>
        /// Returns the text stored under the descriptor's id by SetPersistentData or SetData, or an
        /// empty string when nothing is stored or the node is disposed.
        /// </summary>
        string IPACTwareProjectNode.GetPersistentData(IPACTwareDescriptor descriptor)
        {
            string s = "";
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    clsDataItem dataitem = m_PersistentCol.Item(descriptor.id) as clsDataItem;
                    if (dataitem != null)
                    {
                        s = dataitem.Text;
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return s;
        }

        bool IPACTwareProjectNode.SetPersistentData(IPACTwareDescriptor descriptor, string data)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    try
                    {
                        // Adding is keyed, so any old entry is removed first. If no entry exists,
                        // the exception from Remove is swallowed, and the call then acts as a
                        // plain insert.
                        m_PersistentCol.Remove(descriptor.id);
                    }
                    catch
                    {
                        // nothing to handle
                    }
                    // The node is marked changed only when the add succeeds. That change flag is
                    // what GetData later clears once the data has been written out.
                    functionReturnValue = m_PersistentCol.Add(new clsDataItem(data, 0, descriptor.id), descriptor.id);
                    if (functionReturnValue)
                    {
                        SetChangeFlag(true);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }

            return functionReturnValue;
        }

        string IPACTwareProjectNode.Comment
        {
            get { return m_Comment; }
        }

        /// <summary>
        /// All data is loaded in the constructor, so the node always reports itself loaded and
        /// ForceLoad has nothing left to do.
        /// </summary>
        bool IPACTwareProjectNode.Loaded
        {
            get { return true; }
        }

        bool IPACTwareProjectNode.ForceLoad()
        {
            return true;
        }

        PACTwareEnumNodeChangeState IPACTwareProjectNode.ChangeState
        {
            get
            {
                // Maps the change flag directly: true gives persistent-modified and false gives
                // persistent-loaded, matching what SetChangeFlag sends to sinks.
                PACTwareEnumNodeChangeState functionReturnValue = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED;
                if (m_Changed)
                {
                    functionReturnValue = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED;
                }
                else
                {
                    functionReturnValue = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED;
                }
                return functionReturnValue;
            }
        }

        bool IPACTwareProjectNode.Visible
        {
            // The node always reports itself visible; values written to this property are
            // discarded.
            get { return true; }
            set { }
        }

        string IPACTwareProjectNode.Tagname
        {
            get { return m_Tagname; }
        }

        PACTwareEnumProjectNodeTyp IPACTwareProjectNode.Typ
        {
            get { return PACTwareEnumProjectNodeTyp.ID_DEVICE; }
        }

        string IPACTwareProjectNode.Caption
        {
            get { return m_Caption; }
        }

        string IPACTwareProjectNode.GetPrintStream(PACTwareEnumUserinterfaceType type, string typinfo)
        {
            return "";
        }

        object IPACTwareProjectNode.ObjectPointer
        {
            get { return null; }
        }

        DateTime IPACTwareProjectNode.ChangeDate
        {
            get { return m_ChangeDate; }
        }

        PACTwareEnumNodeOnlineState IPACTwareProjectNode.OnlineState
        {
            get { return m_OnlineState; }
        }

         /// <summary>
         /// A sink is stored under its own descriptor id, so a sink that does not implement
         /// IPACTwareDescriptor is refused with false. A second registration with the same id gets
         /// whatever clsCollection.Add returns.
         /// </summary>
         bool IPACTwareProjectNode.AddEventSink(IPACTwareProjectNodeEvents sink)
        {
            bool functionReturnValue = false;

            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    IPACTwareDescriptor o = sink as IPACTwareDescriptor;
                    if (o != null)
                    {
                        functionReturnValue = m_CallbackCol.Add(sink, o.id);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Removes by the sink's descriptor id, not by reference, so a different object with the
        /// same id also removes the entry.
        /// </summary>
        bool IPACTwareProjectNode.RemoveEventSink(IPACTwareProjectNodeEvents sink)
        {
            bool functionReturnValue = false;

            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    IPACTwareDescriptor o = sink as IPACTwareDescriptor;
                    if (o != null)
                    {
                        functionReturnValue = m_CallbackCol.Remove(o.id);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }

            return functionReturnValue;
        }

        DateTime IPACTwareProjectNode.CreationDate
        {
            get { return m_CreationDate; }
        }

 
        Icon IPACTwareProjectNode.Icon
        {
            get { return m_Icon; }
        }
        
        // +++++++++++++++++++++++++++++++++
        // IPACTwareProjectNode3
        // +++++++++++++++++++++++++++++++++
        bool IPACTwareProjectNode3.AddEventSink3(IPACTwareProjectNodeEvents3 sink)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    // Same keying rule as AddEventSink, but in the version-3 list that is notified
                    // of tag name and address changes.
                    IPACTwareDescriptor o = sink as IPACTwareDescriptor;
                    if (o != null)
                    {
                        functionReturnValue = m_Callback3Col.Add(sink, o.id);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        bool IPACTwareProjectNode3.RemoveEventSink3(IPACTwareProjectNodeEvents3 sink)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    IPACTwareDescriptor o = sink as IPACTwareDescriptor;
                    if (o != null)
                    {
                        functionReturnValue = m_Callback3Col.Remove(o.id);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        string IPACTwareProjectNode3.Address
        {
            get { return m_BusAddress; }
        }

        object IPACTwareProjectNode3.GetObjectPointer()
        {
            return null;
        }

        PACTwareEnumDeviceChangeState IPACTwareProjectNode3.DeviceChangeState
        {
            get { return PACTwareEnumDeviceChangeState.ID_DSTATE_UNKNOWN; }
        }

        bool IPACTwareProjectNode3.SetTagname(string tagname)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    // Returns true even when the name is unchanged. Only a real change notifies
                    // sinks, marks the node changed (GetData saves the tag name) and rebuilds the
                    // caption.
                    functionReturnValue = true;
                    if (m_Tagname != tagname)
                    {
                        // send callback for every change
                        IPACTwareProjectNodeEvents3 cb = null;
                        clsCollection col = (clsCollection)m_Callback3Col.Clone();
                        for (int i = 1; i <= col.Count; i++)
                        {
                            cb = col.Item(i) as IPACTwareProjectNodeEvents3;
                            if (cb != null)
                            {
                                // Sinks get the old name, still in m_Tagname, and the new one
                                // before the field is overwritten.
                                cb.OnSetTagname(this, m_Tagname, tagname, true);
                            }
                        }
                        m_Tagname = tagname;
                        SetChangeFlag(true);
                        UpdateCaption(true);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }
        
        PACTwareEnumProjectNodeState IPACTwareProjectNode3.ProjectNodeState
        {
            // Always reports online, independent of m_OnlineState, which is what the OnlineState
            // property returns.
            get { return PACTwareEnumProjectNodeState.STATE_ONLINE; }
        }
        void IPACTwareProjectNode3.ReleaseObjectPointer()
        {
            
        }
        // +++++++++++++++++++++++++++++++++
        // IPWACTwareProjectNodeInt
        // +++++++++++++++++++++++++++++++++
        bool IPACTwareProjectNodeInt.Cancel()
        {
            return false;
        }

        bool IPACTwareProjectNodeInt.Disconnect()
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    // Only the reference is dropped; the server gets no disconnect call from here.
                    // Afterwards, the FDT methods return their defaults until Connect runs again.
                    m_CommServer = null;
                    functionReturnValue = true;
                    if (m_PWDOInt != null)
                    {
                        ConnectDisconnectCallbackDelegate d = new ConnectDisconnectCallbackDelegate(DoDisconnectCallback);
                        // Disconnect always reports success, so the callback always sets the state
                        // to no connection and notifies the sinks.
                        object[] p = new object[1] { functionReturnValue };
                        ((IPACTwareGUIThreadInvoker)m_PWDOInt.PWPOUiKernel).BeginInvoke(d, p);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Returns a boxed bool: true only for removing children and for the property window, and
        /// false for every other function.
        /// </summary>
        object IPACTwareProjectNodeInt.FunctionAvailable(PACTwareEnumNodeFunction typ)
        {
            bool functionReturnValue = false;
            switch (typ)
            {
                case PACTwareEnumNodeFunction.ID_REMOVECHILDS:
                    functionReturnValue = true;
                    break;
                case PACTwareEnumNodeFunction.ID_PROPERTY_WINDOW:
                    functionReturnValue = true;
                    break;
            }
            return functionReturnValue;
        }

        bool IPACTwareProjectNodeInt.StartProjectDownload()
        {
            return false;
        }

        IPACTwareDevice IPACTwareProjectNodeInt.DeviceObject
        {
            get { return m_PWDO; }
        }

        bool IPACTwareProjectNodeInt.Download()
        {
            return false;
        }

        bool IPACTwareProjectNodeInt.EndProjectDownload()
        {
            return false;
        }

        string IPACTwareProjectNodeInt.StartApplication(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            return null;
        }

        bool IPACTwareProjectNodeInt.Connect()
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    // An empty ProgId is logged and leaves the result false. The connect callback
                    // below still runs and reports the failure.
                    if (m_CommObjectProgId == "")
                    {
                        ShowLogError(104);
                    }
                    else
                    {
                        Type t = null;
                        object server = null;
                        try
                        {
                            // CreateObject throws when the ProgId cannot be resolved or
                            // instantiated. That lands in the catch below, which logs the ProgId
                            // with the exception text, and leaves t null.
                            server = Microsoft.VisualBasic.Interaction.CreateObject(m_CommObjectProgId, ""); t = server.GetType();
                            if (t == null)
                            {
                                ShowLogError(106, m_CommObjectProgId + "|Type not found");
                            }
                        }
                        catch (Exception ex1)
                        {
                            ShowLogError(106, m_CommObjectProgId + "|" + ex1.Message);
                        }
                        if (t != null)
                        {
                            try
                            {
                                // The cast fails when the created object does not implement
                                // IFdtCommunication. m_CommServer then keeps its previous value
                                // and the result stays false.
                                m_CommServer = (IFdtCommunication)server;
                                functionReturnValue = true;
                            }
                            catch (Exception ex1)
                            {
                                ShowLogError(106, m_CommObjectProgId + "|" + ex1.Message);
                            }
                        }
                    }
                    // The result is posted to the GUI thread whether or not the connect succeeded,
                    // so sinks also learn of failures. The return value is already known before
                    // the callback runs.
                    if (m_PWDOInt != null)
                    {
                        ConnectDisconnectCallbackDelegate d = new ConnectDisconnectCallbackDelegate(DoConnectCallback);
                        object[] p = new object[1] { functionReturnValue };
                        ((IPACTwareGUIThreadInvoker)m_PWDOInt.PWPOUiKernel).BeginInvoke(d, p);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }
        
        /// <summary>
        /// Same keying rule as the other sink lists, but this one returns the bool boxed as an
        /// object.
        /// </summary>
        object IPACTwareProjectNodeInt.AddEventSink(IPACTwareProjectNodeIntEvents sink)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    IPACTwareDescriptor o = sink as IPACTwareDescriptor;
                    if (o != null)
                    {
                        functionReturnValue = m_CallbackIntCol.Add(sink, o.id);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex); 
            }
            return functionReturnValue;
        }

        object IPACTwareProjectNodeInt.RemoveEventSink(IPACTwareProjectNodeIntEvents sink)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    IPACTwareDescriptor o = sink as IPACTwareDescriptor;
                    if (o != null)
                    {
                        functionReturnValue = m_CallbackIntCol.Remove(o.id);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        bool IPACTwareProjectNodeInt.Upload()
        {
            return false;
        }
        
        IPACTwareMenu IPACTwareProjectNodeInt.GetMenu(PACTwareEnumMenuTyp type)
        {
            return null;
        }

        object IPACTwareProjectNodeInt.TerminateApplication(string refId)
        {
            return null;
        }

        // +++++++++++++++++++++++++++++++++
        // IPACTwareProjectNodeTopology
        // +++++++++++++++++++++++++++++++++
        void IPACTwareProjectNodeTopology.OnRemoveChild(IPACTwareProjectNode node)
        {
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    // The child only leaves the list. The communication link that OnAddChild
                    // handed to its DTM is not reset here.
                    m_ChildrenCol.Remove(node);
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
        }

        /// <summary>
        /// No restriction is applied: every child may be added or removed.
        /// </summary>
        bool IPACTwareProjectNodeTopology.RemoveChildValid(IPACTwareProjectNode node)
        {
            return true;
        }

        void IPACTwareProjectNodeTopology.OnAddChild(IPACTwareProjectNode node)
        {
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {                 
                    m_ChildrenCol.Add(node);
                    // A child's FDT DTM talks to its device through this node (see
                    // GetCommunicationParent).
                    IDtm dtm = node.ObjectPointer as IDtm;
                    // Children whose ObjectPointer is not an IDtm stay in the list but get no
                    // communication channel.
                    if (dtm != null)
                    {
                        dtm.SetCommunication(this);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
        }

        bool IPACTwareProjectNodeTopology.AddChildValid(IPACTwareCatalogueNode node)
        {
            return true;
        }

        // +++++++++++++++++++++++++++++++++
        // IPACTwarePersistentData
        // +++++++++++++++++++++++++++++++++
        bool IPACTwarePersistentData.LockData()
        {
            // Locking is not enforced; both lock and unlock report success at once.
            return true;
        }

        IPACTwareDescriptor IPACTwarePersistentData.ParentNode
        {
            // The parent is the device object seen as a descriptor, or null if it does not
            // implement that interface.
            get { return m_PWDO as IPACTwareDescriptor; }
        }

        bool IPACTwarePersistentData.UnlockData()
        {
            return true;
        }

        /// <summary>
        /// Writes a ResX document: "Version", then pairs "DataId"+i and "Data"+i, then "Tagname"
        /// and "SystemTag". For example, two items give DataId1, Data1, DataId2, Data2. The node is
        /// then marked unchanged and the XML is returned as a UTF-8 string.
        /// </summary>
        string IPACTwarePersistentData.GetData()
        {
            string s = "";
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    MemoryStream ms = null;
                    ResXResourceWriter writer = null;

                    ms = new MemoryStream();
                    writer = new ResXResourceWriter(ms);
                    writer.AddResource("Version", "1");
                    // The numbering uses the collection index starting at 1, which matches the
                    // counter SetData uses when it reads the pairs back.
                    for (int i = 1; i <= m_PersistentCol.Count; i++)
                    {
                        clsDataItem item = m_PersistentCol.Item(i) as clsDataItem;
                        if (item != null)
                        {
                            writer.AddResource("DataId" + i, item.Id);
                            writer.AddResource("Data" + i, item.Text);
                        }
                    }
                  
                    // write the node internals
                    writer.AddResource("Tagname", m_Tagname);
                    writer.AddResource("SystemTag", m_SystemTag);

                    // Closing the writer writes the ResX content to the stream. The bytes are read
                    // only afterwards; MemoryStream.ToArray still works once the stream is closed.
                    writer.Close();
                    ms.Close();

                    // Getting the data counts as saving, so the modified state is cleared and
                    // sinks are told the node is loaded.
                    SetChangeFlag(false); // everything is saved
                    s = Encoding.UTF8.GetString(ms.ToArray());
                    writer.Dispose();
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return s;
        }

        void IPACTwarePersistentData.SetData(string data)
        {
            try
            {
                modDebug.TraceIn();
                MemoryStream ms = null;
                ResXResourceReader reader = null;

                // Parses the string produced by GetData. The existing data items are replaced
                // entirely, not merged.
                ms = new MemoryStream(Encoding.UTF8.GetBytes(data));
                reader = new ResXResourceReader(ms);
                m_PersistentCol = new clsCollection();
                string id;
                string data1;
                int i = 1;
                // Reads DataId1/Data1, DataId2/Data2 and so on, and stops at the first index whose
                // DataId entry comes back null. A missing Data entry becomes an empty string.
                do
                {
                    id = clsFunctions.GetEntry(reader, "DataId" + i, null) as string;
                    if (id != null)
                    {
                        data1 = (string)clsFunctions.GetEntry(reader, "Data" + i, "");
                        m_PersistentCol.Add(new clsDataItem(data1, 0, id), id);
                        i++;
                    }
                } while (id != null);

                // read the node internals
                m_Tagname = clsFunctions.GetEntry(reader, "Tagname", "") as string;
                m_SystemTag = clsFunctions.GetEntry(reader, "SystemTag", "") as string;
               
                reader.Close();
                ms.Close();            
                // Loaded data is unmodified. The caption is rebuilt without callbacks because it
                // may now show the restored tag name.
                SetChangeFlag(false);
                UpdateCaption(false);
               
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }           
        }
            
        /// <summary>
        /// True after SetPersistentData or a tag name change, and false after GetData or SetData.
        /// </summary>
        bool IPACTwarePersistentData.Changed
        {
            get { return m_Changed; }
        }

        // +++++++++++++++++++++++++++++++++
        // IFdtCommunication
        // +++++++++++++++++++++++++++++++++
 
        bool IFdtCommunication.SequenceStart(string fieldbusFrame)
        {
            // Passes the call straight to the communication server. Without a server, or after
            // disposal, it returns false; exceptions are shown and also give false. The methods
            // below follow the same pattern.
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        functionReturnValue = m_CommServer.SequenceStart(fieldbusFrame);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        bool IFdtCommunication.SequenceEnd(string fieldbusFrame)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        functionReturnValue = m_CommServer.SequenceEnd(fieldbusFrame);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        bool IFdtCommunication.ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string fieldbusFrame)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                string detail = "";
                if (!this.IsDisposed)
                {
                    if (m_CommServer != null)
                    {
                        // this is the solution for a server which should be able to hanlde multiple devices (at the same busaddress)
                        if (m_TpfDesc != null)
                        {
                            // One server may serve several devices at the same bus address. The
                            // device reference from the TPF description is written into the
                            // request so the server can tell which device is meant.
                            clsXml xml = new clsXml();
                            XmlElement xmlelement = null;
                            clsTPFDescription tpfdesc = null;
                            clsTPFDevice tpfdevice = null;
                            string busaddress = "";
                             
                            // The frame is parsed as XML and its ConnectRequest element is
                            // located. Without that element or its busAddress attribute, the frame
                            // is forwarded unchanged.
                            xml.XmlStream = fieldbusFrame;
                            xmlelement = xml.GetFirstElement("//x:FDT/x:ConnectRequest");
                            if (xmlelement != null)
                            {
                                if (xmlelement.HasAttribute("busAddress"))
                                {
                                    busaddress = xmlelement.Attributes["busAddress"].Value;
                                    tpfdesc = m_TpfDesc;
                                    modDebug.ShowData(PROT.TRACE, "TPFDESC COUNT = " + tpfdesc.DeviceList.Count);
                                    // Takes the first device whose BusAddress equals the request's
                                    // busAddress as a string. With no match, the frame is
                                    // forwarded as it came.
                                    for (int i = 0; i < tpfdesc.DeviceList.Count; i++)
                                    {
                                        tpfdevice = (clsTPFDevice)tpfdesc.DeviceList[i];
                                        modDebug.ShowData(PROT.TRACE, "COMPARE " + tpfdevice.BusAddress + " == " + busaddress);
                                        if (tpfdevice.BusAddress == busaddress)
                                        {
                                            // hurray, we haven the right tpf description
                                            XmlAttribute attrib = null;
                                            // An existing systemTag attribute is overwritten, and
                                            // a missing one is created in the fdt namespace. For
                                            // example, busAddress "5" matching a device with
                                            // reference "D5" leaves systemTag="D5" on the element.
                                            if (xmlelement.HasAttribute("fdt:systemTag") == true)
                                            {
                                                attrib = xmlelement.Attributes["fdt:systemTag"];
                                            }
                                            else
                                            {
                                                attrib = xml.CreateAttribute("fdt", "systemTag", "x-schema:FDTDataTypesSchema.xml");
                                                xmlelement.Attributes.Append(attrib);
                                            }
                                            attrib.Value = tpfdevice.DeviceReference;
                                            // The edited document replaces the frame, so the
                                            // server receives the rewritten request.
                                            fieldbusFrame = xml.DocumentElement.OuterXml;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    modDebug.ShowData(PROT.TRACE, "FAIL: xmlelement.HasAttribute(\"busAddress\")");
                                }
                            }
                            else
                            {
                                modDebug.ShowData(PROT.TRACE, "FAIL: xml.SelectSingleNode(\"//x:FDT/x:ConnectRequest\")");
                            }
                        }
                        else
                        {
                            modDebug.ShowData(PROT.TRACE, "FAIL: m_TpfDesc == null");
                        }
                        // The request is forwarded whether or not routing succeeded. The detail
                        // text is set after the call but logged only when the result is false.
                        functionReturnValue = m_CommServer.ConnectRequest(callBack, invokeId, protocolId, fieldbusFrame);
                        detail = "ConnectRequest False";
                    }
                    else
                    {
                        detail = "CommServer = null";
                    }
                }
                else
                {
                    detail = "Disposed";
                }
                // On failure the frame actually sent and the reason are traced: disposed, no
                // server, or the server returned false.
                if (functionReturnValue == false)
                {
                    modDebug.ShowData(PROT.TRACE, "fieldbusFrame -> " + fieldbusFrame);
                    modDebug.ShowData(PROT.TRACE, "Failed -> " + detail);
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        bool IFdtCommunication.SequenceBegin(string fieldbusFrame)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        functionReturnValue = m_CommServer.SequenceBegin(fieldbusFrame);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        bool IFdtCommunication.DisconnectRequest(string invokeId, string fieldbusFrame)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        functionReturnValue = m_CommServer.DisconnectRequest(invokeId, fieldbusFrame);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        void IFdtCommunication.Abort(string fieldbusFrame)
        {
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        m_CommServer.Abort(fieldbusFrame);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
        }

        string IFdtCommunication.GetSupportedProtocols()
        {
            string s = "";
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        // Reports the server's protocol list. Without a server, an empty string is
                        // returned.
                        s = m_CommServer.GetSupportedProtocols();
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return s;
        }

        bool IFdtCommunication.TransactionRequest(string invokeId, string fieldbusFrame)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (!this.IsDisposed)
                {
                    if ((m_CommServer != null))
                    {
                        functionReturnValue = m_CommServer.TransactionRequest(invokeId, fieldbusFrame);
                    }
                }
                modDebug.TraceOut();
            }
            catch (Exception ex)
            {
                modDebug.ShowExeption(ex);
            }
            return functionReturnValue;
        }

        object PWFDTCONNECTOR.IPWFDTConnector.GetCommunicationParent(IPACTwareProjectNode node)
        {
            // Whatever node asks, this node itself is its communication parent, so calls from
            // child DTMs go through the IFdtCommunication members above.
            return this;
        }

        /// <summary>
        /// The other connector members provide nothing: no user interface ProgId, no menu, an empty
        /// caption, and no work when a node is added.
        /// </summary>
        string PWFDTCONNECTOR.IPWFDTConnector.GetUserInterfaceProgId(IPACTwareProjectNode node, PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            return "";
        }

        IPACTwareMenu PWFDTCONNECTOR.IPWFDTConnector.GetMenu(IPACTwareProjectNode node, PACTwareEnumMenuTyp type)
        {
            return null;
        }

        string PWFDTCONNECTOR.IPWFDTConnector.GetCaption(IPACTwareProjectNode node, string text)
        {
            return "";
        }

        void PWFDTCONNECTOR.IPWFDTConnector.AddNode(IPACTwareProjectNode node, bool fromdatabase)
        {
           // nothing to handle
        }
    }
}
