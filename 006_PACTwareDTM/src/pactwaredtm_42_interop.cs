/*
 * Forwards COM connection-point events from a PACTwareConfigDTM source to .NET delegates, and
 * declares the COM classes and enums the source's calls use. The event provider wraps the source's
 * connection-point container. The first add_ call looks up the event connection point; every add_
 * call then creates a sink helper holding one delegate, advises it, and keeps it with its cookie
 * in one list shared by all four events. A source that notifies all of its advised sinks reaches
 * every helper, so each helper forwards only the event whose delegate it carries. The remove_
 * calls unadvise the first matching helper, and when the list empties they release the connection
 * point so the next add_ looks it up again. The ComImport classes bind their extern methods to COM
 * dispatch IDs, and in DTM_TYPE several names share one value.
 */
namespace PACTwareDTM
{
    #region Event Helper: sink helper and event provider classes
    /// <summary>Implements a simple sink for _PACTwareConfigDTM events</summary> 
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class __PACTwareConfigDTM_SinkHelper : __PACTwareConfigDTM
    {
        /// <summary>Event helper for handling ConnectRequest event</summary> 
        public __PACTwareConfigDTM_ConnectRequestEventHandler m_ConnectRequestDelegate;
        /// <summary>Event helper for handling Protocoll event</summary> 
        public __PACTwareConfigDTM_ProtocollEventHandler m_ProtocollDelegate;
        /// <summary>Event helper for handling Busy event</summary> 
        public __PACTwareConfigDTM_BusyEventHandler m_BusyDelegate;
        /// <summary>Event helper for handling Change event</summary> 
        public __PACTwareConfigDTM_ChangeEventHandler m_ChangeDelegate;

        /// <summary>COM event cookie</summary> 
        public int m_dwCookie;

        #region _PACTwareConfigDTM Members

        /// <summary>Connect request event</summary> 
        public void ConnectRequest(ref bool pCancel)
        {
            // Skips the call when no ConnectRequest handler is attached, which is the usual case
            // for helpers created by the other three add_ methods; pCancel then returns to the COM
            // caller exactly as it arrived. An attached handler may change pCancel, and the ref
            // parameter carries that new value back to the caller.
            if (m_ConnectRequestDelegate != null) 
                m_ConnectRequestDelegate(ref pCancel);

        }

        /// <summary>Protocol command event</summary> 
        public void Protocoll(int protocoll, string cmdline)
        {
            // Both arguments go to the handler unchanged. Helpers advised for Busy, Change or
            // ConnectRequest carry a null here and ignore the event.
            if (m_ProtocollDelegate != null) 
                m_ProtocollDelegate(protocoll, cmdline);

        }

        /// <summary>busy event</summary> 
        public void Busy()
        {
            // The null check is what keeps a helper advised for another event from throwing when
            // the source calls Busy on every sink.
            if (m_BusyDelegate != null) 
                m_BusyDelegate();

        }

        /// <summary>change event</summary> 
        public void Change()
        {
            // As with the other three events, only the helper created by add_Change carries this
            // delegate, so only that helper forwards the event.
            if (m_ChangeDelegate != null) 
                m_ChangeDelegate();

        }

        #endregion

        /// <summary>
        /// The constructor is internal, so the provider's add_ methods are what create helpers; a
        /// helper stays inert until one of them advises it and sets exactly one delegate.
        /// </summary>
        internal __PACTwareConfigDTM_SinkHelper()
        {
            // Zero stays in place only until add_ overwrites it with the cookie returned by
            // Advise; that cookie is what remove_ later passes to Unadvise.
            m_dwCookie = 0;
            // All four delegates start null, and add_ sets just one of them. A null delegate makes
            // the matching event method do nothing.
            m_ConnectRequestDelegate = null;
            // Stays null unless add_Protocoll created this helper.
            m_ProtocollDelegate = null;
            // Stays null unless add_Busy created this helper.
            m_BusyDelegate = null;
            // Stays null unless add_Change created this helper.
            m_ChangeDelegate = null;
        }
    }

    /// <summary>EventProvider implements a class that allows a strongly-typed event-based interface to a COM Connectable Object's Connection Point</summary> 
    internal sealed partial class __PACTwareConfigDTM_EventProvider : __PACTwareConfigDTM_Event, System.IDisposable
    {
        /// <summary>
        /// The event source cast in the constructor. It is kept for the provider's lifetime so that
        /// Init can find the connection point again after the last handler has released it.
        /// </summary>
        private System.Runtime.InteropServices.UCOMIConnectionPointContainer m_ConnectionPointContainer; 
        /// <summary>
        /// One entry per advised sink helper, whatever its event. It is null before the first add_
        /// and again after the last remove_. Its count decides when the connection point is
        /// released.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers; 

        /// <summary>
        /// Null means no connection point is held. Each add_ uses this as its signal to call Init,
        /// and the last remove_ sets it back to null. It is non-null exactly when
        /// m_aEventSinkHelpers is non-null, because Init sets both and remove_ clears both.
        /// </summary>
        private System.Runtime.InteropServices.UCOMIConnectionPoint m_ConnectionPoint; 

        /// <summary>
        /// Callers hold the provider lock and have just seen m_ConnectionPoint as null. Init
        /// replaces both the connection point and the helper list, so calling it while helpers are
        /// still advised would lose track of their cookies.
        /// </summary>
        private void Init()
        {
            // The out parameter below overwrites this null. If the lookup throws, the fields are
            // never assigned.
            System.Runtime.InteropServices.UCOMIConnectionPoint pCP = null; 

            // Find the connection point for the event interface
            System.Guid eventGuid = new System.Guid(0xCF55012AU, 0x985C, 0x11D4, 0x95, 0x15, 0x00, 0x50, 0xDA, 0x5F, 0x99, 0x4D);
            // A failed HRESULT from the container surfaces as an exception through the UCOM
            // wrapper. Both fields then stay null, the calling add_ propagates the exception, and
            // the next add_ tries the lookup again.
            m_ConnectionPointContainer.FindConnectionPoint(ref eventGuid, out pCP);

            // Assigned before the list is created. Once Init returns normally, both fields are
            // set.
            m_ConnectionPoint = pCP; 

            // The list starts empty; the calling add_ adds its helper right after Advise succeeds.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        /// <summary>
        /// Each call adds one independent sink with its own cookie. Adding the same handler twice
        /// therefore advises two helpers, the handler runs twice per event, and two
        /// remove_ConnectRequest calls are needed to detach it.
        /// </summary>
        public void add_ConnectRequest(__PACTwareConfigDTM_ConnectRequestEventHandler handler)
        {
            // The lock serializes Init, Advise and the list update against the other add_ and
            // remove_ methods, all of which lock the same object and share the same list and
            // connection point.
            lock(this)
            {
                // Lazy lookup. The first subscription of any of the four events connects, and
                // later ones reuse the connection point.
                if (null == m_ConnectionPoint) Init(); 

                // A new helper per handler keeps each subscription's cookie separate, so one
                // handler can be unadvised without affecting the others.
                __PACTwareConfigDTM_SinkHelper helper = new __PACTwareConfigDTM_SinkHelper(); 
                int cookie;
                // Registers the helper with the COM source and returns the cookie that identifies
                // this registration. If Advise throws, the helper is never put in the list, so
                // nothing is left to unadvise.
                m_ConnectionPoint.Advise(helper, out cookie); 

                // Stored on the helper itself because remove_ finds the helper by delegate and
                // needs the cookie to unadvise it.
                helper.m_dwCookie = cookie; 
                // The delegate is set only after Advise. An event fired in between reaches the
                // helper while the delegate is still null and is silently dropped.
                helper.m_ConnectRequestDelegate = handler; 

                // Only helpers that were advised successfully reach the list, which keeps the list
                // count equal to the number of live registrations.
                m_aEventSinkHelpers.Add(helper);
            }
        }
        /// <summary>Remove event handler</summary> 
        public void remove_ConnectRequest(__PACTwareConfigDTM_ConnectRequestEventHandler handler)
        {
            // Takes the same lock as the add_ methods so that the list, the count and the
            // connection point are read and changed together.
            lock(this)
            {
                // A null list means nothing is subscribed. len becomes 0 and the call does
                // nothing, so removing a handler that was never added, or removing it twice, is
                // harmless.
                int len = (null == m_aEventSinkHelpers) ? 0 : m_aEventSinkHelpers.Count;
                // len is the count before any removal. The loop breaks right after RemoveAt, so
                // the shrinking list never causes an index past the end.
                for (int i = 0; i < len; i++)
                {
                    // Every entry is a sink helper, because the add_ methods put nothing else in
                    // the list.
                    __PACTwareConfigDTM_SinkHelper helper = (__PACTwareConfigDTM_SinkHelper)m_aEventSinkHelpers[i];
                    // Helpers for other events have a null ConnectRequest delegate and are passed
                    // over. Delegate.Equals matches the same target and method, so a new delegate
                    // built from the same method and target also matches.
                    if ((helper.m_ConnectRequestDelegate != null) && (helper.m_ConnectRequestDelegate.Equals(handler)))
                    {
                        // Taken out of the list before Unadvise. If Unadvise throws, the helper is
                        // already untracked and the exception leaves the method.
                        m_aEventSinkHelpers.RemoveAt(i); 
                        // The cookie stored at add time tells the source which registration to
                        // drop. After this the helper receives no more events.
                        m_ConnectionPoint.Unadvise(helper.m_dwCookie);

                        // len counts helpers of all four events before this removal, so len 1
                        // means the list is now empty. Example: with one Busy and one
                        // ConnectRequest helper, len is 2 and the connection point is kept; a
                        // later remove_Busy sees len 1 and releases it.
                        if (1 == len)
                        {
                            // Drops the runtime callable wrapper's reference to the COM connection
                            // point once no sink needs it. The container stays held in
                            // m_ConnectionPointContainer.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint); 
                            // Nulling this makes the next add_ of any event call Init and look the
                            // connection point up again.
                            m_ConnectionPoint = null; 
                            // Nulled together with the connection point so that the two fields
                            // keep the same null state and a later remove_ sees len 0.
                            m_aEventSinkHelpers = null; 
                        }
                        // Only the first matching helper is removed per call, which pairs one
                        // remove with one earlier add of the same handler.
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Works like add_ConnectRequest, but only the Protocoll delegate is set. The shared list
        /// and connection point mean a Protocoll subscription also keeps the connection alive for
        /// the other events.
        /// </summary>
        public void add_Protocoll(__PACTwareConfigDTM_ProtocollEventHandler handler)
        {
            lock(this)
            {
                // Whichever event subscribes first triggers the single connection-point lookup.
                if (null == m_ConnectionPoint) Init(); 

                // This helper forwards only Protocoll; when the source calls its other three
                // methods, they find null delegates.
                __PACTwareConfigDTM_SinkHelper helper = new __PACTwareConfigDTM_SinkHelper(); 
                int cookie;
                // Each Advise is a separate registration at the source, with its own cookie.
                m_ConnectionPoint.Advise(helper, out cookie); 

                helper.m_dwCookie = cookie; 
                // Set after Advise, so an event fired in the gap is dropped.
                helper.m_ProtocollDelegate = handler; 

                // Added only after a successful Advise, keeping the list and the source's
                // registrations in step.
                m_aEventSinkHelpers.Add(helper);
            }
        }
        /// <summary>Remove event handler</summary> 
        public void remove_Protocoll(__PACTwareConfigDTM_ProtocollEventHandler handler)
        {
            // Same lock and same shared state as every other add_ and remove_ method.
            lock(this)
            {
                // With a null list, len is 0 and nothing is unadvised.
                int len = (null == m_aEventSinkHelpers) ? 0 : m_aEventSinkHelpers.Count;
                for (int i = 0; i < len; i++)
                {
                    __PACTwareConfigDTM_SinkHelper helper = (__PACTwareConfigDTM_SinkHelper)m_aEventSinkHelpers[i];
                    // Matches only helpers that carry a Protocoll delegate equal to the given one;
                    // helpers for other events are skipped.
                    if ((helper.m_ProtocollDelegate != null) && (helper.m_ProtocollDelegate.Equals(handler)))
                    {
                        // Removing by index before the break keeps the loop from reading a shifted
                        // list.
                        m_aEventSinkHelpers.RemoveAt(i); 
                        // Stops the source from calling this helper.
                        m_ConnectionPoint.Unadvise(helper.m_dwCookie);

                        // True only when this was the last helper of any event type.
                        if (1 == len)
                        {
                            // Releases the wrapper's reference to the connection point; a later
                            // add_ finds it again through the container.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint); 
                            m_ConnectionPoint = null; 
                            // Cleared together with the connection point so the null checks in
                            // add_ and remove_ stay consistent.
                            m_aEventSinkHelpers = null; 
                        }
                        // One removal per call; a handler added twice needs two calls.
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Follows the same steps as the other add_ methods, storing the handler in the Busy slot
        /// of a new helper.
        /// </summary>
        public void add_Busy(__PACTwareConfigDTM_BusyEventHandler handler)
        {
            lock(this)
            {
                // Init is skipped when another event has already connected.
                if (null == m_ConnectionPoint) Init(); 

                __PACTwareConfigDTM_SinkHelper helper = new __PACTwareConfigDTM_SinkHelper(); 
                int cookie;
                // The cookie returned here is the only way to unadvise this particular helper
                // later.
                m_ConnectionPoint.Advise(helper, out cookie); 

                helper.m_dwCookie = cookie; 
                // Only this delegate is non-null on the helper, so it ignores every other event.
                helper.m_BusyDelegate = handler; 

                // Counts toward the shared total that decides when the connection point is
                // released.
                m_aEventSinkHelpers.Add(helper);
            }
        }
        /// <summary>Remove event handler</summary> 
        public void remove_Busy(__PACTwareConfigDTM_BusyEventHandler handler)
        {
            lock(this)
            {
                // The count covers helpers of all events, not only Busy ones.
                int len = (null == m_aEventSinkHelpers) ? 0 : m_aEventSinkHelpers.Count;
                for (int i = 0; i < len; i++)
                {
                    __PACTwareConfigDTM_SinkHelper helper = (__PACTwareConfigDTM_SinkHelper)m_aEventSinkHelpers[i];
                    // Equality of the delegate, not of the helper, picks which registration to
                    // drop.
                    if ((helper.m_BusyDelegate != null) && (helper.m_BusyDelegate.Equals(handler)))
                    {
                        m_aEventSinkHelpers.RemoveAt(i); 
                        // Uses the cookie kept since add_Busy.
                        m_ConnectionPoint.Unadvise(helper.m_dwCookie);

                        // Example: a single Busy helper gives len 1, so after this removal the
                        // connection point is released and both fields return to null.
                        if (1 == len)
                        {
                            // Happens only after the last Unadvise, so no advised sink is left on
                            // the released connection point.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint); 
                            m_ConnectionPoint = null; 
                            // The next add_ sees null fields and calls Init to rebuild both.
                            m_aEventSinkHelpers = null; 
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern as the other add_ methods, with the handler stored in the Change slot.
        /// </summary>
        public void add_Change(__PACTwareConfigDTM_ChangeEventHandler handler)
        {
            lock(this)
            {
                // Lazy connection, shared with the other three events.
                if (null == m_ConnectionPoint) Init(); 

                __PACTwareConfigDTM_SinkHelper helper = new __PACTwareConfigDTM_SinkHelper(); 
                int cookie;
                // Registers this helper as its own sink at the source.
                m_ConnectionPoint.Advise(helper, out cookie); 

                helper.m_dwCookie = cookie; 
                // An event between Advise and this line reaches the helper with a null delegate
                // and is ignored.
                helper.m_ChangeDelegate = handler; 

                // Added after a successful Advise only.
                m_aEventSinkHelpers.Add(helper);
            }
        }
        /// <summary>Remove event handler</summary> 
        public void remove_Change(__PACTwareConfigDTM_ChangeEventHandler handler)
        {
            lock(this)
            {
                // A provider with nothing subscribed has a null list, which yields len 0 here.
                int len = (null == m_aEventSinkHelpers) ? 0 : m_aEventSinkHelpers.Count;
                for (int i = 0; i < len; i++)
                {
                    __PACTwareConfigDTM_SinkHelper helper = (__PACTwareConfigDTM_SinkHelper)m_aEventSinkHelpers[i];
                    // Only the first helper whose Change delegate equals the handler is taken.
                    if ((helper.m_ChangeDelegate != null) && (helper.m_ChangeDelegate.Equals(handler)))
                    {
                        m_aEventSinkHelpers.RemoveAt(i); 
                        // After Unadvise, the source no longer calls this helper.
                        m_ConnectionPoint.Unadvise(helper.m_dwCookie);

                        // len was read before RemoveAt, so 1 means the list is now empty.
                        if (1 == len)
                        {
                            // Releases the shared connection point only when no helper of any
                            // event remains.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint); 
                            m_ConnectionPoint = null; 
                            // Returns the provider to its state right after construction, apart
                            // from the container it keeps.
                            m_aEventSinkHelpers = null; 
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>Constructor for EventProvider</summary> 
        /// <param name="container">The source object that will fire the event</param> 
        public __PACTwareConfigDTM_EventProvider(object container)
        {
            // Casting the COM object to the UCOM container interface throws InvalidCastException
            // when the source does not support connection points. No connection is made here; it
            // waits until the first add_ call.
            m_ConnectionPointContainer = (System.Runtime.InteropServices.UCOMIConnectionPointContainer)container; 
        }

        /// <summary>IDisposable.Dispose implementation</summary> 
        public void Dispose()
        {
            // Call finalize and suppress any successive finalize calls
            Unadvise();
            // Runs after Unadvise, so the runtime skips finalization only once the cleanup has
            // actually completed; if Unadvise throws, this line is never reached.
            System.GC.SuppressFinalize(this);
        }
    }
    #endregion

    #region PACTwareConfigDTM Declarations

    /// <summary>Exposes the public members of PACTwareConfigDTM</summary> 
    /// <guid>{CF550129-985C-11D4-9515-0050DA5F994D}</guid>
    [System.Runtime.InteropServices.ComImport, System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComSourceInterfaces("PACTwareDTM.__PACTwareConfigDTM\0\0"), System.Runtime.InteropServices.Guid("CF550129-985C-11D4-9515-0050DA5F994D")]
    public partial class PACTwareConfigDTMClass : _PACTwareConfigDTM, PACTwareConfigDTM, __PACTwareConfigDTM_Event
    {
        #region _PACTwareConfigDTM Members

        /// <summary>Function returns/sets values of type 'PACTwareConfigDTM'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(1610809409)]
        public virtual extern PACTwareConfigDTM AddChild([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]string Class, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]string typename, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.Out, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] ref PACTwareDTM.PACTwareParameters pars);

        /// <summary>Function returns/sets values of type '# BSTR'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        [System.Runtime.InteropServices.DispId(1610809410)]
        public virtual extern string DTMTypeClass([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object dtmtype);

        /// <summary>Function returns/sets values of type 'PACTwareContextMenue'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(1610809411)]
        public virtual extern PACTwareContextMenue QueryContextMenue([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object dtmtype);

        /// <summary>Function returns/sets values of type 'Bool'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809412)]
        public virtual extern bool RemoveChild([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM dtm);

        /// <summary>Function returns/sets values of type 'Bool'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809413)]
        public virtual extern bool Connect([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl);

        /// <summary>Function returns/sets values of type 'Bool'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809414)]
        public virtual extern bool Create([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM parent);

        /// <summary>Function returns/sets values of type 'Bool'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809415)]
        public virtual extern bool DisConnect([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl);

        /// <summary>Function returns/sets values of type 'Variant'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
        [System.Runtime.InteropServices.DispId(1610809416)]
        public virtual extern object Escape([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]string action, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object data);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809417)]
        public virtual extern void LoadParameter();

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809418)]
        public virtual extern void Refresh();

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809419)]
        public virtual extern void SaveParameter();

        /// <summary>Function returns/sets values of type 'StdPicture'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(1610809420)]
        public virtual extern stdole.StdPicture LoadResPicture([System.Runtime.InteropServices.In]int id, [System.Runtime.InteropServices.In]short format);

        /// <summary>Function returns/sets values of type '# BSTR'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        [System.Runtime.InteropServices.DispId(1610809421)]
        public virtual extern string LoadResString([System.Runtime.InteropServices.In]int id);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809422)]
        public virtual extern void SetDefaultParameters();

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809423)]
        public virtual extern void UploadParameter([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareParameters pars);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809424)]
        public virtual extern void DownloadParameter([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareParameters pars);

        /// <summary>Function returns/sets values of type 'Long'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809425)]
        public virtual extern int AsyncDownloadParameter([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareParameters par);

        /// <summary>Function returns/sets values of type 'Long'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809426)]
        public virtual extern int AsyncUploadParameter([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareParameters par);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809427)]
        public virtual extern void AsyncCallback([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In]int id, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareParameters par);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809428)]
        public virtual extern void AsyncAbort([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM ctrl, [System.Runtime.InteropServices.In]int id);

        /// <summary>Function returns/sets values of type 'Bool'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809429)]
        public virtual extern bool ValidateChildParameter([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM child, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareParameter par);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809430)]
        public virtual extern void Analyse();

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809431)]
        public virtual extern void PrintParameter([System.Runtime.InteropServices.In]int hdc);
        #endregion
    }

    /// <summary>DTM Type Flags</summary> 
    /// <guid>{18D667EF-B0C7-11D4-9532-0050DA5F994D}</guid>
    [System.Runtime.InteropServices.GuidAttribute("18D667EF-B0C7-11D4-9532-0050DA5F994D")]
    public enum DTM_TYPE 
    {
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_NOTHING = 0,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_PARAMETER = 1,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_STATE = 2,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_DIAGNOSE = 2,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_INFO = 4,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_DESC = 8,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_DTMCONTROL = 8,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_MONITOR = 16,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_MEASURE = 16,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_SIMULATE = 32,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_ONLINE = 64,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_SERVICE = 128,
        /// <summary>No documentation available from the type library.</summary>
        ID_TYPE_TREND = 256,
    }

    /// <summary>DTM State</summary> 
    /// <guid>{DF42B328-62F8-11D4-9515-0050DA5F994D}</guid>
    [System.Runtime.InteropServices.GuidAttribute("DF42B328-62F8-11D4-9515-0050DA5F994D")]
    public enum EnumState 
    {
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_NOTHING = -1,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_OK = 0,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_SIMULATE = 1,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_ERROR = 2,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_PROJ_ERROR = 3,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_SERVICE = 4,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_ONLINE = 5,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_SELFTEST = 6,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_CAPTION_CHANGE = 7,
        /// <summary>No documentation available from the type library.</summary>
        ID_STATE_CHILD_CHANGE = 8,
    }
    #endregion

    #region PACTwareConfigDTMs Declarations

    /// <summary>Exposes the public members of PACTwareConfigDTMs</summary> 
    /// <guid>{CF55012C-985C-11D4-9515-0050DA5F994D}</guid>
    [System.Runtime.InteropServices.ComImport, System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FAppObject | System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FPreDeclId), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Reflection.DefaultMemberAttribute("Item"), System.Runtime.InteropServices.Guid("CF55012C-985C-11D4-9515-0050DA5F994D")]
    public partial class PACTwareConfigDTMsClass : _PACTwareConfigDTMs, PACTwareConfigDTMs, System.Collections.IEnumerable
    {
        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809347)]
        public virtual extern void Add([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] PACTwareDTM.PACTwareConfigDTM data);

        /// <summary>Function returns/sets values of type 'PACTwareConfigDTM'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(0)]
        public virtual extern PACTwareConfigDTM Item([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object Index);

        /// <summary>Function returns/sets values of type 'IEnum'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, " +
            "CustomMarshalers, Version=1.0.5000.0, Culture=neutral, PublicKeyToken=b03f5f7f1"+
            "1d50a3a")]
        [System.Runtime.InteropServices.DispId(-4)]
        public virtual extern System.Collections.IEnumerator GetEnumerator();

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809348)]
        public virtual extern void Remove([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object Index);
    }
    #endregion

    #region PACTwareContextMenue Declarations

    /// <summary>Exposes the public members of PACTwareContextMenue</summary> 
    /// <guid>{0B3F7863-3D38-11D4-94D9-0050DA5F994D}</guid>
    [System.Runtime.InteropServices.ComImport, System.Reflection.DefaultMemberAttribute("Item"), System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FAppObject | System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FPreDeclId), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.GuidAttribute("0B3F7863-3D38-11D4-94D9-0050DA5F994D")]
    public class PACTwareContextMenueClass : _PACTwareContextMenue, PACTwareContextMenue, System.Collections.IEnumerable
    {
        /// <summary>Function returns/sets values of type 'PACTwareContextMenueItem'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(1610809345)]
        public virtual extern PACTwareContextMenueItem Add([System.Runtime.InteropServices.In]int Index, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]string text, [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object typeid);

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809346)]
        public virtual extern void Clear();

        /// <summary>Function returns/sets values of type 'PACTwareContextMenueItem'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(0)]
        public virtual extern PACTwareContextMenueItem Item([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object Index);

        /// <summary>Function returns/sets values of type 'IEnum'</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, " +
            "CustomMarshalers, Version=1.0.5000.0, Culture=neutral, PublicKeyToken=b03f5f7f1"+
            "1d50a3a")]
        [System.Runtime.InteropServices.DispId(-4)]
        public virtual extern System.Collections.IEnumerator GetEnumerator();

        /// <summary>No documentation available from the type library.</summary> 
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispId(1610809347)]
        public virtual extern void Remove([System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]object Index);
    }
    #endregion
}
