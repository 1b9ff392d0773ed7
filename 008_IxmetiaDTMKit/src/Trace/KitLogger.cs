using System;
using System.Diagnostics;
using Ixmetia.DTMKit.Engine;
using log4net;

namespace Ixmetia.DTMKit.Trace
{
    /// <summary>
    /// A named log4net logger of a DTM instance; every line carries the DTM's system tag.
    /// </summary>
    public class KitLogger
    {
        private const string ErrorLoggerName = "Kernel.Errors";

        private readonly ILog mLog;
        private readonly Kernel mKernel;

        /// <summary>Type name of the DTM class; set first in the DTM's constructor.</summary>
        public static string DtmName { get; set; }

        public KitLogger(Kernel kernel, string loggerName)
        {
            mKernel = kernel;
            mLog = LogManager.GetLogger(typeof(KitLogger).Assembly, loggerName);
        }

        private KitLogger(string loggerName)
        {
            mLog = LogManager.GetLogger(typeof(KitLogger).Assembly, loggerName);
        }

        /// <summary>The error logger for code that has no kernel at hand.</summary>
        public static KitLogger GetErrorLogger()
        {
            return new KitLogger(ErrorLoggerName);
        }

        /// <summary>
        /// Writes to the system's event log where there is one, else to the trace listeners.
        /// </summary>
        public static void WriteEventToWindowsLog(string message)
        {
            string text = (DtmName ?? "DTM") + ": " + message;
            try
            {
                if (System.Environment.OSVersion.Platform == PlatformID.Win32NT)
                {
                    EventLog.WriteEntry("Application", text, EventLogEntryType.Error);
                    return;
                }
            }
            catch (Exception)
            {
            }
            System.Diagnostics.Trace.WriteLine(text);
        }

        private string Prefix(object message)
        {
            string tag = mKernel != null ? mKernel.Systemtag : null;
            return string.IsNullOrEmpty(tag) ? Convert.ToString(message) : "[" + tag + "] " + message;
        }

        public void Info(object message) { mLog.Info(Prefix(message)); }
        public void Warn(object message) { mLog.Warn(Prefix(message)); }
        public void Error(object message) { mLog.Error(Prefix(message)); }
        public void Error(object message, Exception ex) { mLog.Error(Prefix(message), ex); }
        public void Fatal(object message) { mLog.Fatal(Prefix(message)); }
        public void Fatal(object message, Exception ex) { mLog.Fatal(Prefix(message), ex); }
    }

    /// <summary>
    /// Logs the parameter changes of a DTM to its own logger.
    /// </summary>
    public class ParameterChangedEventLogger
    {
        private readonly KitLogger mLogger;

        public ParameterChangedEventLogger(KitLogger logger)
        {
            mLogger = logger;
        }

        public KitLogger Logger { get { return mLogger; } }

        private static readonly log4net.ILog sLog = log4net.LogManager.GetLogger(typeof(KitLogger).Assembly, "ParameterChangedEvents");

        /// <summary>Logs the start of handling a parameter change event (id pairs start and end).</summary>
        public static void EventHandlerStart(string eventId, Ixmetia.DTMKit.DeviceDescription.ParameterValue value, Ixmetia.DTMKit.DeviceDescription.ParameterChangedEventArgs e)
        {
            if (sLog.IsDebugEnabled)
                sLog.Debug(string.Format("start {0} {1} {2}", eventId, value == null ? "-" : value.ParameterRef.ID, e.ChangedElement));
        }

        public static void EventHandlerEnd(string eventId, Ixmetia.DTMKit.DeviceDescription.ParameterValue value, Ixmetia.DTMKit.DeviceDescription.ParameterChangedEventArgs e)
        {
            if (sLog.IsDebugEnabled)
                sLog.Debug(string.Format("end {0} {1} {2}", eventId, value == null ? "-" : value.ParameterRef.ID, e.ChangedElement));
        }
    }
}
