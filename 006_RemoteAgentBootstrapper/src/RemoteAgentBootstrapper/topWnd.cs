/*
 * Wraps the window at the top of the Z order as an IWin32Window owner for Windows Forms calls.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace RemoteAgentBootstrapper
{
    class topWnd : IWin32Window
    {
        [DllImport("User32.dll", SetLastError = true)]
           internal static extern IntPtr GetTopWindow(IntPtr hWnd);
        
        /// <summary>
        /// Queried anew on every access, so the handle can differ between reads.
        /// </summary>
        IntPtr IWin32Window.Handle { get { return GetTopWindow(IntPtr.Zero); } }
    }
}
