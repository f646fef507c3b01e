/*
 * Holds per-console session data behind IConsole; the constructor gives every string an empty
 * default and stamps the creation time.
 */
using LabTech.Interfaces;
using Microsoft.VisualBasic;
using System;

internal class ConsoleState : IConsole
{
    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    internal DateTime CreatedTime { get; set; }

    /// <summary>
    /// Explicit implementation, so UserSid is reachable only through an IConsole reference, which
    /// is why the constructor casts.
    /// </summary>
    string IConsole.UserSid { get; set; }

    public ConsoleState()
    {
        ((IConsole)this).UserSid = "";
        this.Name = "";
        this.Printers = "";
        this.NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        this.CreatedTime = DateAndTime.Now;
    }

    public IRemoteTray Tray { get; set; }
}
