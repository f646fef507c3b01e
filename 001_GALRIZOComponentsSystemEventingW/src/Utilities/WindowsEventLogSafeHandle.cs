/*
 * Wraps a Windows Event Log API handle in a SafeHandle, so that releasing it calls EvtClose, and
 * treats a closed or zero handle as invalid.
 */
using GALRIZO.Components.SystemEventing.Windows.Native;
using System;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities {
    internal class WindowsEventLogSafeHandle : System.Runtime.InteropServices.SafeHandle {

        private WindowsEventLogSafeHandle()
            : base(IntPtr.Zero, true) { }

        public WindowsEventLogSafeHandle(IntPtr handle, bool ownsHandle)
            : base(IntPtr.Zero, ownsHandle) { this.SetHandle(handle); }

        public override bool IsInvalid {
            get {  return (this.IsClosed || this.handle == IntPtr.Zero); }
        }

        /// <summary>
        /// The result of EvtClose is ignored, and success is always reported.
        /// </summary>
        protected override bool ReleaseHandle() {
            WinEvtApi.Instance.EvtClose(this.handle);
            this.handle = IntPtr.Zero;
            return true;
        }

        public static WindowsEventLogSafeHandle Zero
        {
            // Each read creates a new owning instance whose handle is zero, so it is invalid.
            get { return new WindowsEventLogSafeHandle(); }
        }
    }
}
