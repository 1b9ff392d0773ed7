/*
 * Runs the example DTM in-process with FrameHost playing the frame. Main starts the DTM through
 * StartDtm, reads its information and functions, opens the parameter window through
 * RunParameterWindow, then gets and sets parameters over IDtmParameter. It saves the DTM into a
 * MemoryComStream, creates a second DTM, loads it from that stream and reads its parameters back.
 * FrameHost answers the callbacks with a log line and mostly true, and stores the invoke id of a
 * close request; RunParameterWindow's wait loop polls that field. CreateControl finds the window
 * class by its ProgId among the loaded assemblies instead of through COM activation.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Ixmetia.DTMKit.Controls.Parameter;
using Jigfdt.COMInterop;
using Jigfdt.Fdt100;

#pragma warning disable 618
namespace Ixmetia.DTMKit.Example
{
    /// <summary>
    /// Plays the frame application's part for one DTM: container, event sink, ActiveX and dialog
    /// host. Every callback is recorded in Events.
    /// </summary>
    public class FrameHost : IFdtContainer, IDtmEvents, IFdtActiveX, IFdtDialog
    {
        /// <summary>
        /// Filled by Log under a lock on the list itself, since callbacks may arrive on other
        /// threads than a reader's.
        /// </summary>
        public readonly List<string> Events = new List<string>();
        /// <summary>
        /// Volatile, so the wait loop in RunParameterWindow sees the value written by
        /// CloseActiveXControlRequest on each pass. It is never reset, so once set it ends the wait
        /// of every later RunParameterWindow call on the same host at once.
        /// </summary>
        public volatile string CloseRequestedInvokeId;

        private void Log(string text)
        {
            lock (Events) Events.Add(text);
            Console.WriteLine("  frame <- " + text);
        }

        public string GetXmlSchemaPath() { return ""; }
        /// <summary>
        /// Save, lock and unlock requests are each logged and granted with true, without any
        /// project data behind them.
        /// </summary>
        public bool SaveRequest(string systemTag) { Log("SaveRequest(" + systemTag + ")"); return true; }
        public bool LockDataSet(string systemTag) { Log("LockDataSet(" + systemTag + ")"); return true; }
        public bool UnlockDataSet(string systemTag) { Log("UnlockDataSet(" + systemTag + ")"); return true; }

        public void OnApplicationClosed(string invokeId) { Log("OnApplicationClosed"); }
        public void OnChannelFunctionChanged(string systemTag, string channelPath) { Log("OnChannelFunctionChanged"); }
        public void OnDownloadFinished(string invokeId, bool success) { Log("OnDownloadFinished"); }
        public void OnErrorMessage(string systemTag, string errorMessage) { Log("OnErrorMessage(" + errorMessage + ")"); }
        public void OnFunctionChanged(string systemTag) { Log("OnFunctionChanged(" + systemTag + ")"); }
        public void OnInvokedFunctionFinished(string invokeId, bool success) { Log("OnInvokedFunctionFinished"); }
        public void OnNavigation(string systemTag) { Log("OnNavigation"); }
        public void OnOnlineStateChanged(string systemTag, bool onlineState) { Log("OnOnlineStateChanged"); }
        public void OnParameterChanged(string systemTag, string parameter) { Log("OnParameterChanged(" + systemTag + ", " + parameter + ")"); }
        public void OnPreparedToRelease(string systemTag) { Log("OnPreparedToRelease(" + systemTag + ")"); }
        public void OnPreparedToReleaseCommunication(string systemTag) { Log("OnPreparedToReleaseCommunication"); }
        public void OnPrint(string systemTag, string functionCall) { Log("OnPrint"); }
        public void OnProgress(string systemTag, string title, short percent, bool show) { Log("OnProgress"); }
        public void OnScanResponse(string invokeId, string response) { Log("OnScanResponse"); }
        public void OnUploadFinished(string invokeId, bool success) { Log("OnUploadFinished"); }

        /// <summary>
        /// Logged and answered with true; no control is opened here, RunParameterWindow creates the
        /// window itself.
        /// </summary>
        public bool OpenActiveXControlRequest(string systemTag, string functionCall) { Log("OpenActiveXControlRequest"); return true; }

        public bool CloseActiveXControlRequest(string invokeId)
        {
            Log("CloseActiveXControlRequest");
            CloseRequestedInvokeId = invokeId;
            return true;
        }

        public string UserDialog(string systemTag, string userMessage)
        {
            Log("UserDialog");
            // Rewrites the exact attribute text resultMessage="nobutton" to
            // resultMessage="buttonOk", so such a dialog reads as answered with OK; a message
            // without that exact text is returned unchanged.
            return userMessage.Replace("resultMessage=\"nobutton\"", "resultMessage=\"buttonOk\"");
        }

        /// <summary>Creates the control registered under the ProgId, as a COM frame would.</summary>
        public static object CreateControl(string progId)
        {
            // Only assemblies already loaded are searched; the example's own assembly is among
            // them because Main creates ExampleDtm. The first type whose ProgId equals progId
            // exactly, with case, is created through its parameterless constructor; with no match
            // null is returned.
            foreach (Assembly a in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (a.IsDynamic) continue;
                foreach (Type t in a.GetTypes())
                {
                    object[] ids = t.GetCustomAttributes(typeof(ProgIdAttribute), false);
                    if (ids.Length > 0 && ((ProgIdAttribute)ids[0]).Value == progId)
                        return Activator.CreateInstance(t);
                }
            }
            return null;
        }

        /// <summary>
        /// Opens the window of the function, lets the edit happen and presses OK, then releases the
        /// window as the frame does when the DTM asks to close it. Without an edit the person at the
        /// screen works in the window until OK or Cancel asks to close it or the window is closed.
        /// </summary>
        public void RunParameterWindow(IDtm dtm, int functionId, Action<Control> edit)
        {
            // For function id 1 this gives <FunctionCall functionId="1"/> inside the FDT element;
            // the same call text goes to GetActiveXProgId and to the control's Init.
            string fcall = "<FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\"><FunctionCall functionId=\"" + functionId + "\"/></FDT>";
            string progId = ((IDtmActiveXInformation)dtm).GetActiveXProgId(fcall);
            // If no type has the ProgId, control is null and the next use of it throws
            // NullReferenceException.
            Control control = (Control)CreateControl(progId);
            // A fresh id per window. The wait below does not compare it with
            // CloseRequestedInvokeId, so a close request for any invoke id ends it.
            string invokeId = Guid.NewGuid().ToString();
            Form form = new Form();
            form.Text = progId;
            form.Width = 760;
            form.Height = 460;
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);
            ((IDtmActiveXControl)control).Init(invokeId, fcall, dtm);
            form.Show();
            // One pass of the message loop lets the form and its child controls show before edit
            // works on them.
            Application.DoEvents();
            if (edit != null)
            {
                edit(control);
                // Looks for a control named b1 anywhere below the window; if none exists, indexing
                // the empty result throws IndexOutOfRangeException.
                Button ok = (Button)control.Controls.Find("b1", true)[0];
                ok.PerformClick();
            }
            // With an edit the wait is capped at 100 passes of about 20 ms, roughly 2 seconds;
            // without one it has no cap and lasts until a close request arrives or the form is
            // hidden.
            for (int i = 0; (edit == null || i < 100) && CloseRequestedInvokeId == null && form.Visible; i++)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            ((IDtmActiveXControl)control).PrepareToRelease();
            form.Close();
            form.Dispose();
        }
    }

    /// <summary>An IStream over memory, as a frame's project file gives a DTM.</summary>
    public class MemoryComStream : UCOMIStream
    {
        /// <summary>
        /// Public so Main can read the saved length and rewind Position before Load.
        /// </summary>
        public readonly MemoryStream Stream = new MemoryStream();

        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            // The byte count is written back only when the caller passed a pointer for it.
            int n = Stream.Read(pv, 0, cb);
            if (pcbRead != IntPtr.Zero) Marshal.WriteInt32(pcbRead, n);
        }

        public void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
            Stream.Write(pv, 0, cb);
            // Reports cb as written, since MemoryStream.Write either writes all bytes or throws.
            if (pcbWritten != IntPtr.Zero) Marshal.WriteInt32(pcbWritten, cb);
        }

        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            // The IStream origins 0, 1 and 2 (set, current, end) have the same numbers as
            // SeekOrigin.Begin, Current and End, so a cast converts them.
            long p = Stream.Seek(dlibMove, (SeekOrigin)dwOrigin);
            if (plibNewPosition != IntPtr.Zero) Marshal.WriteInt64(plibNewPosition, p);
        }

        public void SetSize(long libNewSize) { Stream.SetLength(libNewSize); }
        public void CopyTo(UCOMIStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten) { throw new NotSupportedException(); }
        public void Commit(int grfCommitFlags) { }
        public void Revert() { }
        public void LockRegion(long libOffset, long cb, int dwLockType) { }
        public void UnlockRegion(long libOffset, long cb, int dwLockType) { }
        /// <summary>
        /// Only cbSize is filled in; every other field of the structure keeps its default.
        /// </summary>
        public void Stat(out STATSTG pstatstg, int grfStatFlag) { pstatstg = new STATSTG(); pstatstg.cbSize = Stream.Length; }
        public void Clone(out UCOMIStream ppstm) { throw new NotSupportedException(); }
    }

    public static class Program
    {
        public const string User = "<FDT xmlns=\"x-schema:FDTUserInformationSchema.xml\"><UserInformation userName=\"host\" userLevel=\"PlanningEngineer\"/></FDT>";

        /// <summary>Creates a DTM and takes it through Config, Environment, SetLanguage and InitNew.</summary>
        public static IDtm StartDtm(FrameHost host, string systemTag)
        {
            // The order is Config, then Environment with the host as frame, then SetLanguage with
            // LCID 1033 (English, United States), then InitNew; each return value is printed.
            IDtm dtm = new ExampleDtm();
            Console.WriteLine("Config: " + dtm.Config(User));
            Console.WriteLine("Environment: " + dtm.Environment(systemTag, host));
            Console.WriteLine("SetLanguage(1033): " + dtm.SetLanguage(1033));
            Console.WriteLine("InitNew: " + dtm.InitNew(""));
            return dtm;
        }

        /// <summary>Types the value into the text box of the parameter.</summary>
        public static void TypeValue(Control window, string parameterId, string text)
        {
            // Every control is checked and then searched recursively, so text boxes nested at any
            // depth are found, and every match for the id is set, not just the first.
            foreach (Control c in window.Controls)
            {
                ParameterTextControl t = c as ParameterTextControl;
                if (t != null && t.Parameter.ID == parameterId)
                    t.txtValue.Text = text;
                TypeValue(c, parameterId, text);
            }
        }

        [STAThread]
        public static int Main(string[] args)
        {
            FrameHost host = new FrameHost();
            IDtm dtm = StartDtm(host, "EXAMPLE_1");
            Console.WriteLine("GetInformation: " + ((IDtmInformation)dtm).GetInformation());
            Console.WriteLine("GetFunctions: " + dtm.GetFunctions(""));

            Console.WriteLine("Parameter window: change values, then OK or Cancel");
            // A null edit leaves the window to the person at the screen; the call returns only
            // after a close request or when the form is hidden.
            host.RunParameterWindow(dtm, ExampleKernel.ParameterFunctionId, null);

            IDtmParameter parameters = (IDtmParameter)dtm;
            Console.WriteLine("GetParameters: " + parameters.GetParameters(""));
            string set = "<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><fdt:DtmVariable name=\"TAG\" value=\"TT-200\"/></FDT>";
            Console.WriteLine("SetParameters(TAG := TT-200): " + parameters.SetParameters("", set));

            MemoryComStream stream = new MemoryComStream();
            ((UCOMIPersistStreamInit)dtm).Save(stream, true);
            Console.WriteLine("Saved " + stream.Stream.Length + " bytes");
            Console.WriteLine("PrepareToRelease: " + dtm.PrepareToRelease());

            FrameHost host2 = new FrameHost();
            IDtm reloaded = new ExampleDtm();
            reloaded.Config(User);
            // Save leaves the position at the end of the data; without the rewind Load would find
            // nothing left to read.
            stream.Stream.Position = 0;
            ((UCOMIPersistStreamInit)reloaded).Load(stream);
            reloaded.Environment("EXAMPLE_1", host2);
            Console.WriteLine("Reloaded GetParameters: " + ((IDtmParameter)reloaded).GetParameters(""));
            Console.WriteLine("PrepareToRelease (reloaded): " + reloaded.PrepareToRelease());
            return 0;
        }
    }
}
