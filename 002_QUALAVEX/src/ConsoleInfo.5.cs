/*
 * Holds per-console session data behind IConsole: name, printer and network-drive strings, a done
 * flag, console numbers, a creation time, a user SID and a remote tray, all as plain stored
 * values.
 */
using System;

internal class ConsoleInfo : EvvaLin.Interfaces.IConsole
{
    private DateTime timestamp;

    private string userSid;

    private EvvaLin.Interfaces.IRemoteTray tray;

    internal string Name { get;  set; }

    internal string Printers { get;  set; }

    internal string NetDrives { get;  set; }

    internal bool Done { get;  set; }

    internal int Console { get;  set; }

    internal int ConsoleNumber { get;  set; }

    internal DateTime Timestamp
    {
        get
        {
            return timestamp;
        }
        set
        {
            timestamp = value;
        }
    }

    /// <summary>
    /// Implemented explicitly, so it is reachable only through an IConsole reference, which is why
    /// the constructor casts this.
    /// </summary>
    string EvvaLin.Interfaces.IConsole.UserSid
    {
        get
        {
            return userSid;
        }
        set
        {
            userSid = value;
        }
    }

    /// <summary>
    /// Strings start empty rather than null, Console keeps its default zero, and Timestamp takes
    /// the local time at construction.
    /// </summary>
    public ConsoleInfo()
    {
        ((EvvaLin.Interfaces.IConsole)this).UserSid = "";
        Name = "";
        Printers = "";
        NetDrives = "";
        Done = false;
        ConsoleNumber = 0;
        Timestamp = Microsoft.VisualBasic.DateAndTime.Now;
    }

    /// <summary>
    /// Stays null until a caller assigns it.
    /// </summary>
    public EvvaLin.Interfaces.IRemoteTray Tray
    {
        get
        {
            return tray;
        }
        set
        {
            tray = value;
        }
    }
}
