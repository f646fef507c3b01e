/*
 * Holds per-session state behind IConsole; the constructor empties the strings, zeroes
 * ConsoleNumber and stamps CreatedAt, leaving Console at zero and Tray null.
 */
using System;
using System.Windows.Forms;
using LabTech.Interfaces;

internal class ConsoleSession : IConsole
{
    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    internal DateTime CreatedAt { get; set; }

    /// <summary>
    /// This is an explicit implementation, so it is reachable only through an IConsole reference,
    /// hence the constructor's cast.
    /// </summary>
    string IConsole.UserSid { get; set; }

    public IRemoteTray Tray { get; set; }

    public ConsoleSession()
    {
        ((IConsole)this).UserSid = "";
        this.Name = "";
        this.Printers = "";
        this.NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        // This is local clock time.
        this.CreatedAt = Microsoft.VisualBasic.DateAndTime.Now;
    }
}
