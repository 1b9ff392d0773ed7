// Stands in for the TCI communication server that a PLC engineering tool names by its ProgId in the
// TPF file (a COM component relaying FDT communication to the PLC's PROFIBUS DP-V1 line), and for the
// bus and devices behind it. "StandInTCI.CommServer" implements the FDT interop's IFdtCommunication
// (stubs/Jigfdt). The simulated bus holds devices at addresses 3, 5 and 7; a ConnectRequest for any
// other busAddress is refused. Answers come back at once through the caller's callbacks:
//   ConnectResponse     communicationReference (new), busAddress and fdt:systemTag of the request
//   TransactionResponse per ReadRequest the device's bytes of slotNumber/index (written before, else
//                       (address + slot + index + i) mod 256), per WriteRequest the bytes it keeps
//   DisconnectResponse  communicationReference; Abort tells every open connection OnAbort.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using Jigfdt.Fdt100;

namespace StandInTCI
{
    [ProgId("StandInTCI.CommServer")]
    public class CommServer : IFdtCommunication
    {
        private const string FdtNs = "x-schema:FDTDataTypesSchema.xml";
        private static readonly int[] BusAddresses = { 3, 5, 7 };

        private class Connection
        {
            public IFdtCommunicationEvents CallBack;
            public int Address;
        }

        private readonly Dictionary<string, Connection> m_Connections = new Dictionary<string, Connection>();
        /// <summary>The devices' written bytes by "address.slot.index".</summary>
        private readonly Dictionary<string, byte[]> m_Memory = new Dictionary<string, byte[]>();

        public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string fieldbusFrame)
        {
            XmlElement req = Request(fieldbusFrame, "ConnectRequest");
            int address;
            if (req == null || callBack == null || !int.TryParse(req.GetAttribute("busAddress"), out address) || Array.IndexOf(BusAddresses, address) < 0)
                return false;
            string reference = Guid.NewGuid().ToString("B");
            m_Connections[reference] = new Connection { CallBack = callBack, Address = address };
            XmlElement res = Response(req, "ConnectResponse", reference);
            res.SetAttribute("busAddress", address.ToString());
            XmlAttribute tag = res.OwnerDocument.CreateAttribute("fdt", "systemTag", FdtNs);
            tag.Value = req.GetAttribute("systemTag", FdtNs);
            res.Attributes.Append(tag);
            callBack.OnConnectResponse(invokeId, res.OwnerDocument.OuterXml);
            return true;
        }

        public bool TransactionRequest(string invokeId, string fieldbusFrame)
        {
            Connection con;
            XmlElement req = Request(fieldbusFrame, "TransactionRequest");
            if (req == null || !m_Connections.TryGetValue(req.GetAttribute("communicationReference"), out con))
                return false;
            XmlElement res = Response(req, "TransactionResponse", req.GetAttribute("communicationReference"));
            foreach (XmlNode n in req.ChildNodes)
            {
                XmlElement e = n as XmlElement;
                if (e == null)
                    continue;
                string key = con.Address + "." + e.GetAttribute("slotNumber") + "." + e.GetAttribute("index");
                XmlElement r = res.OwnerDocument.CreateElement(e.LocalName.Replace("Request", "Response"), res.NamespaceURI);
                r.SetAttribute("slotNumber", e.GetAttribute("slotNumber"));
                r.SetAttribute("index", e.GetAttribute("index"));
                if (e.LocalName == "WriteRequest")
                {
                    m_Memory[key] = Bytes(e.GetAttribute("data"));
                }
                else
                {
                    byte[] data;
                    if (!m_Memory.TryGetValue(key, out data))
                    {
                        int length, slot, index;
                        int.TryParse(e.GetAttribute("length"), out length);
                        int.TryParse(e.GetAttribute("slotNumber"), out slot);
                        int.TryParse(e.GetAttribute("index"), out index);
                        data = new byte[length];
                        for (int i = 0; i < length; i++)
                            data[i] = (byte) ((con.Address + slot + index + i) % 256);
                    }
                    r.SetAttribute("data", BitConverter.ToString(data).Replace("-", " "));
                }
                res.AppendChild(r);
            }
            con.CallBack.OnTransactionResponse(invokeId, res.OwnerDocument.OuterXml);
            return true;
        }

        public bool DisconnectRequest(string invokeId, string fieldbusFrame)
        {
            Connection con;
            XmlElement req = Request(fieldbusFrame, "DisconnectRequest");
            if (req == null || !m_Connections.TryGetValue(req.GetAttribute("communicationReference"), out con))
                return false;
            m_Connections.Remove(req.GetAttribute("communicationReference"));
            con.CallBack.OnDisconnectResponse(invokeId, Response(req, "DisconnectResponse", req.GetAttribute("communicationReference")).OwnerDocument.OuterXml);
            return true;
        }

        public void Abort(string fieldbusFrame)
        {
            foreach (KeyValuePair<string, Connection> c in new List<KeyValuePair<string, Connection>>(m_Connections))
                c.Value.CallBack.OnAbort(c.Key);
            m_Connections.Clear();
        }

        public string GetSupportedProtocols()
        {
            return "<FDT xmlns:fdt=\"" + FdtNs + "\"><fdt:Protocols><fdt:Protocol fdt:protocolId=\"{036D1499-387B-11D4-86E1-00E0987270B9}\" name=\"Profibus_DPV1\"/></fdt:Protocols></FDT>";
        }

        public bool SequenceBegin(string fieldbusFrame) { return false; }
        public bool SequenceStart(string fieldbusFrame) { return false; }
        public bool SequenceEnd(string fieldbusFrame) { return false; }

        /// <summary>The frame's element of that local name below its root, else null.</summary>
        private static XmlElement Request(string frame, string name)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(frame);
            }
            catch (XmlException)
            {
                return null;
            }
            foreach (XmlNode n in doc.DocumentElement.ChildNodes)
                if (n is XmlElement && n.LocalName == name)
                    return (XmlElement) n;
            return null;
        }

        /// <summary>A new FDT document in the request's namespace with one element of that name.</summary>
        private static XmlElement Response(XmlElement request, string name, string reference)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("FDT", request.NamespaceURI);
            root.SetAttribute("xmlns:fdt", FdtNs);
            doc.AppendChild(root);
            XmlElement res = doc.CreateElement(name, request.NamespaceURI);
            res.SetAttribute("communicationReference", reference);
            root.AppendChild(res);
            return res;
        }

        private static byte[] Bytes(string hex)
        {
            List<byte> bytes = new List<byte>();
            foreach (string s in hex.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                bytes.Add(Convert.ToByte(s, 16));
            return bytes.ToArray();
        }
    }
}
