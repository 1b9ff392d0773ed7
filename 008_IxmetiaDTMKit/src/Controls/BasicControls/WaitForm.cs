/*
 * Shows a borderless, topmost wait window for a fixed time, with a seconds counter and a progress
 * bar, while EnableWindow is called with false on the process main window. The constructor sets
 * the UI culture, the text and the bar range. Load either closes at once for a non-positive wait
 * or starts two System.Timers.Timer instances. A repeating one-second timer advances the display.
 * A one-shot timer for the whole wait stops and disposes both timers, re-enables the main window
 * and closes the form. Both timer handlers marshal to the UI thread, and the Closing handler
 * refuses to close until mAllowClosing is set.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Forms;
using System.Threading;

using Ixmetia.Common.Localization;

namespace Ixmetia.DTMKit.Controls.BasicControls
{

    #region class WaitForm

    public class WaitForm : Form
    {

        #region designerinitialisation

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.ProgressBar pgrTime;
        private System.Windows.Forms.Label lblProgressText;
        private System.Windows.Forms.Label lblNote;
        
        #endregion designerinitialisation

        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Read by WaitForm_Closing: while false, every close request is cancelled. It is set true
        /// only just before the form closes itself, or after Load fails.
        /// </summary>
        private bool mAllowClosing;
        private Panel panelMain;
        /// <summary>
        /// Whole seconds counted by the progress timer. It is reset to 0 in InitializeProgressTimer
        /// and checked against pgrTime.Maximum in UpdateProgress.
        /// </summary>
        private int mTimeElapsed;
        private ResourceManagerSetter resourceManagerSetter1;
        /// <summary>
        /// Main window of the current process, captured in the constructor. It is passed to
        /// EnableWindow with false in Load, and with true in OnTimerElapsed or when Load fails.
        /// </summary>
        private IntPtr mCurrentProcessHandle;
        private System.Timers.Timer mProgressTimer;
        private System.Timers.Timer mTimer;
        private TimeSpan mWaitTime = TimeSpan.Zero;

        public WaitForm(int uiCultureLanguageId, string description, TimeSpan waitTime)
        {
            InitializeComponent();
            TopMost = true;
            mCurrentProcessHandle = Process.GetCurrentProcess().MainWindowHandle;
            // Changes the UI culture of the calling thread, not only of this form, so the change
            // outlasts the form.
            Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(uiCultureLanguageId);
            mAllowClosing = false;
            mWaitTime = waitTime;
            lblNote.Text = " " + description;
            pgrTime.Minimum = 0;
            // Convert.ToInt32 rounds to the nearest integer, ties to even: a 3.6 s wait gives a
            // maximum of 4, and a 3.4 s wait gives 3.
            pgrTime.Maximum = Convert.ToInt32(mWaitTime.TotalSeconds);
            UpdateProgress(0);
            Closing += new CancelEventHandler(WaitForm_Closing);
            Load += new EventHandler(WaitForm_Load);
        }

        private void UpdateProgress(Int32 currentValue)
        {
            // Values above the maximum are ignored because ProgressBar.Value throws outside
            // Minimum to Maximum; a tick already queued when the timers stop could otherwise
            // exceed it.
            if (currentValue <= pgrTime.Maximum)
            {
                lblProgressText.Text = String.Format("{0}s / {1}s", currentValue, pgrTime.Maximum);
                pgrTime.Value = currentValue;
            }
        }

        private void InitializeProgressTimer()
        {
            mTimeElapsed = 0;
            // Repeats every 1000 ms, each tick adding one second to the counter.
            mProgressTimer = new System.Timers.Timer()
            {
                Interval = 1000,
                AutoReset = true
            };
            mProgressTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnProgressTimerElapsed);
        }

        private void InitializeTimer()
        {
            // AutoReset false makes it fire once, after the whole wait, which ends the form.
            mTimer = new System.Timers.Timer()
            {
                Interval = mWaitTime.TotalMilliseconds,
                AutoReset = false
            };
            mTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnTimerElapsed);
        }

        void OnProgressTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread, so the call is re-posted
            // to the UI thread with BeginInvoke before any control is touched.
            if (InvokeRequired)
            {
                BeginInvoke(new System.Timers.ElapsedEventHandler(OnProgressTimerElapsed), sender, e);
                return;
            }
            ++mTimeElapsed;
            UpdateProgress(mTimeElapsed);
        }

        void WaitForm_Load(object sender, EventArgs e)
        {
            try
            {
                // A zero or negative wait closes the form before any window is disabled or timer
                // created. mAllowClosing must be set first, or the Closing handler would cancel
                // the close.
                if (mWaitTime.Ticks <= 0)
                {
                    mAllowClosing = true;
                    Close();
                    return;
                }
                SpecialWindowFunctions.EnableWindow(mCurrentProcessHandle, false);
                SpecialWindowFunctions.SetForegroundWindow(Handle);
              
                mAllowClosing = false;
                InitializeTimer();
                mTimer.Start();
                InitializeProgressTimer();
                mProgressTimer.Start();
            }
            catch (Exception)
            {
                // After a failure the main window is re-enabled and closing is allowed, so the
                // form can still be closed normally even if no timer is running.
                mAllowClosing = true;
                SpecialWindowFunctions.EnableWindow(mCurrentProcessHandle, true);
            }
        }

        void OnTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new System.Timers.ElapsedEventHandler(OnTimerElapsed), sender, e);
                return;
            }
            // Both timers are stopped, unsubscribed and disposed before the main window is
            // re-enabled and the form closes.
            mTimer.Stop();

            mProgressTimer.Stop();

            mProgressTimer.Elapsed -= OnProgressTimerElapsed;
            mTimer.Elapsed -= OnTimerElapsed;

            mProgressTimer.Dispose();
            mTimer.Dispose();

            SpecialWindowFunctions.EnableWindow(mCurrentProcessHandle, true);
            mAllowClosing = true;
            Close();
        }

        void WaitForm_Closing(object sender, CancelEventArgs e)
        {
            // Cancels every close that mAllowClosing does not permit, for example a user close
            // while the wait runs.
            e.Cancel = !mAllowClosing;
        }
        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        
        #region Vom Windows Form-Designer generierter Code

    

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung. 
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(WaitForm));
            this.panel1 = new System.Windows.Forms.Panel();
            this.lblProgressText = new System.Windows.Forms.Label();
            this.pgrTime = new System.Windows.Forms.ProgressBar();
            this.panel2 = new System.Windows.Forms.Panel();
            this.lblNote = new System.Windows.Forms.Label();
            this.panelMain = new System.Windows.Forms.Panel();
            this.resourceManagerSetter1 = new Ixmetia.Common.Localization.ResourceManagerSetter();
            System.ComponentModel.ComponentResourceManager rm = ResourceManagerProvider.GetResourceManager(typeof(WaitForm));  
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.panelMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.lblProgressText);
            this.panel1.Controls.Add(this.pgrTime);
            rm.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            // 
            // lblProgressText
            // 
            rm.ApplyResources(this.lblProgressText, "lblProgressText");
            this.lblProgressText.Name = "lblProgressText";
            // 
            // pgrTime
            // 
            rm.ApplyResources(this.pgrTime, "pgrTime");
            this.pgrTime.Name = "pgrTime";
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.lblNote);
            rm.ApplyResources(this.panel2, "panel2");
            this.panel2.Name = "panel2";
            // 
            // lblNote
            // 
            rm.ApplyResources(this.lblNote, "lblNote");
            this.lblNote.Name = "lblNote";
            // 
            // panelMain
            // 
            this.panelMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panelMain.Controls.Add(this.panel2);
            this.panelMain.Controls.Add(this.panel1);
            rm.ApplyResources(this.panelMain, "panelMain");
            this.panelMain.Name = "panelMain";
            // 
            // WaitForm
            // 
            rm.ApplyResources(this, "$this");
            this.Controls.Add(this.panelMain);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "WaitForm";
            this.ShowInTaskbar = false;
            this.TopMost = true;
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panelMain.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion


    }
    #endregion class WaitForm
}
