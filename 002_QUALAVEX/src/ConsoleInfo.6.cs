/*
 * Holds mutable per-console details (name, printers, network drives, completion flag, numbers,
 * creation time, tray) and exposes the user SID only through IConsole.
 */
using System;
using EvvaLin.Interfaces;
using Microsoft.VisualBasic;

internal class ConsoleInfo : IConsole
{
    private string userSid;

    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    internal DateTime Timestamp { get; set; }

    /// <summary>
    /// Implemented explicitly, so callers must cast to IConsole to read or set the SID.
    /// </summary>
    string IConsole.UserSid
    {
        get => userSid;
        set => userSid = value;
    }

    public ConsoleInfo()
    {
        ((IConsole)this).UserSid = "";
        Name = "";
        Printers = "";
        NetDrives = "";
        Done = false;
        ConsoleNumber = 0;
        // Local time captured once, when the object is built.
        Timestamp = DateAndTime.Now;
    }

    public IRemoteTray Tray { get; set; }
}
