/*
 * Holds per-console session data behind IConsole; the constructor fills the strings with empty
 * values and records the creation time, while Tray stays null until something assigns it.
 */
using System;
using LabTech.Interfaces;
using System.ServiceProcess;
using Microsoft.Win32;
using Microsoft.VisualBasic;

internal class ConsoleState : IConsole
{
    private string userSid;
    private IRemoteTray tray;

    #region IConsole
    internal string Name { get; set; }
    internal string Printers { get; set; }
    internal string NetDrives { get; set; }
    internal bool Done { get; set; }
    internal int Console { get; set; }
    internal int ConsoleNumber { get; set; }

    /// <summary>
    /// Implemented explicitly, so the SID is reachable only through an IConsole reference, which is
    /// why the constructor casts this before setting it.
    /// </summary>
    string IConsole.UserSid
    {
        get { return this.userSid; }
        set { this.userSid = value; }
    }

    public IRemoteTray Tray
    {
        get { return this.tray; }
        set { this.tray = value; }
    }
    internal DateTime Timestamp { get; set; }
    #endregion

    #region Construction Destruction and Initialization
    public ConsoleState()
    {
        ((IConsole)this).UserSid = "";
        Name = "";
        Printers = "";
        NetDrives = "";
        Done = false;
        ConsoleNumber = 0;
        // Records local time as returned by DateAndTime.Now.
        this.Timestamp = DateAndTime.Now;
    }
    #endregion Construction Destruction and Initialization
}
