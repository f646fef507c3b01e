/*
 * Carries one console's session details behind the IConsole interface; the constructor starts
 * every string empty, Done false and ConsoleNumber zero, and records the local creation time.
 */
using System;
using Microsoft.VisualBasic;

internal class ConsoleInfo : LabTech.Interfaces.IConsole
{
    public LabTech.Interfaces.IRemoteTray Tray { get; set; }

    internal string Name { get; set; }

    internal string Printers { get; set; }

    internal string NetDrives { get; set; }

    internal bool Done { get; set; }

    internal int Console { get; set; }

    internal int ConsoleNumber { get; set; }

    internal DateTime CreatedAt { get; set; }

    string LabTech.Interfaces.IConsole.UserSid { get; set; }

    public ConsoleInfo()
    {
        ((LabTech.Interfaces.IConsole)this).UserSid = "";
        Name = "";
        Printers = "";
        NetDrives = "";
        Done = false;
        ConsoleNumber = 0;
        CreatedAt = DateAndTime.Now;
    }
}
