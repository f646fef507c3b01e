using System;
using LabTech.Interfaces;
using Microsoft.VisualBasic;

/// <summary>
/// Class to store information about a Console session and user. Implements the IConsole interface.
/// </summary>
internal class ConsoleInfo : IConsole
{
	internal string Name { get; set; }
	internal string Printers { get; set; }
	internal string NetDrives { get; set; }
	internal bool Done { get; set; }
	/// <summary>
	/// Console is never set here and keeps the int default of 0.
	/// </summary>
	internal int Console { get; set; }
	internal int ConsoleNumber { get; set; }
	internal DateTime Timestamp { get; set; }
	/// <summary>
	/// Explicit implementation, so the SID is reachable only through an IConsole reference; the
	/// constructor casts to itself to set it.
	/// </summary>
	string IConsole.UserSid { get; set; }

	public ConsoleInfo()
	{
		((IConsole)this).UserSid = "";
		Name = "";
		Printers = "";
		NetDrives = "";
		Done = false;
		ConsoleNumber = 0;
		// Set once at construction, so the timestamp records when this session record was made.
		Timestamp = DateAndTime.Now;
	}

	public IRemoteTray Tray
	{
		get
		{
			return (IRemoteTray)refTray;
		}
		set
		{
			refTray = value;
		}
	}

	/// <summary>
	/// This is the object that refers to the chat tray. It is cast as IRemoteTray when returned.
	/// </summary>
	private IRemoteTray refTray;
}
