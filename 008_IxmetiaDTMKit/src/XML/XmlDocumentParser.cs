/*
 * Static readers that take the value of the first node an XPath matches in a loaded XmlDocument
 * and convert it. A missing node, or one without a value such as an element, yields "". The
 * numeric readers then fail to parse that empty string, and LoadXmlBoolValue returns its default
 * instead.
 */
using System;
using System.Xml;


namespace Ixmetia.DTMKit.Xml
{
    public class XmlDocumentParser
    {

        private XmlDocumentParser()
        {
        }

        /// <summary>
        /// fromBase must be 2, 8, 10 or 16, because Convert.ToUInt32 accepts only these bases.
        /// </summary>
        public static uint LoadXmlUIntValue(XmlDocument xmlDocument, string xPath, int fromBase = 10)
        {
            return Convert.ToUInt32(LoadXmlStringValue(xmlDocument, xPath), fromBase);
        }

        public static int LoadXmlIntValue(XmlDocument xmlDocument, string xPath)
        {
            return Int32.Parse(LoadXmlStringValue(xmlDocument, xPath));
        }

        public static long LoadXmlLongValue(XmlDocument xmlDocument, string xPath, int fromBase = 10)
        {
            return Convert.ToInt64(LoadXmlStringValue(xmlDocument, xPath), fromBase);
        }

        public static bool LoadXmlBoolValue(XmlDocument xmlDocument, string xPath, bool defaultValue = false)
        {
            string strVal = LoadXmlStringValue(xmlDocument, xPath);
            if (0 == strVal.Length)
                return defaultValue;

            return Boolean.Parse(strVal);
        }

        public static string LoadXmlStringValue(XmlDocument xmlDocument, string xPath, bool assertOnFail = true)
        {
            XmlNode node = xmlDocument.SelectSingleNode(xPath);
            string result = "";

            if (node != null && node.Value != null)
                result = node.Value;

            return result;
        }
    }
}
