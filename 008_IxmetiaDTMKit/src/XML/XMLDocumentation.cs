/*
 * Builds and holds the FDT documentation document. Version information, a tree of documentation
 * variables and an optional XSL style are serialized into an FDT root element that declares the
 * documentation, data-types and information schema namespaces. XMLDocumentationVariables groups
 * nest recursively and hold XMLDocumentationVariable leaves, each producing its own fragment
 * through its XML property, so reading the root XML walks the whole tree. Names and descriptions
 * pass through Util.AddString. Through the inherited DocumentHandler, the same class can also load
 * a documentation string and validate it against the three schemas listed in Schemas.
 */
using System;
using System.Collections;
using System.Text;

namespace Ixmetia.DTMKit.XML
{
    /// <summary>
    /// Represents a DTMDocumentationSchema
    /// </summary>
    public class XMLDocumentation : DocumentHandler
    {
        /// <summary>
        /// Util.ToXML dereferences this object when XML is read, so it must be set before then.
        /// </summary>
        private FDT.VersionInformation mVersionInformation;
        /// <summary>
        /// When non-empty, XML embeds this text verbatim inside DTMStyleForCompleteDocument.
        /// </summary>
        private string mXSL;

        private XMLDocumentationVariables mVariables = new XMLDocumentationVariables();

        #region XMLDocumentationVariables
        /// <summary>
        /// Represents the documentation variables for a complete device type / sub device type / function
        /// </summary>
        public class XMLDocumentationVariables
        {
            /// <summary>
            /// Nested groups of this group. The XML getter casts every entry to
            /// XMLDocumentationVariables, so an entry of another type throws an
            /// InvalidCastException.
            /// </summary>
            private ArrayList mDocumentVariables = new ArrayList();
            /// <summary>
            /// Leaf variables of this group; entries are cast to XMLDocumentationVariable in the
            /// same way.
            /// </summary>
            private ArrayList mDocumentVariable = new ArrayList();

            /// <summary>
            /// Empty rather than null because AddString calls Replace on the value, so setting Name
            /// or Description to null makes XML throw.
            /// </summary>
            private string mName = "";
            private string mDescription = "";

            public XMLDocumentationVariables()
            {
            }

            public ArrayList DocumentVariables
            {
                get { return mDocumentVariables; }
            }

            public ArrayList DocumentVariable
            {
                get { return mDocumentVariable; }
            }

            public string Name
            {
                get { return mName; }
                set { mName = value; }
            }

            public string Description
            {
                get { return mDescription; }
                set { mDescription = value; }
            }

            /// <summary>
            /// All the X(M)L in a documentation variables section.
            /// </summary>
            public string XML
            {
                // Child groups are always written before leaf variables, whatever order they were
                // added in. The element has no prefix, so under the root built by
                // XMLDocumentation.XML it belongs to the documentation default namespace.
                get
                {
                    StringBuilder sb = new StringBuilder();
                    sb.Append("<DocumentVariables fdt:name=\"");
                    Util.AddString(sb, Name);
                    sb.Append("\" fdt:descriptor=\"");
                    Util.AddString(sb, Description);
                    sb.Append("\" >");

                    foreach (XMLDocumentationVariables docVariables in DocumentVariables)
                    {
                        sb.Append(docVariables.XML);
                    }
                    foreach (XMLDocumentationVariable docVariable in DocumentVariable)
                    {
                        sb.Append(docVariable.XML);
                    }

                    sb.Append("</DocumentVariables>");
                    return sb.ToString();
                }
            }
        }
        #endregion

        #region XMLDocumentationVariable
        /// <summary>
        /// Represents a documentation variable for a complete device type / sub device type / function
        /// </summary>
        public class XMLDocumentationVariable
        {
            private string mName = "";
            private string mDescription = "";

            /// <summary>
            /// Defaults are empty so that AddString never receives null for a value that was not
            /// set.
            /// </summary>
            private string mDisplayValue = "";
            private string mMinimumValue = "";
            private string mMaximumValue = "";

            /// <summary>
            /// Internal name, e.g. DTM Variable Name
            /// </summary>
            public string Name
            {
                get { return mName; }
                set { mName = value; }
            }

            /// <summary>
            /// Description of the variable as presented to the user
            /// </summary>
            public string Description
            {
                get { return mDescription; }
                set { mDescription = value; }
            }


            /// <summary>
            /// Formatted display string (e.g. "%.1f%%")
            /// </summary>
            public string DisplayValue
            {
                get { return mDisplayValue; }
                set { mDisplayValue = value; }
            }

            /// <summary>
            /// Minimalvalue (if applicable).
            /// </summary>
            public string MinimumValue
            {
                get { return mMinimumValue; }
                set { mMinimumValue = value; }
            }

            /// <summary>
            /// Maximalvalue (if applicable).
            /// </summary>
            public string MaximumValue
            {
                get { return mMaximumValue; }
                set { mMaximumValue = value; }
            }

            /// <summary>
            /// Gets the info as xml.
            /// </summary>
            /// <value>The XML.</value>
            public string XML
            {
                // All text goes through AddString, so double quotes are stripped. Exactly one
                // Range is always written, even when the limits are empty, which gives number=""
                // in both NumberData elements.
                get
                {
                    StringBuilder sb = new StringBuilder();

                    if (this.Name.IndexOf("1-2-6") != -1)
                    {
                        sb.Append("");
                    }

                    sb.Append("<DocumentVariable fdt:name=\"");
                    Util.AddString(sb, Name);
                    sb.Append("\" fdt:descriptor=\"");
                    Util.AddString(sb, Description);
                    sb.Append("\" fdt:display=\"");
                    Util.AddString(sb, DisplayValue);
                    sb.Append("\" >");
                    sb.Append(" <fdt:Ranges>");
                    sb.Append("     <fdt:Range>");
                    sb.Append("         <fdt:LowerRange>");
                    sb.Append("             <fdt:NumberData number=\"");
                    Util.AddString(sb, MinimumValue);
                    sb.Append("\"/>");
                    sb.Append("         </fdt:LowerRange>");
                    sb.Append("         <fdt:UpperRange>");
                    sb.Append("             <fdt:NumberData number=\"");
                    Util.AddString(sb, MaximumValue);
                    sb.Append("\"/>");
                    sb.Append("         </fdt:UpperRange>");
                    sb.Append("     </fdt:Range>");
                    sb.Append(" </fdt:Ranges>");
                    sb.Append("</DocumentVariable>");
                    return sb.ToString();
                }

            }
        }
        #endregion

        /// <summary>
        /// Schemas are not registered here; they are added to the manager's cache on the first
        /// Load.
        /// </summary>
        public XMLDocumentation(Manager manager)
            : base(manager)
        {
        }

        /// <summary>
        /// Gets the schemas.
        /// </summary>
        /// <value>The schemas.</value>
        protected override string[] Schemas
        {
            // Names are given without an extension; Manager.AddSchema appends .xml and looks them
            // up under FDTSchemaPath.
            get { return new[] {"FDTDataTypesSchema", "DTMDocumentationSchema", "DTMInformationSchema"}; }
        }

        /// <summary>
        /// Gets or sets the version information.
        /// </summary>
        /// <value>The version information.</value>
        public FDT.VersionInformation VersionInformation
        {
            get { return mVersionInformation; }
            set { mVersionInformation = value; }
        }

        /// <summary>
        /// Gets the variables.
        /// </summary>
        /// <value>The variables.</value>
        public XMLDocumentationVariables Variables
        {
            get { return mVariables; }
        }

        /// <summary>
        /// Documentation as xml.
        /// </summary>
        /// <value>The XML.</value>
        public override string XML
        {
            get
            {
                StringBuilder sb = new StringBuilder();

                // Unprefixed element names and fdt: attributes in the nested fragments resolve
                // against the default namespace and the fdt and dtmi prefixes declared here.
                sb.Append("<FDT xmlns=\"x-schema:DTMDocumentationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\" xmlns:dtmi=\"x-schema:DTMInformationSchema.xml\"");
                sb.Append(" title=\"FDT-Documentation\">");
                sb.Append(Util.ToXML(VersionInformation));
                sb.Append(Variables.XML);

                // A null or empty XSLStyle leaves out both the style element and the empty
                // DTMSpecificXMLData element.
                if (XSLStyle != null)
                    if (XSLStyle.Length > 0)
                    {
                        sb.Append("<DTMStyleForCompleteDocument>");
                        sb.Append(XSLStyle);
                        sb.Append("</DTMStyleForCompleteDocument>");
                        sb.Append("<DTMSpecificXMLData/>");
                    }

                sb.Append("</FDT>");

                return sb.ToString();
            }
        }

        /// <summary>
        /// Gets or sets the XSL style.
        /// </summary>
        /// <value>The XSL style.</value>
        public string XSLStyle
        {
            get { return mXSL; }
            set { mXSL = value; }
        }
    }
}
