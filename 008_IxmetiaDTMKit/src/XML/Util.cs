/*
 * Static helpers that translate between FDT XML text and .NET values. Attribute and element
 * readers parse strings into bool, integer and nullable values. The ToXML overloads build
 * fdt-prefixed fragments for device types, bus categories, version data and states by
 * concatenating strings, and ToString/FromString convert byte frames to and from two-digit hex
 * text. The class holds no state, and the builders nest: the device-type fragment embeds the
 * version and bus-category fragments. Most builders insert values as given, while AddString and
 * WriteXMLString route text through an XmlTextWriter.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;

using Ixmetia.DTMKit.Trace;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.XML
{
    /// <summary>
    /// Summary description for Util.
    /// </summary>
    public class Util
    {
        /// <summary>
        /// Booleans are written as "1" or "0", which AttrToBool reads back as true and false.
        /// </summary>
        public static string ToXML(bool val)
        {
            return (val ? "1" : "0");
        }

        /// <summary>
        /// True for "true" in any letter case or for "1"; any other text gives false, including a
        /// missing attribute (Attr returns ""). A null node makes Attr return null, so ToLower
        /// throws a NullReferenceException.
        /// </summary>
        public static bool AttrToBool(System.Xml.XmlNode node, string attrname)
        {
            string val = Util.Attr(node, attrname);
            return (val.ToLower().Equals("true") || val.Equals("1"));
        }

        /// <summary>
        /// Parses decimal text. A missing attribute yields "" and so a FormatException, and a null
        /// node passes null, which makes Int64.Parse throw an ArgumentNullException.
        /// </summary>
        public static long AttrToInt64(System.Xml.XmlNode node, string attrname)
        {
            string val = Util.Attr(node, attrname);
            return Int64.Parse(val);
        }

        /// <summary>
        /// Same rules as AttrToInt64, limited to the Int32 range; larger values throw an
        /// OverflowException.
        /// </summary>
        public static int AttrToInt(System.Xml.XmlNode node, string attrname)
        {
            string val = Util.Attr(node, attrname);
            return int.Parse(val);
        }

        /// <summary>
        /// Reads the attribute as base-16 text; for example "1F" gives 31, and Convert.ToInt32 with
        /// base 16 also accepts a "0x" prefix. A null node passes null, which Convert turns into 0.
        /// </summary>
        public static int AttrToIntHex(System.Xml.XmlNode node, string attrname)
        {
            string val = Util.Attr(node, attrname);
            return System.Convert.ToInt32(val, 16);
        }

        /// <summary>
        /// Distinguishes three cases: a null node gives null, a node without the attribute gives an
        /// empty string, and otherwise the attribute's value is returned. IsAttributeNullOrEmpty
        /// treats the first two alike.
        /// </summary>
        public static string Attr(System.Xml.XmlNode node, string attrname)
        {
            if (node == null)
                return null;

            XmlNode attr = node.Attributes.GetNamedItem(attrname);
            if (attr == null)
                return "";

            return attr.Value;
        }

        /// <summary>
        /// Selects the first node matching elementName, taken as an XPath relative to
        /// subDeviceNode. Returns null when that node is absent or its text is empty; otherwise the
        /// text goes through int.Parse, so whitespace-only or non-numeric text throws.
        /// </summary>
        public static Nullable<int> ElementToInt32(System.Xml.XmlNode subDeviceNode, string elementName)
        {
            Nullable<int> subDeviceInfo = null;

            XmlNode tmpNode = subDeviceNode.SelectSingleNode(elementName);
            if (tmpNode != null)
            {
                if (!string.IsNullOrEmpty(tmpNode.InnerText))
                {
                    subDeviceInfo = int.Parse(tmpNode.InnerText);
                }
            }

            return subDeviceInfo;
        }

        /// <summary>
        /// Appends the text to _sb as escaped XML character data after turning character code 31
        /// into a space and removing every double quote, so the result can sit inside a
        /// double-quoted attribute. For example a"b&lt;c is appended as ab&amp;lt;c.
        /// </summary>
        static public void AddString(StringBuilder _sb, string _string)
        {
            _string = _string.Replace((char)31, ' '); // falls noch Gerätetypspezifische Einheitencodes im string sind
            _string = _string.Replace("\"", ""); // sind 2 hochkommatas im string, dann hört der CreateXmlNode auf.

            XmlTextWriter _tw = new XmlTextWriter(new StringWriter(_sb));
            _tw.WriteString(_string);
        }

        /// <summary>
        /// Writes the XML string.
        /// </summary>
        /// <param name="_sb">The _sb.</param>
        /// <param name="_string">The _string.</param>
        public static void WriteXMLString(StringBuilder _sb, string _string)
        {
            // Same escaping as AddString, but without removing double quotes or replacing
            // character code 31.
            XmlTextWriter _tw = new XmlTextWriter(new StringWriter(_sb));
            _tw.WriteString(_string);
        }

        /// <summary>
        /// Reverses the five predefined XML entities by plain text replacement; numeric character
        /// references such as &amp;#60; are left unchanged.
        /// </summary>
        public static string ReadXMLString(string xmlString)
        {
            xmlString = xmlString.Replace("&lt;", "<");
            xmlString = xmlString.Replace("&gt;", ">");
            xmlString = xmlString.Replace("&quot;", @"""");
            // "&amp;" is decoded last, so "&amp;lt;" becomes "&lt;" and is not decoded a second
            // time.
            xmlString = xmlString.Replace("&amp;", "&");
            xmlString = xmlString.Replace("&apos;", "'");

            return xmlString;
        }

        /// <summary>
        /// Reads the whole file using the StreamReader's default encoding detection. On any failure
        /// the error is logged, the reader is closed and the same exception is rethrown.
        /// </summary>
        public static string ReadXML(string filename)
        {
            StreamReader streamReader = null;

            try
            {
                streamReader = new StreamReader(filename);
                string xmlString = streamReader.ReadToEnd();
                streamReader.Close();
                return xmlString;
            }
            catch (Exception ex)
            {
                KitLogger.GetErrorLogger().Error( ex.Message, ex );
                if (streamReader != null)
                    streamReader.Close();
                throw;
            }
        }

        /// <summary>
        /// Loads the file with external resolution disabled and returns the named attribute of the
        /// first node matching xPath, or "" when the node or attribute is missing. No namespace
        /// manager is passed, so xPath cannot use prefixes.
        /// </summary>
        public static string GetXMLAttribut(string filename, string xPath, string attributeName)
        {
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.Load(filename);
            XmlNode node = document.SelectSingleNode(xPath);
            if (node != null)
            {
                XmlAttribute attribute = node.Attributes[attributeName];
                if (attribute != null)
                    return attribute.Value;
            }

            return "";
        }

        /// <summary>
        /// Asserts that the device type and its version information are set, then writes the
        /// DtmDeviceType element with the version fragment and one LanguageId per entry in
        /// LanguageIDs. The BusCategories element stays empty when BusCategories is null, and
        /// DeviceIcon is written only when the icon file exists on disk.
        /// </summary>
        public static string ToXML(DTMDeviceType _dev)
        {
            Ixmetia.DTMKit.ErrorHandling.Handler.Assert(_dev != null, "Devicetype not set");
            Ixmetia.DTMKit.ErrorHandling.Handler.Assert(_dev.VersionInformation != null, "Devicetype.VersionInformation not set");

            string result = "<fdt:DtmDeviceType deviceTypeInformation=\"" + _dev.Info + "\">" + ToXML(_dev.VersionInformation);
            result += "<fdt:SupportedLanguages>";
            for (int i = 0; i < _dev.LanguageIDs.Length; i++)
            {
                result += "<fdt:LanguageId languageId=\"" + _dev.LanguageIDs[i] + "\"/>";
            }
            result += "</fdt:SupportedLanguages>";
            result += "<fdt:BusCategories>";
            if (_dev.BusCategories != null)
            {
                for (int i = 0; i < _dev.BusCategories.Length; i++)
                {
                    result += ToXML(_dev.BusCategories[i]);
                }
            }
            result += "</fdt:BusCategories>";

            if (System.IO.File.Exists(_dev.DeviceIconPath))
            {
                result += "<fdt:DeviceIcon path=\"" + _dev.DeviceIconPath + "\"/>";
            }

            result += "</fdt:DtmDeviceType>";

            return result;
        }

        /// <summary>
        /// The required flag picks the communicationType value "required" or "supported". The GUID
        /// is written in upper case without braces, and busCategoryName is left out when the name
        /// is empty.
        /// </summary>
        public static string ToXML(BusCategory _cat)
        {
            string result;
            if (_cat.@required)
                result = "required";
            else
                result = "supported";

            StringBuilder result2 = new StringBuilder();
            result2.Append("<fdt:BusCategory busCategory=\"");
            result2.Append(_cat.guid.ToString().ToUpper());
            result2.Append("\"");
            if (_cat.name.Length > 0) // bei CommType xml keine Namen angeben
            {
                result2.Append(" busCategoryName=\"");
                result2.Append(_cat.name);
                result2.Append("\"");
            }
            result2.Append(">");
            result2.Append("<fdt:CommunicationTypeEntry communicationType=\"");
            result2.Append(result);
            result2.Append("\"/>");
            result2.Append("</fdt:BusCategory>");

            return result2.ToString();
        }

        /// <summary>
        /// The date is always written in yyyy-MM-dd form, independent of the current culture's date
        /// pattern.
        /// </summary>
        public static string ToXML(VersionInformation _versinfo)
        {
            return "<fdt:VersionInformation descriptor=\"test abc 123\" name=\"" + _versinfo.name + "\" vendor=\"" + _versinfo.vendor + "\" version=\"" + _versinfo.version + "\" date=\"" + _versinfo.Date.ToString("yyyy-MM-dd") + "\"/>";
        }

        /// <summary>
        /// Emits one DtmSchemaPath element per bus category, all sharing _schemaPath; both a null
        /// array and an empty array give an empty string.
        /// </summary>
        public static string ToXML(BusCategory[] _busCategories, string _schemaPath)
        {
            StringBuilder sb = new StringBuilder();
            if (_busCategories != null)
            {
                for (int i = 0; i < _busCategories.Length; i++)
                {
                    sb.Append("<DtmSchemaPath fdt:busCategory=\"" + _busCategories[i].guid.ToString().ToUpper() + "\" fdt:path=\"" + _schemaPath + "\"/>");
                }
                return sb.ToString();
            }
            return "";
        }

        /// <summary>
        /// XMLs the attribute.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="valuestr">The valuestr.</param>
        /// <returns></returns>
        public static string XMLAttribute(string name, string valuestr)
        {
            if (valuestr != "")
                return (" " + name + "=\"" + valuestr + "\"");

            return "";
        }

        /// <summary>
        /// Converts to XML.
        /// </summary>
        /// <param name="_state">The _state.</param>
        /// <returns>StorageState as String</returns>
        public static string ToXML(StorageState _state)
        {
            string result = "";
            switch (_state)
            {
                case StorageState.Persistent: result = "persistent"; break;
                case StorageState.Transient: result = "transient"; break;
            }

            return XMLAttribute("fdt:storageState", result);
        }

        /// <summary>
        /// Get Userlevel from XML
        /// </summary>
        /// <param name="_node">The _node.</param>
        /// <returns>User Level</returns>
        public static UserLevel UserLevelFromXML(XmlNode _node)
        {
            UserLevel result = UserLevel.Observer;
            XmlNode _attr = _node.Attributes["userLevel"];
            if (_attr != null)
            {
                string ulevel = _attr.Value;
                try
                {
                    result = (UserLevel)System.Enum.Parse(result.GetType(), ulevel, true);
                }
                catch (Exception ex)
                {
                    KitLogger.GetErrorLogger().Error( string.Empty, ex );
                }
            }
            return result;
        }

        /// <summary>
        /// Operations the phase from XML.
        /// </summary>
        /// <param name="_node">The _node.</param>
        /// <returns>OperationPhase value</returns>
        public static OperationPhase OperationPhaseFromXML(XmlNode _node)
        {
            OperationPhase result = OperationPhase.Commissioning;
            return result;
        }

        /// <summary>
        /// Converts to XML.
        /// </summary>
        /// <param name="_state">The _state.</param>
        /// <returns>DataSetState value</returns>
        public static string ToXML(DataSetState _state)
        {
            string result = "";
            switch (_state)
            {
                case DataSetState.AllDataLoaded: result = "allDataLoaded"; break;
                case DataSetState.Default: result = "default"; break;
                case DataSetState.InvalidModified: result = "invalidModified"; break;
                case DataSetState.ValidModified: result = "validModified"; break;
            }
            return XMLAttribute("fdt:dataSetState", result);
        }

        /// <summary>
        /// Converts to ring.
        /// </summary>
        /// <param name="_frame">The _frame.</param>
        /// <returns>FDT Data message frame</returns>
        public static string ToString(byte[] _frame)
        {
            StringBuilder result = new StringBuilder();
            if (_frame != null)
            {
                foreach (byte b in _frame)
                    result.Append(b.ToString("X2"));
            }
            return result.ToString();
        }

        /// <summary>
        /// Froms the string.
        /// </summary>
        /// <param name="_hexframe">The _hexframe.</param>
        /// <returns>FDT Data message frame</returns>
        public static byte[] FromString(string _hexframe)
        {
            int len = _hexframe.Length / 2;
            byte[] result = new byte[len];

            for (int i = 0; i < len; i++)
            {
                result[i] = byte.Parse(_hexframe.Substring(2 * i, 2), System.Globalization.NumberStyles.HexNumber);
            }
            return result;
        }

        /// <summary>
        /// True, if the attribmute is NULL or empty
        /// </summary>
        /// <param name="node"></param>
        /// <param name="attribute"></param>
        /// <returns></returns>
        public static bool IsAttributeNullOrEmpty(System.Xml.XmlNode node, string attribute)
        {
            string attr = Util.Attr(node, attribute);
            if (attr == null || attr.Equals(String.Empty))
                return true;

            return false;
        }

        /// <summary>
        /// Formats the XML string.
        /// </summary>
        /// <param name="sUnformattedXML">The s unformatted XML.</param>
        /// <returns></returns>
        public static string FormatXMLString(string sUnformattedXml)
        {
            XmlDocument xd = new XmlDocument();
            xd.XmlResolver = null;
            xd.LoadXml(sUnformattedXml);

            //Will hold formatted xml
            StringBuilder sb = new StringBuilder();


            //Pumps the formatted xml into the StringBuilder above
            StringWriter sw = new StringWriter(sb);

            //Does the formatting
            XmlTextWriter xtw = null;

            try
            {
                //Point the xtw at the StringWriter
                xtw = new XmlTextWriter(sw);

                //Add some line breaks and a little indenting to the xml
                xtw.Formatting = Formatting.Indented;

                //Save the formatted xml into our StringBuilder
                xd.WriteTo(xtw);
            }
            finally
            {
                //Make sure to clean up no matter what
                if (xtw != null)
                    xtw.Close();
            }

            return sb.ToString();
        }

    }
}
