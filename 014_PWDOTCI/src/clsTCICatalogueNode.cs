/*
 * Implements a catalogue node for a TCI communication interface that advertises one supported
 * protocol and stores text entries keyed by descriptor id. SetPersistentData and GetPersistentData
 * work on the keyed collection directly. GetData writes that collection out as ResX XML with
 * numbered DataId/Data pairs, and SetData validates such XML with CheckTextEntries before
 * rebuilding the collection from it. Edits raise a dirty flag through SetChangeFlag, which
 * notifies the event sinks registered under their descriptor ids; saving or loading clears the
 * flag again.
 */
using System;
using System.IO;
using System.Resources;
using System.Text;
using System.Xml;
using PWCommon;
using PWID;
using PWUtil3;
using IID = PWID;

namespace PWDO_TCI
{
    /// <summary>
    /// Fixed identity values such as name, vendor, group and description are returned as constants;
    /// only visibility, language, sinks and stored entries vary per instance.
    /// </summary>
    public class clsTCICatalogueNode : clsPWBase, IPACTwareCatalogueNode, IPACTwarePersistentData
    {
        #region constructor

        /// <summary>
        /// The icon is loaded from a manifest resource in this type's assembly, so construction
        /// fails if that resource is absent; the required-protocol collection is intentionally left
        /// empty.
        /// </summary>
        public clsTCICatalogueNode(IPACTwareDevice pwdo)
        {
            m_PWDO = pwdo;
            m_PersistentCol = new clsCollection();
            m_CallbackCol = new clsCollection();

            m_SupportedProtocollCol = new clsProtocolCollection();
            // The only protocol this node advertises as supported.
            m_SupportedProtocollCol.Add(new clsProtocol("{036D1499-387B-11D4-86E1-00E0987270B9}", "Profibus_DPV1"));

            m_RequiredProtocollCol = new clsProtocolCollection();
            m_Icon = new System.Drawing.Icon(GetType(), "COMMUNICATION.ICO");
        }

        #endregion

        /// <summary>
        /// The icon is disposed only on the disposing path, but every reference is nulled on both
        /// paths; the method returns true unless an exception is reported.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if (disposing)
                    m_Icon.Dispose();
                m_PersistentCol = null;
                m_CallbackCol = null;
                m_SupportedProtocollCol = null;
                m_RequiredProtocollCol = null;
                m_PWDO = null;
                m_Icon = null;
                functionReturnValue = true;
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;
        }

        #region private member

        /// <summary>
        /// Owning device, exposed both as DeviceObject and, cast to a descriptor, as ParentNode.
        /// </summary>
        IPACTwareDevice m_PWDO;
        /// <summary>
        /// Text entries keyed by descriptor id; the loops in GetData walk them by 1-based position.
        /// </summary>
        clsCollection m_PersistentCol = null;
        /// <summary>
        /// Registered event sinks, keyed by the sink's own descriptor id.
        /// </summary>
        clsCollection m_CallbackCol = null;
        bool m_Visible = true;
        /// <summary>
        /// Dirty flag: set by SetPersistentData and Visible, cleared by GetData and SetData.
        /// </summary>
        bool m_Changed = false;

        clsProtocolCollection m_SupportedProtocollCol = null;
        clsProtocolCollection m_RequiredProtocollCol = null;

        /// <summary>
        /// Notifies only on a real transition, so repeated SetChangeFlag(true) calls produce a
        /// single OnChange per sink until the flag is cleared. The loop runs over the object
        /// returned by Clone, not the live sink collection, and uses 1-based positions.
        /// </summary>
        private void SetChangeFlag(bool newflag)
        {
            clsCollection col;
            IPACTwareCatalogueNodeEvents sink;
            int index;
            if(newflag!=m_Changed)
            {
                m_Changed=newflag;
                col=(clsCollection)m_CallbackCol.Clone();
                for(index=1;index<=col.Count;index++)
                {
                    sink=col.Item(index,null) as IPACTwareCatalogueNodeEvents;
                    if(sink!=null)
                        sink.OnChange(this);
                }
            }
        }

        System.Drawing.Icon m_Icon=null;

        /// <summary>
        /// Stored and returned unchanged; nothing in this class reads it otherwise.
        /// </summary>
        int m_Language=0;

        // persisted data holds plain text entries only; entries carrying
        // serialized objects, type converters or assembly references are refused
        private static void CheckTextEntries(string data)
        {
            // Ignore skips a DOCTYPE instead of throwing, and a null resolver means no external
            // entity or DTD is fetched.
            var settings = new XmlReaderSettings();
            settings.DtdProcessing = DtdProcessing.Ignore;
            settings.XmlResolver = null;
            // Encoded as UTF-8 to match how GetData produces the string.
            using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(data)))
            using (var xr = XmlReader.Create(ms, settings))
            {
                while (xr.Read())
                {
                    if (xr.NodeType != XmlNodeType.Element)
                        continue;
                    if (xr.LocalName == "assembly")
                        throw new InvalidDataException("Unsupported entry in persistent data.");
                    if (xr.LocalName == "data" || xr.LocalName == "metadata")
                    {
                        string type = xr.GetAttribute("type");
                        if (xr.GetAttribute("mimetype") != null || (type != null && !IsNullRefType(type)))
                            throw new InvalidDataException("Unsupported entry in persistent data.");
                    }
                }
            }
        }

        /// <summary>
        /// Splits at the first comma and compares the trimmed type name, and the assembly part,
        /// ordinally. For example, "System.Resources.ResXNullRef, System.Windows.Forms,
        /// Version=..." gives an assembly part starting with "System.Windows.Forms," and returns
        /// true. A string with no comma has an empty assembly part and returns false.
        /// </summary>
        private static bool IsNullRefType(string type)
        {
            int comma = type.IndexOf(',');
            string typeName = (comma < 0 ? type : type.Substring(0, comma)).Trim();
            string asm = comma < 0 ? "" : type.Substring(comma + 1).Trim();
            return typeName == "System.Resources.ResXNullRef" &&
                   (asm == "System.Windows.Forms" || asm.StartsWith("System.Windows.Forms,", StringComparison.Ordinal));
        }

        #endregion

        #region IPACTwareCatalogueNode

        bool IPACTwareCatalogueNode.PrivateNode
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Only connect and delete are supported; upload, download and any other value fall to
        /// false.
        /// </summary>
        bool IPACTwareCatalogueNode.UseCaseSupported(PACTwareEnumDeviceUseCase usecase)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
			    switch(usecase)
                {
				        case PACTwareEnumDeviceUseCase.ID_CONNECT:
				        case PACTwareEnumDeviceUseCase.ID_DELETE:
					        functionReturnValue = true;
					        break;
				        case PACTwareEnumDeviceUseCase.ID_UPLOAD:
				        case PACTwareEnumDeviceUseCase.ID_DOWNLOAD:
				        default:
					        functionReturnValue = false;
					        break;
			    }
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;

        }

        /// <summary>
        /// Replaces any existing entry for the id: an exception from Remove is swallowed so a
        /// first-time id still reaches Add. Setting id "A" twice leaves one entry holding the
        /// second text. The dirty flag is raised only when Add reports success, and a disposed node
        /// returns false.
        /// </summary>
        bool IPACTwareCatalogueNode.SetPersistentData(IPACTwareDescriptor Descriptor, string data)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if(!IsDisposed)
                {
                    try
                    {
                        m_PersistentCol.Remove(Descriptor.id);
                    }
                    catch
                    {}
                    functionReturnValue = m_PersistentCol.Add(new clsDataItem(data, 0, Descriptor.id),
                                                              Descriptor.id, null, null);
                    if(functionReturnValue)
                        SetChangeFlag(true);
                }
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Returns "" when disposed, when the id is unknown, or when the stored item is not a
        /// clsDataItem.
        /// </summary>
        string IPACTwareCatalogueNode.GetPersistentData(IPACTwareDescriptor Descriptor)
        {
            string functionReturnValue = "";
            try
            {
                modDebug.TraceIn();
                if(!IsDisposed)
                {
                    var di = m_PersistentCol.Item(Descriptor.id, null) as clsDataItem;
                    if(di!=null)
                        functionReturnValue = di.Text;
                }
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;
        }

        string IPACTwareCatalogueNode.DeviceTypeid
        {
            get
            {
                return "";
            }
        }

        string IPACTwareCatalogueNode.Vendor
        {
            get
            {
                return "Example Vendor Association";
            }
        }

        string IPACTwareCatalogueNode.Description
        {
            get
            {
                return "TCI communication interface";
            }
        }

        /// <summary>
        /// The new value is stored even after disposal, but sinks are told only while undisposed.
        /// OnVisible goes to every sink before the change flag is raised, which may then send
        /// OnChange.
        /// </summary>
        bool IPACTwareCatalogueNode.Visible
        {
            get
            {
                return(m_Visible);
            }
            set
            {
                clsCollection col;
                IPACTwareCatalogueNodeEvents sink;
                int index;
                try
                {
                modDebug.TraceIn();
                    if(value!=m_Visible)
                    {
                        m_Visible=value;
                        if(!IsDisposed)
                        {
                            col=(clsCollection)m_CallbackCol.Clone();
                            for(index=1;index<=col.Count;index++)
                            {
                                sink=col.Item(index,null) as IPACTwareCatalogueNodeEvents;
                                if(sink!=null)
                                    sink.OnVisible(this, m_Visible);
                            }
                            SetChangeFlag(true);
                        }
                    }
                    modDebug.TraceOut();
                }
                catch (Exception e)
                {
                modDebug.ShowExeption(e);
                }
            }
        }

        IPACTwareDevice IPACTwareCatalogueNode.DeviceObject
        {
            get
            {
                return m_PWDO;
            }
        }

        IPACTwareProtocolCollection IPACTwareCatalogueNode.RequiredProtocols
        {
            get
            {
                return m_RequiredProtocollCol;
            }
        }

        IPACTwareProtocolCollection IPACTwareCatalogueNode.SupportedProtocols
        {
            get
            {
                return m_SupportedProtocollCol;
            }
        }

        string IPACTwareCatalogueNode.Name
        {
            get
            {
                return "TCI Communication";
            }
        }

        /// <summary>
        /// A sink must also be a descriptor, because its id is the collection key; a sink that is
        /// not a descriptor is rejected with false.
        /// </summary>
        bool IPACTwareCatalogueNode.AddEventSink(IPACTwareCatalogueNodeEvents sink)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if(!IsDisposed)
                {
                    var d = sink as IPACTwareDescriptor;
                    if(d!=null)
                        functionReturnValue = m_CallbackCol.Add(sink, d.id, null, null);
                }
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;

        }

        /// <summary>
        /// Removal uses the same descriptor-id key as AddEventSink, so the passed object only needs
        /// the matching id.
        /// </summary>
        bool IPACTwareCatalogueNode.RemoveEventSink(IPACTwareCatalogueNodeEvents sink)
        {
            bool functionReturnValue = false;
            try
            {
                modDebug.TraceIn();
                if(!IsDisposed)
                {
                    var d = sink as IPACTwareDescriptor;
                    if(d!=null)
                        functionReturnValue = m_CallbackCol.Remove(d.id);
                }
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;

        }

        string IPACTwareCatalogueNode.Group
        {
            get
            {
                return ("TCI");
            }
        }

        System.Drawing.Icon IPACTwareCatalogueNode.Icon
        {
            get
            {
                return(m_Icon);
            }
        }

        int IPACTwareCatalogueNode.Language
        {
            get
            {
                return m_Language;
            }
            set
            {
                m_Language = value;
            }
        }


        #endregion

        #region IPACTwarePersistentData

        /// <summary>
        /// Locking is a no-op that always reports success, as is UnlockData.
        /// </summary>
        bool IPACTwarePersistentData.LockData()
        {
            return(true);
        }

        bool IPACTwarePersistentData.Changed
        {
            get
            {
                return(m_Changed);
            }
        }

        IPACTwareDescriptor IPACTwarePersistentData.ParentNode
        {
            get
            {
                return m_PWDO as IPACTwareDescriptor;
            }
        }

        bool IPACTwarePersistentData.UnlockData()
        {
            return(true);
        }

        /// <summary>
        /// Writes Version "1", then pairs numbered by collection position. For example, entries
        /// with ids "A" and "B" become DataId1=A, Data1, DataId2=B and Data2. Returns "" when
        /// disposed or when an exception is reported.
        /// </summary>
        string IPACTwarePersistentData.GetData()
        {
            string functionReturnValue = "";
            try
            {
                modDebug.TraceIn();
                if(!IsDisposed)
                {
                    MemoryStream ms=null;
                    ResXResourceWriter rsw=null;
                    int index;
                    //create memory stream
                    ms=new MemoryStream();

                    //open resource writer for stream
                    rsw=new ResXResourceWriter(ms);

                    //add version
                    rsw.AddResource("Version", "1");

                    //store atributes
                    clsDataItem pd;
                    var itemCount = m_PersistentCol.Count;
                    for(index=1; index<=itemCount; index++)
                    {
                        pd=m_PersistentCol.Item(index, null) as clsDataItem;
                        if(pd!=null)
                        {
                            rsw.AddResource("DataId"+index,pd.Id);
                            rsw.AddResource("Data" + index,pd.Text);
                        }
                    }
                    // Closing the writer flushes the generated XML into the stream, and ToArray
                    // still works on a closed MemoryStream; the dirty flag is cleared only after
                    // the output is complete.
                    rsw.Close();
                    ms.Close();
                    SetChangeFlag(false);
                    functionReturnValue = Encoding.UTF8.GetString(ms.ToArray());
                    rsw.Dispose();
                }
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Not guarded by IsDisposed. If CheckTextEntries throws, the exception is only reported,
        /// and the existing entries and the dirty flag stay untouched because the collection has
        /// not been replaced yet.
        /// </summary>
        void IPACTwarePersistentData.SetData(string data)
        {
            try
            {
                modDebug.TraceIn();
                MemoryStream ms=null;
                ResXResourceReader resreader=null;
                string key;
                int y = 1;
                string id;
                y =1;

                CheckTextEntries(data);

                //create memory stream
                ms=new MemoryStream(Encoding.UTF8.GetBytes(data));

                //open resource reader for stream
                resreader =new ResXResourceReader(ms);

                // Loaded data fully replaces earlier entries rather than merging with them.
                m_PersistentCol =new clsCollection();
                // Reads DataId1, DataId2 and so on until an id comes back null or as a non-string;
                // the Version entry is not read. For example, with DataId1 and DataId2 present and
                // DataId3 absent, two items load and y ends at 3.
                do
                {
                    id=clsFunctions.GetEntry(resreader, "DataId" + y, null) as string;
                    if(id!=null)
                    {
                        key="Data" + y;

                        string att = (String)clsFunctions.GetEntry(resreader, key, "");

                        m_PersistentCol.Add(new clsDataItem(att, 0, id), id, null, null);
                        y = y + 1;
                    }
                }while(id!=null);

                resreader.Close();
                ms.Close();

                // Freshly loaded data counts as unchanged; sinks hear OnChange only if the flag
                // was set before.
                SetChangeFlag(false);
                modDebug.TraceOut();
            }
            catch (Exception e)
            {
                modDebug.ShowExeption(e);
            }
        }

        #endregion
    }
}
