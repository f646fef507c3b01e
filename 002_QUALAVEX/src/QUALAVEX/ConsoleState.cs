/*
 * Holds the state of one console session behind the IConsole interface: user SID, name, printer
 * and network-drive strings, a done flag, console numbers, creation time and a remote tray.
 */
using System;
using Microsoft.VisualBasic;

namespace QUALAVEX
{
    internal class ConsoleState : LabTech.Interfaces.IConsole
    {
        private string userSid;
        private DateTime timestamp;
        private object tray;

        /// <summary>
        /// Explicit implementation, so the SID is reachable only through an IConsole reference,
        /// which is why the constructor casts this.
        /// </summary>
        string LabTech.Interfaces.IConsole.UserSid
        {
            get => userSid;
            set => userSid = value;
        }

        internal string Name { get; set; }
        internal string Printers { get; set; }
        internal string NetDrives { get; set; }
        internal bool Done { get; set; }
        internal int Console { get; set; }
        internal int ConsoleNumber { get; set; }

        internal DateTime Timestamp
        {
            get => timestamp;
            set => timestamp = value;
        }
        public LabTech.Interfaces.IRemoteTray Tray
        {
            // The setter accepts only IRemoteTray, so this cast cannot fail.
            get => (LabTech.Interfaces.IRemoteTray)tray;
            set => tray = value;
        }

        public ConsoleState()
        {
            ((LabTech.Interfaces.IConsole)this).UserSid = "";
            Name = "";
            Printers = "";
            NetDrives = "";
            Done = false;
            ConsoleNumber = 0;
            // Local time at construction; Console is not assigned and stays 0.
            Timestamp = DateAndTime.Now;
        }
    }
}
