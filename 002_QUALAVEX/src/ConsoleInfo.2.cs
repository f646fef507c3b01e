/*
 * Holds mutable per-console state behind the IConsole interface: name, printers and network-drive
 * strings, a completion flag, a timestamp, two integers and a remote tray reference. Every member
 * is a plain backing-field property with no validation. The constructor sets the defaults.
 */
using System;
using Microsoft.VisualBasic;
using EvvaLin.Interfaces;

internal class ConsoleInfo : EvvaLin.Interfaces.IConsole 
{
    string _name;
    internal string Name
    {
        get { return _name; }
        set { _name = value; }
    }

    string _printers;
    internal string Printers
    {
        get { return _printers; }
        set { _printers = value; }
    }

    string _netdrives;
    internal string NetDrives
    {
        get { return _netdrives; }
        set { _netdrives = value; }
    }

    bool _done;
    internal bool Done
    {
        get { return _done; }
        set { _done = value; }
    }

    internal DateTime LastUpdated
    {
        get { return _lastUpdated; }
        set { _lastUpdated = value; }
    }
    DateTime _lastUpdated;

    int _console;
    internal int Console
    {
        get { return _console; }
        set { _console = value; }
    }

    int _consolenumber;
    internal int ConsoleNumber
    {
        get { return _consolenumber; }
        set { _consolenumber = value; }
    }


    IRemoteTray _tray;
    public IRemoteTray Tray
    {
        get { return _tray; }
        set { _tray = value; }
    }

    string _userSid;
    /// <summary>
    /// Explicit interface implementation, so code holding a ConsoleInfo must cast to IConsole to
    /// read or write it, as the constructor does.
    /// </summary>
    string EvvaLin.Interfaces.IConsole.UserSid
    {
        get { return _userSid; }
        set { _userSid = value; }
    }

    /// <summary>
    /// Strings start empty rather than null. Console and Tray are left at their defaults, 0 and
    /// null.
    /// </summary>
    public ConsoleInfo()
    {
        ((EvvaLin.Interfaces.IConsole)this).UserSid = string.Empty;
        Name = "";
        Printers = "";
        NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        // Stamps creation with the current local time.
        this.LastUpdated = DateAndTime.Now;
    }
} 
