/*
 * Holds per-console session state for the IConsole interface; the constructor sets its strings to
 * empty, its counter to zero and stamps the current local time.
 */
using System;
using Microsoft.VisualBasic;

internal class ConsoleState : LabTech.Interfaces.IConsole
{
	private string userSid;

	internal string Name { get; set; }

	internal string Printers { get; set; }

	internal string NetDrives { get; set; }

	internal bool Done { get; set; }

	internal int Console { get; set; }

	internal int ConsoleNumber { get; set; }

	public LabTech.Interfaces.IRemoteTray Tray { get; set; }

	internal DateTime LastUpdated { get; set; }

	/// <summary>
	/// Implemented explicitly, so UserSid is reachable only through an IConsole reference, as the
	/// constructor's cast shows.
	/// </summary>
	string LabTech.Interfaces.IConsole.UserSid
	{
		get
		{
			return userSid;
		}
		set
		{
			userSid = value;
		}
	}

	public ConsoleState()
	{
		((LabTech.Interfaces.IConsole)this).UserSid = "";
		Name = "";
		Printers = "";
		NetDrives = "";
		Done = false;
		ConsoleNumber = 0;
		LastUpdated = DateAndTime.Now;
	}
}
