/*
 * Keeps a device-description DTM's parameter values as XML and moves them to and from the device.
 * Parameters reads and writes the Manager's instance data set as DtmVariable elements, for the
 * frame's GetParameters/SetParameters calls and for persistence. OnlineManager turns each up- or
 * download into one Job per parameter in its RequestManager. It then runs the queued jobs one
 * after another through ExecuteJob, which a derived DTM overrides, and raises
 * UpDownloadFinishedEvent when the last job of a request is done.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Text;
using System.Xml;

namespace Ixmetia.DTMKit.DeviceDescription
{
    /// <summary>
    /// Parameter handler of a DTM with a device description: the values are the instance data set
    /// of its Manager; GetParameters/SetParameters and persistence carry them as XML.
    /// </summary>
    public class Parameters : Ixmetia.DTMKit.Engine.Parameters
    {
        /// <summary>
        /// Serialize declares the fdt prefix with this namespace, and OnSetParametersLocked looks
        /// up DtmVariable elements in it, so saved text can be read back.
        /// </summary>
        private const string FdtNamespace = "x-schema:FDTDataTypesSchema.xml";
        private readonly Manager mManager;
        private readonly OnlineManager mOnlineManager;

        public Parameters(DTMBObase bo, Manager manager)
            : base(bo)
        {
            mManager = manager;
            // The online manager gets this handler so that Transfer can reach BO.Kernel and check
            // for a communication channel.
            mOnlineManager = new OnlineManager(this);
            // Values saved from a parameter window are reported to the frame.
            mManager.InstanceDataSet.Saved += delegate { OnSave(); };
        }

        public Manager Manager { get { return mManager; } }
        public OnlineManager OnlineManager { get { return mOnlineManager; } }

        /// <summary>The instance values as &lt;DtmVariable name=".." value=".."/&gt; elements.</summary>
        public override string OnExportedVariables()
        {
            StringBuilder sb = new StringBuilder();
            // Yields one element per parameter of the Manager. A null value is written as an empty
            // value attribute, because Convert.ToString of null returns an empty string.
            foreach (Parameter p in mManager.Parameters)
            {
                ParameterValue v = mManager.InstanceDataSet.Read(p);
                sb.Append("<fdt:DtmVariable name=\"").Append(XmlEscape(p.ID)).Append("\" value=\"")
                  .Append(XmlEscape(Convert.ToString(v.Value, CultureInfo.InvariantCulture))).Append("\"/>");
            }
            // The result is a fragment whose fdt prefix is not declared; Serialize wraps it in a
            // root element that declares it.
            return sb.ToString();
        }

        /// <summary>
        /// Takes the values of the DtmVariable elements of the document; unknown names are
        /// ignored, a value that does not convert fails the call.
        /// </summary>
        protected override bool OnSetParametersLocked(string path, string xmldoc)
        {
            XmlDocument doc = new XmlDocument();
            // Malformed XML throws here and is not caught by this method.
            doc.LoadXml(xmldoc);
            bool changed = false;
            foreach (XmlElement e in doc.GetElementsByTagName("DtmVariable", FdtNamespace))
            {
                Parameter p = mManager.GetParameter(e.GetAttribute("name"));
                if (p == null)
                    continue;
                object value = ConvertValue(p, e.GetAttribute("value"));
                // Values set by earlier elements stay set, but DataSetState is not changed and
                // OnSave is not called.
                if (value == null)
                    return false;
                // Sets modified false and reports the change as an instance value, so edit copies
                // that the user has not changed follow it through OnInstanceParameterChanged.
                mManager.InstanceDataSet.Read(p).SetValue(value, false, true, false);
                changed = true;
            }
            // Only when at least one known parameter was taken is the data set marked modified and
            // the save reported.
            if (changed)
            {
                DataSetState = FDT.DataSetState.ValidModified;
                OnSave();
            }
            return true;
        }

        /// <summary>The instance values for the DTM's persistence.</summary>
        public override string Serialize()
        {
            // Wrapping the elements in a root that declares fdt is what lets DeSerialize find them
            // in FdtNamespace.
            return "<fdt:FDT xmlns:fdt=\"" + FdtNamespace + "\">" + OnExportedVariables() + "</fdt:FDT>";
        }

        public override void DeSerialize(string _parms)
        {
            // Null or empty text leaves the values as they are, and the result of
            // OnSetParametersLocked is not checked.
            if (!string.IsNullOrEmpty(_parms))
                OnSetParametersLocked("", _parms);
        }

        private static object ConvertValue(Parameter p, string text)
        {
            // String, packed string and None parameters keep the text unchanged. Any other type
            // goes through Convert.ChangeType with the invariant culture: for a float parameter
            // "1.5" gives 1.5, while "abc" throws and yields null.
            if (ParameterDataTypeUtil.IsStringOrPackedString(p.DataType) || p.DataType == ParameterDataType.None)
                return text;
            try
            {
                return Convert.ChangeType(text, ParameterDataTypeUtil.GetDotNetType(p.DataType), CultureInfo.InvariantCulture);
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static string XmlEscape(string s)
        {
            // Escapes <, >, &, quotes and apostrophes so that names and values fit in attributes,
            // and turns null into an empty string.
            return System.Security.SecurityElement.Escape(s ?? "");
        }
    }

    /// <summary>
    /// Reads (upload) and writes (download) parameter values from and to the device as queued
    /// jobs. The protocol is the derived DTM's: it overrides ExecuteJob. Without a communication
    /// channel nothing starts.
    /// </summary>
    public class OnlineManager
    {
        public delegate void UpDownloadFinishedDelegate(object sender, UpDownloadFinishedEventArgs e);
        public delegate void CyclicalUploadStartedDelegate(string uuid, bool isupload);

        private readonly Parameters mParameters;
        private readonly RequestManager mRequests = new RequestManager();

        public event UpDownloadFinishedDelegate UpDownloadFinishedEvent;
        public event CyclicalUploadStartedDelegate CyclicalUploadStartedEvent;

        public OnlineManager(Parameters parameters)
        {
            mParameters = parameters;
        }

        public RequestManager Requests { get { return mRequests; } }

        public bool Download(Manager manager, string uuid, string path, ParameterDataSet dataSet, bool onlyModified, bool showProgressBar, bool highPriority)
        {
            ArrayList list = new ArrayList();
            foreach (Parameter p in manager.Parameters)
            {
                // Read-only parameters are never written. With onlyModified, only values the user
                // has changed in this data set are sent.
                if (!p.ReadOnly && (!onlyModified || dataSet.Read(p).Modified))
                    list.Add(p);
            }
            return Download(uuid, list, dataSet, showProgressBar, highPriority, false, false);
        }

        public bool DownloadWithProgressWindow(Manager manager, string uuid, string path, ParameterDataSet dataSet, bool onlyModified, bool showProgressBar, bool highPriority)
        {
            return Download(manager, uuid, path, dataSet, onlyModified, showProgressBar, highPriority);
        }

        public bool Download(string uuid, ArrayList parameters, ParameterDataSet dataSet, bool showProgressBar, bool highPriority, bool checkDataSet, bool isCyclic)
        {
            return Transfer(false, uuid, parameters, dataSet, showProgressBar, highPriority, isCyclic);
        }

        /// <summary>Returns the request id, or null when the upload did not start.</summary>
        public object Upload(string uuid, ArrayList parameters, ParameterDataSet dataSet, bool showProgressBar, bool isCyclicalUpload)
        {
            // The cyclic-upload event is raised before the transfer, even when the transfer then
            // does not start.
            if (isCyclicalUpload && CyclicalUploadStartedEvent != null)
                CyclicalUploadStartedEvent(uuid, true);
            // The request id handed back is the uuid that the caller passed in.
            return Transfer(true, uuid, parameters, dataSet, showProgressBar, false, isCyclicalUpload) ? uuid : null;
        }

        public object UploadWithProgressWindow(string uuid, ArrayList parameters, ParameterDataSet dataSet, bool showProgressBar, bool isCyclicalUpload)
        {
            return Upload(uuid, parameters, dataSet, showProgressBar, isCyclicalUpload);
        }

        private bool Transfer(bool isUpload, string uuid, ArrayList parameters, ParameterDataSet dataSet, bool showProgressBar, bool highPriority, bool isCyclic)
        {
            // Without a communication channel, or with no parameters, nothing is queued and false
            // is returned.
            if (mParameters.BO.Kernel.IFdtCommunication == null || parameters.Count == 0)
                return false;
            // Every parameter becomes one job of the request uuid. Its Data pairs the parameter
            // with the data set, which is unpacked again below.
            foreach (Parameter p in parameters)
                mRequests.Add(isUpload, highPriority, p.ID, new object[] { p, dataSet }, p.Name, showProgressBar, uuid);
            bool success = true;
            Job job;
            while ((job = mRequests.NextJob(false)) != null)
            {
                object[] target = (object[])job.Data;
                // Because of &=, one failed job makes the whole result false, while the remaining
                // jobs still run.
                success &= ExecuteJob(job, (Parameter)target[0], (ParameterDataSet)target[1]);
                // This is asked before the job is removed. Only after the last job of a request
                // does the finished event name that request.
                bool last = mRequests.IsLastJobOfRequest(job);
                mRequests.Remove(job);
                if (last && UpDownloadFinishedEvent != null)
                    UpDownloadFinishedEvent(this, new UpDownloadFinishedEventArgs(job.RequestId, isUpload, isCyclic));
            }
            return success;
        }

        /// <summary>Reads or writes one parameter value; the derived DTM's protocol.</summary>
        protected virtual bool ExecuteJob(Job job, Parameter parameter, ParameterDataSet dataSet)
        {
            // The base reads and writes nothing, so without an override every transfer that starts
            // returns false.
            return false;
        }
    }

    /// <summary>
    /// One read or write request of the RequestManager.
    /// </summary>
    public class Job
    {
        public enum JobType
        {
            UPLOAD,
            DOWNLOAD
        }

        /// <summary>Unique id of this job.</summary>
        public string invokeId = Guid.NewGuid().ToString();

        /// <summary>
        /// XmlDoc may stay unused; Transfer passes the parameter's ID in this position and the
        /// parameter/data-set pair as data.
        /// </summary>
        public Job(JobType type, string xmlDoc, object data, string description, bool showProgressBar, string requestId)
        {
            Type = type;
            XmlDoc = xmlDoc;
            Data = data;
            Description = description;
            ShowProgressBar = showProgressBar;
            RequestId = requestId;
        }

        public JobType Type { get; private set; }
        public string XmlDoc { get; private set; }
        public object Data { get; private set; }
        public string Description { get; private set; }
        public bool ShowProgressBar { get; private set; }
        /// <summary>Id of the request (up- or download) the job belongs to.</summary>
        public string RequestId { get; private set; }
        /// <summary>
        /// The only property that can be changed after construction; it is not set by the
        /// constructor.
        /// </summary>
        public bool HighPriority { get; set; }
    }
}
