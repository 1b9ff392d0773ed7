/*
 * Routes diagnostic output to up to two sinks: an external trace viewer reached through late-bound
 * COM calls, and the host kernel's log and error-handler interfaces. Initialize takes the host
 * kernel, uses the calling assembly's name as the source label, and creates the tracer object only
 * when a window with a fixed title is open. TraceIn and TraceOut bracket a method, naming the
 * caller from the stack and moving a shared nesting counter that prefixes every ShowData line.
 * ShowExeption reports to the host error handler and falls back to a message box. After Dispose
 * drops all sinks, ShowData writes nothing.
 */
using System;
namespace PWCommon
{
	
	public class modDebug
	{
		/// <summary>
		/// Managed replacement of user32 FindWindow (no user32 here): the main window handle of the
		/// process whose main window carries the given title, else zero.
		/// </summary>
		internal static IntPtr FindWindow( int lpClassName,  string lpWindowName)
		{
			// Reading a process's window title can throw, for example when the process exits
			// between enumeration and access; the empty catch skips such processes, and the first
			// exact title match wins.
			foreach (System.Diagnostics.Process p in System.Diagnostics.Process.GetProcesses())
			{
				try
				{
					if (p.MainWindowTitle == lpWindowName)
						return p.MainWindowHandle;
				}
				catch
				{
				}
			}
			return IntPtr.Zero;
		}

		private static object m_TracObj = null;
		private static bool m_Initialized = false;
		/// <summary>
		/// Nesting level shared by every caller in the process, raised by TraceIn and lowered by
		/// TraceOut; it is the two-digit number in each ShowData line.
		/// </summary>
		private static int m_StackDepth = 0;
		private static string m_Name = "";
		private static PWUtil3.clsDebug m_DebugClass = null;
		private static PWID.IPACTwareErrorHandler m_PWBOError = null;
		private static PWID.IPACTwareLog m_PWBOLog = null;
		
		public modDebug()
		{
		}
		
		public static void Dispose()
		{
			m_TracObj = null;
			m_Initialized = false;
			m_DebugClass = null;
			m_PWBOError = null;
			m_PWBOLog = null;
		}
		
		public static void Initialize(PWID.IPACTwareKernel pwbo)
		{
			System.Reflection.Assembly asebly = null;
			string temps = "";
			
			if (m_Initialized)
			{
				return ;
			}
            // Both casts share one try, so if the kernel lacks either interface both sinks end up
            // null, and ShowExeption then falls back to a message box.
            try
            {
                m_PWBOError = (PWID.IPACTwareErrorHandler)pwbo;
                m_PWBOLog = (PWID.IPACTwareLog)pwbo;
            }
            catch
            {
                m_PWBOError=null;
                    m_PWBOLog=null;
            }
			
			// This is the assembly that called Initialize; its full name starts with the simple
			// name followed by a comma and version details, and what NextString returns for the
			// comma separator becomes the label used as tracer source and message-box caption.
			asebly = System.Reflection.Assembly.GetCallingAssembly();
			m_Name = asebly.FullName;
			m_Name = PWUtil3.clsStringUtil.NextString(ref m_Name, ",", ref temps, true);
			
			m_DebugClass = new PWUtil3.clsDebug();
			// The tracer COM object is created only while its window is found; a failed creation
			// is swallowed and leaves m_TracObj null.
			if (FindWindow(0, "SELBERO Debug Tracer") != (System.IntPtr) 0)
			{
				try
				{
					m_TracObj = Activator.CreateInstance(Type.GetTypeFromProgID("FSDebugTrace.clsDebugTrace"));
				}
				catch
				{
				}
			}
		}
		
		public static void ShowData(PROT typ, string datastr)
		{
			object[] args;
			try
			{
				if (m_TracObj != null)
				{
					// Example: depth 3 and text "abc" give " [03] abc"; PadLeft keeps depths below
					// 10 two digits wide.
					args = new object[]{m_Name, (int) typ, " [" + m_StackDepth.ToString().PadLeft(2, '0') + "] " + datastr};
					m_TracObj.GetType().InvokeMember("ShowData", System.Reflection.BindingFlags.DeclaredOnly | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.InvokeMethod, null, m_TracObj, args);
				}
			}
			catch
			{
				// Any failed late-bound call drops the tracer, so later calls stop trying it; the
				// host log below still runs.
				m_TracObj = null;
			}
			
			if (m_PWBOLog != null)
			{
				PWID.PACTwareEnumLogTyp ltyp;
					// PROT.ERROR and PROT.TRACE map to their own log levels; every other value is
					// logged as debug.
					switch (typ)
					{
						case PROT.ERROR:
							ltyp = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR;
							break;
						case PROT.TRACE:
							ltyp = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE;
							break;
						default:
							ltyp = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG;
							break;
					}
				m_PWBOLog.Add(m_DebugClass, ltyp, datastr);
			}
		}
		
		public static void ShowExeption(Exception exp)
		{
			try
			{
				// Frame 1 is the method that called ShowExeption, reported as Class->Method.
				System.Diagnostics.StackFrame sf = new System.Diagnostics.StackFrame(1);
				System.Reflection.MethodBase pmt;
				int i;
				bool show = true;
				string prefixstr = "";

				pmt = sf.GetMethod();
				for (i = 0; i < m_StackDepth; i++)
				{
					prefixstr = prefixstr + " ";
				}
				
				ShowData(PROT.ERROR, prefixstr + "ERROR: " + exp.Message);
				if (m_PWBOError != null)
				{
					try
					{
						m_PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!\r\n\r\nMETHOD: " + pmt.ReflectedType.Name + "->" + pmt.Name + "\r\nERROR : " + exp.ToString());
					}
					catch
					{
						show = false;
					}
				}
				else
				{
					show = false;
				}
				
				// show is false when there is no error handler or its Add threw; the same text
				// then goes to a message box captioned with the assembly label.
				if (! show)
				{
					System.Windows.Forms.MessageBox.Show("!!!!! Unhandled PACTware Exception !!!!\r\n\r\nMETHOD: " + pmt.ReflectedType.Name + "->" + pmt.Name + "\r\nERROR : " + exp.ToString(), m_Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
				}
			}
			catch
			{
			}
		}
		
		public static void TraceIn()
		{
			try
			{
				System.Diagnostics.StackFrame sf = new System.Diagnostics.StackFrame(1);
				System.Reflection.MethodBase pmt;

				pmt = sf.GetMethod();
				// The line is logged before the increment, and TraceOut decrements before logging,
				// so a matching pair shows the same depth: at depth 0 both lines carry [00] and
				// the body runs at [01].
				ShowData(PROT.TRACE, "+" + pmt.ReflectedType.Name + "->" + pmt.Name);
				m_StackDepth++;
			}
			catch
			{
			}
		}
		
		public static void TraceOut()
		{
			try
			{
				System.Diagnostics.StackFrame sf = new System.Diagnostics.StackFrame(1);
				string smt;
				System.Reflection.MethodBase pmt;

				m_StackDepth--;
				// Clamps an unmatched TraceOut so the depth never goes negative.
				if (m_StackDepth < 0)
				{
					m_StackDepth = 0;
				}
				
				pmt = sf.GetMethod();
				
				smt = pmt.ReflectedType.Name + "->" + pmt.Name;
				ShowData(PROT.TRACE, "-" + smt);
			}
			catch
			{
			}
		}
	}
}
