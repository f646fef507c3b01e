/*
 * Holds per-console session values and exposes them through the IConsole interface; the
 * constructor gives every string property an empty value and records the local creation time.
 */
using System;
using Microsoft.VisualBasic;

internal class ConsoleState : LabTech.Interfaces.IConsole
{
    private object tray;

    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    internal DateTime Timestamp { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    string LabTech.Interfaces.IConsole.UserSid { get; set; }

    public LabTech.Interfaces.IRemoteTray Tray
    {
        get
        {
            // Only the setter writes this field and it accepts only IRemoteTray values, so this
            // cast yields either that tray or null.
            return (LabTech.Interfaces.IRemoteTray)tray;
        }
        set
        {
            tray = value;
        }
    }

    public ConsoleState()
    {
        ((LabTech.Interfaces.IConsole)this).UserSid = "";
        this.Name = "";
        this.Printers = "";
        this.NetDrives = "";
        this.Done = false;
        this.ConsoleNumber = 0;
        // Visual Basic's DateAndTime.Now returns the local clock time.
        this.Timestamp = DateAndTime.Now;
    }
}
