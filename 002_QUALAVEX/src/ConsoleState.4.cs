/*
 * Holds per-console session data behind IConsole; the constructor sets the strings empty, the flag
 * false and the number zero, and records the creation time.
 */
using System;
using LabTech.Interfaces;
using Microsoft.VisualBasic;

internal class ConsoleState : IConsole
{
	internal string Name { get; set; }

	public ConsoleState()
	{
		// UserSid is implemented explicitly, so it can only be set through an IConsole reference.
		IConsole consoleInterface = this;
		consoleInterface.UserSid = "";
		Name = "";
		Printers = "";
		NetDrives = "";
		Done = false;
		ConsoleNumber = 0;
		CreatedAt = DateAndTime.Now;
	}

	internal string Printers { get; set; }

	internal string NetDrives { get; set; }

	internal bool Done { get; set; }

	internal int Console { get; set; }

	internal int ConsoleNumber { get; set; }

	string IConsole.UserSid { get; set; }

	internal DateTime CreatedAt { get; set; }

	public IRemoteTray Tray { get; set; }
}
