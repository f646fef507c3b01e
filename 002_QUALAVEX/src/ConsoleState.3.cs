/*
 * Holds one console's session values, with the user SID reachable only through the IConsole
 * interface.
 */
using System;

internal class ConsoleState : EvvaLin.Interfaces.IConsole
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
    /// Explicit implementation, so UserSid can only be read or set through an IConsole reference.
    /// </summary>
    string EvvaLin.Interfaces.IConsole.UserSid
    {
        get => userSid;
        set => userSid = value;
    }

    /// <summary>
    /// Strings start empty rather than null, Console stays 0, Tray stays null and Timestamp records
    /// the local creation time.
    /// </summary>
    public ConsoleState()
    {
        userSid = "";
        Name = "";
        Printers = "";
        NetDrives = "";
        Done = false;
        ConsoleNumber = 0;
        Timestamp = DateTime.Now;
    }

    public EvvaLin.Interfaces.IRemoteTray Tray { get; set; }
}
