using Microsoft.VisualBasic;

/// <summary>
/// Represents a console (user session) on the system.
/// </summary>
internal class ConsoleInfo : LabTech.Interfaces.IConsole
{
    private System.DateTime timestamp;

    private string userSid;

    /// <summary>
    /// Stays null until a caller assigns Tray; the constructor never sets it.
    /// </summary>
    private LabTech.Interfaces.IRemoteTray tray;

    /// <summary>
    /// Gets or sets the name of the console user.
    /// </summary>
    internal string Name { get; set; }

    /// <summary>
    /// Gets or sets the list of printers for the console user.
    /// </summary>
    internal string Printers { get; set; }

    /// <summary>
    /// Gets or sets the list of network drives for the console user.
    /// </summary>
    internal string NetDrives { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether handling of this console is done.
    /// </summary>
    internal bool Done { get; set; }

    /// <summary>
    /// Gets or sets the console identifier.
    /// </summary>
    internal int Console { get; set; }

    /// <summary>
    /// Gets or sets the console number.
    /// </summary>
    internal int ConsoleNumber { get; set; }

    /// <summary>
    /// Gets or sets the time this console's information was recorded.
    /// </summary>
    internal System.DateTime Timestamp
    {
        get => timestamp;
        set => timestamp = value;
    }

    /// <summary>
    /// Gets or sets the SID of the console user.
    /// </summary>
    string LabTech.Interfaces.IConsole.UserSid
    {
        // Implemented explicitly, so this SID is reachable only through an IConsole reference, as
        // the constructor does with its cast.
        get => userSid;
        set => userSid = value;
    }

    /// <summary>
    /// Initializes a new console instance with default values.
    /// </summary>
    public ConsoleInfo()
    {
        ((LabTech.Interfaces.IConsole)this).UserSid = "";
        // Every string member starts empty rather than null, so readers can use them without a
        // null check until something assigns null.
        Name = "";
        Printers = "";
        NetDrives = "";
        // ConsoleNumber and Console both start at 0.
        Done = false;
        ConsoleNumber = 0;
        // DateAndTime.Now gives local time, so each instance is stamped with its creation time on
        // the machine's clock.
        Timestamp = DateAndTime.Now;
    }

    /// <summary>
    /// Gets or sets the tray helper interface for the console session.
    /// </summary>
    public LabTech.Interfaces.IRemoteTray Tray
    {
        get => tray;
        set => tray = value;
    }
}
