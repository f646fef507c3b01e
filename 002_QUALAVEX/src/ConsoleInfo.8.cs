/*
 * Holds one console session's details behind IConsole, with strings starting empty, Done false and
 * Timestamp at creation time.
 */
using System;
using Microsoft.VisualBasic;
using LabTech.Interfaces;

internal class ConsoleInfo : IConsole
{
    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    internal DateTime Timestamp { get; set; }

    /// <summary>
    /// Explicit interface member, reachable only through an IConsole reference.
    /// </summary>
    string IConsole.UserSid { get; set; }

    public ConsoleInfo()
    {
        ((IConsole)this).UserSid = "";
        this.Name = "";
        this.Printers = "";
        this.NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        // DateAndTime.Now gives local time, not UTC.
        this.Timestamp = DateAndTime.Now;
    }

    public IRemoteTray Tray { get; set; }
}
