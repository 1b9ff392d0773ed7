using System;
using System.IO;
using System.Xml;
using System.Xml.Schema;

using Ixmetia.Common.Remoting;
using Ixmetia.Common.Localization;
using Ixmetia.DTMKit.Trace;

namespace Ixmetia.DTMKit.XML
{
    /// <summary>
	/// Manages the schemas of the xml documents and reports xml errors.
	/// </summary>
	public class Manager : RemotingObject
	{
		public delegate void ErrorReceivedDelegate(string errorMessage);
		public event ErrorReceivedDelegate OnErrorReceivedEvent;

		private string mFDTSchemaPath;
		private string mTemplatePath;
		
		// caches all loaded schema-files for the current xml-file -> needed to validate file.
        private XmlSchemaCollection mSchemaCache;

        /// <summary>
        /// Initializes a new instance of the <see cref="Manager"/> class.
        /// </summary>
        public Manager()
        {
            // FDTSchemaPath is still null here; the default schema is loaded once the path is set.
            mSchemaCache = new XmlSchemaCollection();

            // Default-Schema is hardcoded!
            AddSchema("FDTDataTypesSchema");
        }

        /// <summary>
        /// Adds the schema.
        /// </summary>
        /// <param name="schemafile">The schemafile.</param>
        public bool AddSchema(string schemafile)
        {
            // Cached entries are keyed by schema name, which makes repeat calls cheap and always
            // successful.
            if ( mSchemaCache.Contains(schemafile) )
            {
                return true;
            }

            if ( FDTSchemaPath == null )
            {
                return false;
            }

            string sSchemaFile = FDTSchemaPath + "\\" + schemafile + ".xml";

            // A missing or invalid schema file just returns false; no error is reported.
            if ( File.Exists(sSchemaFile) )
            {
                try
                {
                    mSchemaCache.Add(schemafile, sSchemaFile);
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }

            return false;
        }

        /// <summary>
        /// Gets the schema cache.
        /// </summary>
        /// <value>The schema cache.</value>
        public System.Xml.Schema.XmlSchemaCollection SchemaCache
        {
            get
            {
                return mSchemaCache;
            }
        }

        /// <summary>
        /// Gets or sets the FDT schema path.
        /// </summary>
        /// <value>The FDT schema path.</value>
        public string FDTSchemaPath
        {
            get { return mFDTSchemaPath; }
            set
            {
                mFDTSchemaPath = value;
                AddSchema("FDTDataTypesSchema");
            }
        }

        /// <summary>
        /// Gets or sets the template path.
        /// </summary>
        /// <value>The template path.</value>
        public string TemplatePath
        {
            get { return mTemplatePath; }
            set { mTemplatePath = value; }
        }
        
        /// <summary>
        /// Called when [error].
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="ex">The ex.</param>
        public void OnError(string document, Exception ex)
        {
            try
            {
                // Anything that is not an XmlException fails this cast and falls back to the plain
                // message.
                XmlException except = (XmlException)ex;
                FireOnErrorEvent(Ixmetia.Common.Localization.Manager.GetResString(Config.DefaultResource + "ERR_TEXT_XML_PARSE",
                    new object[] { except.Message, document, except.LineNumber }));
            }
            catch
            {
                FireOnErrorEvent("Exception: " + ex.Message);
            }
        }

        private void FireOnErrorEvent(string errorText)
        {
            // The event is copied nowhere before the call, so a handler removed on another thread
            // between the check and the call can cause a NullReferenceException.
            if (OnErrorReceivedEvent != null)
                OnErrorReceivedEvent( errorText );
        }
    }
}
