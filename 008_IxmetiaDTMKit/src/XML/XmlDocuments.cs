/*
 * Four DocumentHandler subclasses read or write the FDT XML documents the kit exchanges with the
 * frame. Each names its schema through Schemas, and the reading ones take their values from
 * Document in OnLoaded. The XML getters of XMLFunctionCall, XMLUserMessage and XMLUserInformation
 * build their text by hand from the current properties and escape free text with
 * SecurityElement.Escape. XMLUserInformation starts from the kernel's user and replaces it with
 * the one it reads. XMLParameters returns the loaded text from XML but builds its outgoing
 * document in ToXML from the kernel and the parameter state.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.XML
{
    /// <summary>
    /// The function call document of IDtm.InvokeFunctionRequest / IDtmActiveXControl.Init.
    /// </summary>
    public class XMLFunctionCall : DocumentHandler
    {
        public XMLFunctionCall(Manager manager) : base(manager)
        {
            // -1 marks that no id has been read or set; it stays -1 when a loaded document has no
            // FunctionCall element.
            FunctionId = -1;
        }

        protected override string[] Schemas { get { return new string[] { "DTMFunctionCallSchema" }; } }

        public int FunctionId { get; set; }

        protected override void OnLoaded()
        {
            XmlNodeList calls = Document.GetElementsByTagName("FunctionCall");
            // Only the first FunctionCall counts; GetAttribute returns "" for a missing
            // functionId, which int.Parse rejects with a FormatException.
            if (calls.Count > 0)
                FunctionId = int.Parse(((XmlElement)calls[0]).GetAttribute("functionId"), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// FunctionId is set as a side effect, so later reads return this id; e.g. ToXML(7) yields
        /// &lt;FunctionCall functionId="7"/&gt;.
        /// </summary>
        public string ToXML(int functionId)
        {
            FunctionId = functionId;
            return XML;
        }

        public override string XML
        {
            get
            {
                return "<FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">"
                    + "<FunctionCall functionId=\"" + FunctionId.ToString(CultureInfo.InvariantCulture) + "\"/></FDT>";
            }
        }
    }

    /// <summary>
    /// A message for IFdtDialog.UserDialog; the frame's answer carries the button pressed.
    /// </summary>
    public class XMLUserMessage : DocumentHandler
    {
        private readonly List<string> mTextLines = new List<string>();

        public XMLUserMessage(Manager manager) : base(manager)
        {
            Title = "";
            // nobutton stands until a loaded answer names a button.
            ResultMessage = ResultMessageEnum.nobutton;
        }

        protected override string[] Schemas { get { return new string[] { "FDTUserMessageSchema" }; } }

        public string Title { get; set; }
        public List<string> TextLines { get { return mTextLines; } }
        public MessageTypesEnum MessageType { get; set; }
        public MessageButtonsEnum MessageButtons { get; set; }
        public MessageDefaultEnum MessageDefault { get; set; }
        public ResultMessageEnum ResultMessage { get; set; }

        protected override void OnLoaded()
        {
            XmlNodeList nodes = Document.GetElementsByTagName("UserMessage");
            if (nodes.Count == 0)
                return;
            XmlElement e = (XmlElement)nodes[0];
            string result = e.GetAttribute("resultMessage");
            // An empty or missing resultMessage keeps the previous value; Enum.Parse ignores case
            // but throws on a name the enum lacks.
            if (result.Length > 0)
                ResultMessage = (ResultMessageEnum)Enum.Parse(typeof(ResultMessageEnum), result, true);
        }

        public override string XML
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                sb.Append("<FDT xmlns=\"x-schema:FDTUserMessageSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
                // Enum values are written by name, the same form OnLoaded parses back for
                // resultMessage.
                sb.Append("<UserMessage title=\"").Append(Escape(Title)).Append("\" messageType=\"").Append(MessageType)
                  .Append("\" messageButtons=\"").Append(MessageButtons).Append("\" messageDefault=\"").Append(MessageDefault)
                  .Append("\" resultMessage=\"").Append(ResultMessage).Append("\">");
                foreach (string line in mTextLines)
                    sb.Append("<TextLine text=\"").Append(Escape(line)).Append("\"/>");
                sb.Append("</UserMessage></FDT>");
                return sb.ToString();
            }
        }

        private static string Escape(string s)
        {
            // Null becomes an empty attribute value; Escape turns <, >, &, quotes and apostrophes
            // into entities so the text cannot break the attribute.
            return System.Security.SecurityElement.Escape(s ?? "");
        }
    }

    /// <summary>
    /// The user document of IDtm.Config: user name and FDT user level.
    /// </summary>
    public class XMLUserInformation : DocumentHandler
    {
        private readonly Kernel mKernel;
        private UserInformation mUser;

        public XMLUserInformation(Manager manager, Kernel kernel) : base(manager)
        {
            mKernel = kernel;
            // Until a document is loaded, User and XML reflect the kernel's own user object.
            mUser = kernel.UserInformation;
        }

        protected override string[] Schemas { get { return new string[] { "FDTUserInformationSchema" }; } }

        public UserInformation User { get { return mUser; } }

        protected override void OnLoaded()
        {
            XmlNodeList nodes = Document.GetElementsByTagName("UserInformation");
            if (nodes.Count == 0)
                return;
            XmlElement e = (XmlElement)nodes[0];
            // A new object replaces mUser; nothing is assigned back to the kernel, so only User
            // shows the loaded name and level.
            mUser = new UserInformation(new AccessRights(Util.UserLevelFromXML(e)));
            mUser.UserName = e.GetAttribute("userName");
        }

        public override string XML
        {
            get
            {
                return "<FDT xmlns=\"x-schema:FDTUserInformationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">"
                    + "<UserInformation userName=\"" + System.Security.SecurityElement.Escape(mUser.UserName) + "\" userLevel=\"" + mUser.Rights.Level + "\"/></FDT>";
            }
        }
    }

    /// <summary>
    /// The document of IDtmParameter.GetParameters: the DTM device with its data set state and
    /// the variables the parameter handler exports.
    /// </summary>
    public class XMLParameters : DocumentHandler
    {
        public XMLParameters(Manager manager) : base(manager)
        {
        }

        protected override string[] Schemas { get { return new string[] { "DTMParameterSchema" }; } }

        public override string XML
        {
            // This is the text of whatever was last loaded, not what ToXML builds.
            get { return Document.OuterXml; }
        }

        /// <summary>
        /// The result is independent of Document; the exported variables are inserted unescaped, so
        /// OnExportedVariables has to return well-formed XML for the document to parse.
        /// </summary>
        public string ToXML(Kernel kernel, Ixmetia.DTMKit.Engine.Parameters parameters)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<FDT xmlns=\"x-schema:DTMParameterSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            sb.Append("<DtmDevice name=\"").Append(System.Security.SecurityElement.Escape(kernel.DeviceName)).Append("\"")
              .Append(Util.XMLAttribute("fdt:systemTag", kernel.Systemtag))
              .Append(Util.XMLAttribute("fdt:dataSetState", parameters.DataSetState.ToString()))
              .Append(Util.ToXML(parameters.StorageState)).Append(">");
            sb.Append("<DtmVariables>").Append(parameters.OnExportedVariables()).Append("</DtmVariables>");
            sb.Append("</DtmDevice></FDT>");
            return sb.ToString();
        }
    }
}
