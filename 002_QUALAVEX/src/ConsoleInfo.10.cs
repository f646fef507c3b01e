/*
 * Holds per-console data behind IConsole; the constructor starts every string at empty and
 * LastUpdated at the current local time.
 */
using System;
using LabTech.Interfaces;
using Microsoft.VisualBasic;

internal class ConsoleInfo : IConsole
{
	internal string Name
	{
		get;
		set;
	}

	internal string Printers
	{
		get;
		set;
	}

	internal string NetDrives
	{
		get;
		set;
	}

	internal bool Done
	{
		get;
		set;
	}

	internal int Console
	{
		get;
		set;
	}

	internal int ConsoleNumber
	{
		get;
		set;
	}

	internal DateTime LastUpdated
	{
		get;
		set;
	}

	public IRemoteTray Tray
	{
		get;
		set;
	}

	/// <summary>
	/// Explicit interface member, reachable only through an IConsole reference, hence the cast in
	/// the constructor.
	/// </summary>
	string IConsole.UserSid
	{
		get;
		set;
	}

	/// <summary>
	/// Console and Tray are not set here, so they start at 0 and null.
	/// </summary>
	public ConsoleInfo()
	{
		((IConsole)this).UserSid = "";
		Name = "";
		Printers = "";
		NetDrives = "";
		Done = false;
		ConsoleNumber = 0;
		LastUpdated = DateAndTime.Now;
	}
}
