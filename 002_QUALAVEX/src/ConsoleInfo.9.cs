/*
 * Holds one console session's details behind IConsole: name, printer and network-drive strings, a
 * tray reference, a creation time, a done flag and two integer console fields.
 */
using System;
using LabTech.Interfaces;
using Microsoft.VisualBasic;

internal class ConsoleInfo : IConsole
{
    // Methods
    public ConsoleInfo()
    {
        ((IConsole)this).UserSid = "";
        this.Name = "";
        this.Printers = "";
        this.NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        this.Timestamp = DateAndTime.Now;
    }

    // Properties
    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    public IRemoteTray Tray { get; set; }

    internal DateTime Timestamp { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    /// <summary>
    /// This is an explicit interface member, so it is reachable only through an IConsole reference,
    /// which is why the constructor casts before setting it.
    /// </summary>
    string IConsole.UserSid { get; set; }
}
