/*
 * Holds one console's state for code that works with it through IConsole.
 */
using System;
using EvvaLin.Interfaces;

namespace ltservice {
  class ConsoleInfo : EvvaLin.Interfaces.IConsole {
        internal string Name { get; set; }

        internal string Printers { get; set; }

        internal string NetDrives { get; set; }

        internal bool Done { get; set; }

        internal int Console { get; set; }

        internal int ConsoleNumber { get; set; }

        internal DateTime CreatedAt { get; set; }

        /// <summary>
        /// Implemented explicitly, so UserSid is reachable only through an IConsole reference, as
        /// the constructor's cast shows.
        /// </summary>
        string IConsole.UserSid { get; set; }

        public IRemoteTray Tray { get; set; }

        /// <summary>
        /// Starts strings empty rather than null and stamps CreatedAt with local time. Console and
        /// Tray keep their defaults of zero and null.
        /// </summary>
        public ConsoleInfo() {
            Name = "";
            Printers = "";
            NetDrives = "";
            Done = false;
            ConsoleNumber = 0;
            CreatedAt = DateTime.Now;
            ((IConsole)this).UserSid = "";
        }
    }
}
