using System;
using System.Collections;
using System.Text;
using System.Xml;
using System.Xml.Schema;

using Ixmetia.Common.Remoting;

namespace Ixmetia.DTMKit.XML
{
    /// <summary>
	/// Base class for the xml documents exchanged with the FDT frame.
	/// </summary>
	public abstract class DocumentHandler : RemotingObject
	{
		private Manager mXMLManager;
		private XmlDocument mDocument;
		private XmlValidatingReader mReader;
		private bool mSchemasLoaded;
        private System.Xml.XmlNamespaceManager mNsmgr;

        private StringBuilder mStringBuilder = new System.Text.StringBuilder();
        protected Hashtable mNSTable = new Hashtable();

        /// <summary>
        /// Gets the XML manager.
        /// </summary>
        public Manager XMLManager
        {
            get
            {
                return mXMLManager;
            }
        }

        /// <summary>
        /// Gets the string builder.
        /// </summary>
        /// <value>The string builder.</value>
        protected StringBuilder StringBuilder
        {
            get 
            { 
                return mStringBuilder; 
            }
        }

		/// <summary>
		/// Names of the schemas used by this document.
		/// </summary>
		protected abstract string[] Schemas {get;}
		/// <summary>
		/// The document as xml.
		/// </summary>
		public abstract string XML {get;}

        public XmlDocument Document
        {
            get
            {
                return mDocument;
            }
        }

        public XmlNamespaceManager NSMgr
        {
            get
            {
                // Created on first use because it needs the NameTable and the root attributes of a
                // document that has already been loaded.
                if (mNsmgr == null)
                {
                    mNsmgr = new XmlNamespaceManager(this.Document.NameTable);
                    this.AddNamespaces();
                }

                return mNsmgr;
            }
        }

        /// <summary>
		/// Initializes a new instance of the <see cref="DocumentHandler"/> class.
		/// </summary>
		public DocumentHandler(Manager manager)
		{
            mXMLManager = manager;
			mDocument = new XmlDocument();
			mDocument.XmlResolver = null;

            // The "fdt" prefix is always available for XPath queries, even when the loaded
            // document does not declare it.
            mNSTable.Add("fdt", "x-schema:FDTDataTypesSchema.xml");
		}

		/// <summary>
        /// Loads the given xml string, validated against the schema cache. The
        /// schemas of the document are added to the cache on the first call.
		/// </summary>
		public bool Load(string xml)
		{
			// mReader must stay alive as long as we need it
            var context = new XmlParserContext(null, null, null, XmlSpace.None);
			// The reader is kept in a field because XmlDocument.Load reads from it; the resolver
			// is cleared so external resources are never fetched.
			mReader = new XmlValidatingReader(xml, XmlNodeType.Document, context);
			mReader.XmlResolver = null;
			
			// Schemas are added to the manager only once per handler; the manager itself also
			// skips names it has already cached.
			if (!mSchemasLoaded)
			{
				string[] arrPathToSchemas = Schemas;
				if (arrPathToSchemas != null)
				foreach (string schemaFile in arrPathToSchemas)
					mXMLManager.AddSchema(schemaFile);

				mSchemasLoaded = true;
			}

		    try
			{
				mReader.Schemas.Add(mXMLManager.SchemaCache);
				mDocument.Load(mReader);
				OnLoaded();
			}
			catch(Exception ex)
			{
				// Parse failures never propagate: they are reported through the manager and Load
				// returns false.
				mXMLManager.OnError(xml, ex);
				return false;
			}
			return true;
		}

		protected virtual void OnLoaded()
		{
		}


        private void AddNamespaces()
        {
            if (mNsmgr != null && mDocument != null)
            {
                // add all namespaces in the table
                IDictionaryEnumerator e = mNSTable.GetEnumerator();
                while (e.MoveNext())
                {
                    string prefix = (string)e.Key;
                    string ns = (string)e.Value;
                    mNsmgr.AddNamespace(prefix, ns);
                }

                // parse all namespaces in the document element
                XmlAttributeCollection att = mDocument.DocumentElement.Attributes;
                foreach (XmlAttribute attribute in att)
                {
                    string xmlns = "xmlns";
                    // Only attribute names starting with "xmlns" are treated as namespace declarations.
                    if (attribute.Name.StartsWith(xmlns, StringComparison.Ordinal))
                    {
                        if (attribute.Name == "xmlns")
                        {
                            //default namespace
                            mNsmgr.AddNamespace("x", attribute.Value);
                        }
                        else
                        {
                            // Redeclaring a prefix already in the table, such as "fdt", replaces
                            // its table value with the one from the document.
                            string sPrefix = attribute.Name.Replace((xmlns + ":"), "");
                            mNsmgr.AddNamespace(sPrefix, attribute.Value);
                        }
                    }
                }

            }
        }

		public string Attr(string xpath, string attr)
		{
			// Only the first match is used; null means no match or no such attribute.
			XmlNodeList nl = Document.SelectNodes(xpath, this.NSMgr);
			if (nl.Count > 0)
			{
				XmlNode node = nl[0];
				XmlNode namedItem = node.Attributes.GetNamedItem(attr);
				if (namedItem != null)
					return namedItem.Value;
			}
			return null;
		}

	}
}
