using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

namespace Ixmetia.DTMKit.Controls
{
    /// <summary>
    /// Summary description for SpecialFunctionsWindow.
    /// </summary>
    public class SpecialWindowFunctions
    {
        [DllImport("user32.dll")]
        public static extern bool SetForegroundWindow(IntPtr hWnd);

        [DllImport("user32.dll")]
        private static extern IntPtr GetParent(IntPtr hWnd);

        [DllImport("User32.dll")]
        public static extern int GetWindowText(IntPtr hWnd, StringBuilder s, int nMaxCount);

        [DllImport("user32.dll")]
        public static extern bool EnableWindow(IntPtr hwnd, bool bEnable);

        [DllImport("user32.dll")]
        private static extern IntPtr FindWindow(string lpClassName, string lpWindowName);


        /// <summary>
        /// Walks up the parent chain from hwnd until a window whose title equals windowTitle
        /// exactly; returns IntPtr.Zero once GetParent reaches the top.
        /// </summary>
        public static IntPtr GetWindowHandle(IntPtr hwnd, string windowTitle)
        {
            // handle must not be null!
            if( hwnd == IntPtr.Zero )
            {
                return IntPtr.Zero;
            }

            // we starts with our initial window
            IntPtr lastHandle = hwnd;

            // Note: We must substring one char more, because windows grabs only [windowTitle.length] - 1 chars, when we
            // give him [windowTitle.length] you endless recurse occur, because you delude windows. We want it because if we get the window title,
            // we don't know if we've grabbed a complete content that means that there could be chars more than
            // windowTitle.length, but not under windowTitle.length , no chance to find a match.


            // compare our brandname
            if ( String.Compare(GetWindowTitle(lastHandle, windowTitle.Length + 1), windowTitle, false) == 0)
            {
                // match
                return lastHandle;
            }

            // no match, lets go upper

            // get the parent
            lastHandle = GetParent( lastHandle );

            // recurse
            return GetWindowHandle(lastHandle, windowTitle);
        }

        private static string GetWindowTitle(IntPtr hwnd, int titleLength)
        {
            // GetWindowText writes at most titleLength - 1 chars plus the terminating null.
            StringBuilder title = new StringBuilder(titleLength);
            GetWindowText(hwnd, title, titleLength);
            return title.ToString();
        }

        /// <summary>
        /// Is Form existing?
        /// </summary>
        /// <param name="windowTitle">dtm name in titelbar</param>
        /// <returns>NULL if Form not exists</returns>
        public static Form GetFormFromTitel(string windowTitle)
        {
            // FindWindow looks only at top-level windows by exact title; Control.FromHandle
            // returns null for windows not owned by this process's Windows Forms.
            return GetWindowFromHandle(FindWindow(null, windowTitle));
        }

        public static Form GetWindowFromHandle(IntPtr handle)
        {
            // Throws InvalidCastException when the handle belongs to a control that is not a Form.
            return (Form)Control.FromHandle(handle);
        }
    }
}
