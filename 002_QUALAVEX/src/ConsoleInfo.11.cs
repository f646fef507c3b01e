using System;
using System.ServiceProcess;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using System.Management;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.Xml.Serialization;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.Runtime.CompilerServices;
using LabTech.Interfaces;

/// <summary>
/// Represents state information about the console.
/// </summary>
/// <seealso cref="LabTech.Interfaces.IConsole"/>
internal class ConsoleInfo : IConsole
{
    /// <summary>
    /// Gets or sets the name of the console.
    /// </summary>
    /// <value>The name.</value>
    internal string Name { get; set; }

    /// <summary>
    /// Gets or sets the printers.
    /// </summary>
    /// <value>The printers.</value>
    internal string Printers { get; set; }

    /// <summary>
    /// Gets or sets the net drives.
    /// </summary>
    /// <value>The net drives.</value>
    internal string NetDrives { get; set; }
    
    /// <summary>
    /// Gets or sets a value indicating whether this instance is done.
    /// </summary>
    /// <value><c>true</c> if done; otherwise, <c>false</c>.</value>
    internal bool Done { get; set; }
    
    /// <summary>
    /// Gets or sets the console identifier.
    /// </summary>
    /// <value>The identifier.</value>
    internal int Console { get; set; }

    /// <summary>
    /// Gets or sets the console number.
    /// </summary>
    /// <value>The console number.</value>
    internal int ConsoleNumber { get; set; }

    /// <summary>
    /// Gets or sets the timestamp.
    /// </summary>
    /// <value>The timestamp.</value>
    internal DateTime Timestamp { get; set; }

    /// <summary>
    /// Gets or sets the remote tray.
    /// </summary>
    /// <value>The tray.</value>
    public IRemoteTray Tray { get; set; }

    /// <summary>
    /// Gets or sets the user sid.
    /// </summary>
    /// <value>The user sid.</value>
    string IConsole.UserSid { get; set; }

    /// <summary>
    /// Initializes a new instance of the <see cref="ConsoleInfo" /> class.
    /// </summary>
    public ConsoleInfo()
    {
        ((IConsole)this).UserSid = "";
        // The text fields start as empty strings rather than the default null, so readers can
        // compare or concatenate them without null checks.
        Name = "";
        Printers = "";
        NetDrives = "";
        // Done and ConsoleNumber are set to their type defaults again and change nothing; Console
        // is left at its default of 0, so both numbers read 0 until assigned.
        Done = false;
        ConsoleNumber = 0;
        // The timestamp starts at creation, in local time from the Visual Basic DateAndTime.Now,
        // so a new console counts as seen now; later comparisons should use local time too.
        Timestamp = DateAndTime.Now;
    }
}
