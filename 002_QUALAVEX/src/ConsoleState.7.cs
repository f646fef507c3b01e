/*
 * Holds the state of one console as a plain data object behind the IConsole interface. Each
 * property reads and writes its own backing field with no checks. The constructor gives every
 * string an empty value, so readers need not test them for null.
 */
using System;

internal class ConsoleState : LabTech.Interfaces.IConsole
{
	private string name;
	private string printers;
	private string netDrives;
	private bool done;
	private int console;
	private int consoleNumber;
	private DateTime timestamp;
	private string userSid;

	public string Name
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return name;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			name = value;
		}
	}

	public string Printers
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return printers;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			printers = value;
		}
	}

	public string NetDrives
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return netDrives;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			netDrives = value;
		}
	}

	public bool Done
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return done;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			done = value;
		}
	}

	public int Console
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return console;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			console = value;
		}
	}

	public int ConsoleNumber
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return consoleNumber;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			consoleNumber = value;
		}
	}

	public DateTime Timestamp
	{
		get
		{
			return this.timestamp;
		}
		set
		{
			this.timestamp = value;
		}
	}

	/// <summary>
	/// Implemented explicitly, so UserSid is reachable only through an IConsole reference, not
	/// through a ConsoleState variable.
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
		this.userSid = "";
		this.Name = "";
		this.Printers = "";
		this.NetDrives = "";
		this.Done = false;
		this.ConsoleNumber = 0;
		// Records the construction time in local time. Console is not set here and keeps its
		// default of 0.
		this.Timestamp = Microsoft.VisualBasic.DateAndTime.Now;
	}

	/// <summary>
	/// Stays null until a caller assigns Tray, because the constructor does not set it.
	/// </summary>
	private LabTech.Interfaces.IRemoteTray tray;

	public LabTech.Interfaces.IRemoteTray Tray
	{
		[System.Runtime.CompilerServices.CompilerGenerated]
		get
		{
			return this.tray;
		}
		[System.Runtime.CompilerServices.CompilerGenerated]
		set
		{
			this.tray = value;
		}
	}
}
