/*
 * Holds the data gathered for one console session, exposed partly through IConsole; the
 * constructor fills all four strings with empty text and stamps the creation time.
 */
using System;
using LabTech.Interfaces;

internal class ConsoleInfo : LabTech.Interfaces.IConsole
{
    private DateTime _connectionTime;
    private string _UserSid;
    private LabTech.Interfaces.IRemoteTray _Tray;

    internal string Name { get; set; }
    internal string Printers { get; set; }
    internal string NetDrives { get; set; }
    internal bool Done { get; set; }
    internal int Console { get; set; }
    internal int ConsoleNumber { get; set; }
    internal DateTime CollectedAt
    {
        get
        {
            return this._connectionTime;
        }
        set
        {
            this._connectionTime = value;
        }
    }
    /// <summary>
    /// Implemented explicitly, so callers reach it only through an IConsole reference, which is why
    /// the constructor casts this to set it.
    /// </summary>
    string IConsole.UserSid
    {
        get
        {
            return this._UserSid;
        }
        set
        {
            this._UserSid = value;
        }
    }

    public ConsoleInfo() 
    {
        ((IConsole)this).UserSid = "";
        this.Name = "";
        this.Printers = "";
        this.NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        // DateAndTime.Now returns local time, so CollectedAt records object creation until
        // overwritten.
        this.CollectedAt = Microsoft.VisualBasic.DateAndTime.Now;
    }

    public LabTech.Interfaces.IRemoteTray Tray
    {
        get
        {
            return this._Tray;
        }
        set
        {
            this._Tray = value;
        }
    }
}
