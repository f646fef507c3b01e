/*
 * Holds one console's session data as plain mutable fields behind properties, with UserSid
 * reachable only through IConsole.
 */
using System;
using LabTech.Interfaces;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

internal class ConsoleState : IConsole
{
	private DateTime timestamp;

	private string userSid;

	private string name;

	private string printers;

	private string netDrives;

	private bool done;

	private int console;

	private int consoleNumber;

	private IRemoteTray tray;

	internal DateTime Timestamp
	{
		get
		{
			return timestamp;
		}
		set
		{
			timestamp = value;
		}
	}

	/// <summary>
	/// As an explicit interface member, UserSid can only be used through an IConsole reference, so
	/// the constructor casts this to set it.
	/// </summary>
	string IConsole.UserSid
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

	internal string Name
	{
		get
		{
			return name;
		}
		set
		{
			name = value;
		}
	}

	internal string Printers
	{
		get
		{
			return printers;
		}
		set
		{
			printers = value;
		}
	}

	internal string NetDrives
	{
		get
		{
			return netDrives;
		}
		set
		{
			netDrives = value;
		}
	}

	internal bool Done
	{
		get
		{
			return done;
		}
		set
		{
			done = value;
		}
	}

	internal int Console
	{
		get
		{
			return console;
		}
		set
		{
			console = value;
		}
	}

	internal int ConsoleNumber
	{
		get
		{
			return consoleNumber;
		}
		set
		{
			consoleNumber = value;
		}
	}

	public IRemoteTray Tray
	{
		get
		{
			return tray;
		}
		set
		{
			tray = value;
		}
	}

	/// <summary>
	/// String fields start empty rather than null, and Timestamp takes the local time at creation;
	/// console stays 0 and tray stays null.
	/// </summary>
	public ConsoleState()
	{
		((IConsole)this).UserSid = "";
		Name = "";
		printers = "";
		netDrives = "";
		done = false;
		consoleNumber = 0;
		Timestamp = DateAndTime.Now;
	}
}
