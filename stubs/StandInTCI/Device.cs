// Stands in for a vendor's PROFIBUS DP-V1 device DTM below the TCI node (014): a PW-IDL DTM (013
// hosts it, as stubs/StandInDTM's) whose device is reached through its parent's FDT communication.
// "StandInTCI.Device" takes the TCI node as its communication (IDtm.SetCommunication, from the
// node's OnAddChild) and its bus address through IDtmParameter ("TCI select device" writes the
// MasterSlaveBus busAddress). Connect sends a ConnectRequest for that address (SYSTEMTAG takes the
// answer's fdt:systemTag, which the TCI node sets to the TPF file's device there), upload a
// ReadRequest and download a WriteRequest per value (VALUE1, VALUE2: slot 1, index 1 and 2, two
// bytes as hex), disconnect a DisconnectRequest; the answers come back through
// IFdtCommunicationEvents. A request the communication refuses fails the call with an exception,
// which 013 reports. Catalogue entry: standintcidevice in 019_PWPO/src/PWPO.settings; protocol
// 00000400 (PROFIBUS DP-V1) in stubs/StandInDTM/PWIDL.INI.
using System;
using System.Runtime.InteropServices;
using System.Xml;
using Jigfdt.Fdt100;
using PACTwareDTM;

namespace StandInTCI
{
    [ProgId("StandInTCI.Device")]
    public class Device : StandInDTM.DtmBase, PACTwareConfigDTM, IDtm, IDtmParameter, IFdtCommunicationEvents
    {
        private const string CDPV1 = "{036D1499-387B-11D4-86E1-00E0987270B9}";
        private IFdtCommunication m_Communication;
        private string m_Reference;
        /// <summary>The last answer of the communication.</summary>
        private string m_Response;

        protected override string Nicname { get { return "standintcidevice"; } }

        protected override void AddDefaults(PACTwareParameters pars)
        {
            pars.Add("TAGNAME", "DP1", true);
            pars.Add("ADDRESS", 0, true);
            pars.Add("SYSTEMTAG", "", true);
            pars.Add("VALUE1", "", true);
            pars.Add("VALUE2", "", true);
        }

        private PACTwareParameter Item(string name)
        {
            foreach (PACTwareParameter p in Parameter) if (p.name == name) return p;
            return null;
        }

        public new bool Connected { get { return m_Reference != null; } }

        /// <summary>Sends the request through the communication; gives the answer's element of that name.</summary>
        private XmlElement Send(Func<string, bool> request, string body, string answer)
        {
            m_Response = null;
            if (m_Communication == null || !request("<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">" + body + "</FDT>") || m_Response == null)
                throw new InvalidOperationException("no answer from the device at bus address " + Item("ADDRESS").value);
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(m_Response);
            return (XmlElement)doc.GetElementsByTagName(answer)[0];
        }

        public new bool Connect(PACTwareConfigDTM ctrl)
        {
            XmlElement answer = Send(f => m_Communication.ConnectRequest(this, "connect", CDPV1, f), "<ConnectRequest busAddress=\"" + Item("ADDRESS").value + "\"/>", "ConnectResponse");
            m_Reference = answer.GetAttribute("communicationReference");
            Item("SYSTEMTAG").value = answer.GetAttribute("systemTag", "x-schema:FDTDataTypesSchema.xml");
            return true;
        }

        public new bool DisConnect(PACTwareConfigDTM ctrl)
        {
            if (m_Reference != null) Send(f => m_Communication.DisconnectRequest("disconnect", f), "<DisconnectRequest communicationReference=\"" + m_Reference + "\"/>", "DisconnectResponse");
            m_Reference = null;
            return true;
        }

        private string Transaction(string requests)
        {
            if (m_Reference == null) throw new InvalidOperationException("not connected");
            return Send(f => m_Communication.TransactionRequest("transaction", f), "<TransactionRequest communicationReference=\"" + m_Reference + "\">" + requests + "</TransactionRequest>", "TransactionResponse").OuterXml;
        }

        /// <summary>Reads the device's values into the parameters.</summary>
        public new void UploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(Transaction("<ReadRequest slotNumber=\"1\" index=\"1\" length=\"2\"/><ReadRequest slotNumber=\"1\" index=\"2\" length=\"2\"/>"));
            foreach (XmlElement r in doc.GetElementsByTagName("ReadResponse")) Item("VALUE" + r.GetAttribute("index")).value = r.GetAttribute("data");
            if (DTMEvent != null) DTMEvent.Change(this);
        }

        /// <summary>Writes the parameters' values into the device.</summary>
        public new void DownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars)
        {
            Transaction("<WriteRequest slotNumber=\"1\" index=\"1\" data=\"" + Item("VALUE1").value + "\"/><WriteRequest slotNumber=\"1\" index=\"2\" data=\"" + Item("VALUE2").value + "\"/>");
        }

        public string GetParameters(string parameterPath)
        {
            return "<FDT xmlns=\"x-schema:DTMParameterSchema.xml\"><DtmDevice><BusInformation><MasterSlaveBus busAddress=\"" + Item("ADDRESS").value + "\"/></BusInformation></DtmDevice></FDT>";
        }

        public bool SetParameters(string parameterPath, string xmlDocument)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xmlDocument);
            Item("ADDRESS").value = Convert.ToInt32(((XmlElement)doc.GetElementsByTagName("MasterSlaveBus")[0]).GetAttribute("busAddress"));
            if (DTMEvent != null) DTMEvent.Change(this);
            return true;
        }

        public bool SetCommunication(IFdtCommunication communication)
        {
            m_Communication = communication;
            return true;
        }

        public void OnConnectResponse(string invokeId, string response) { m_Response = response; }
        public void OnTransactionResponse(string invokeId, string response) { m_Response = response; }
        public void OnDisconnectResponse(string invokeId, string response) { m_Response = response; }
        public void OnAbort(string communicationReference) { m_Reference = null; }

        // The rest of IDtm is not called.
        public bool Config(string user) { throw new NotSupportedException(); }
        public bool Environment(string systemTag, IFdtContainer container) { throw new NotSupportedException(); }
        public bool InitNew(string deviceType) { throw new NotSupportedException(); }
        public bool PrepareToDelete() { throw new NotSupportedException(); }
        public bool PrepareToRelease() { throw new NotSupportedException(); }
        public bool PrepareToReleaseCommunication() { throw new NotSupportedException(); }
        public bool ReleaseCommunication() { throw new NotSupportedException(); }
        public bool PrivateDialogEnabled(bool enabled) { throw new NotSupportedException(); }
        public bool SetLanguage(int languageId) { throw new NotSupportedException(); }
        public bool InvokeFunctionRequest(string invokeId, string functionCall) { throw new NotSupportedException(); }
        public string GetFunctions(string operationState) { throw new NotSupportedException(); }
    }
}
