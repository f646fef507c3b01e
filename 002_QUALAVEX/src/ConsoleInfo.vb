Imports EvvaLin.Interfaces

Friend Class ConsoleInfo
	Implements IConsole

	Private _tray As Object

#Region "Properties"
	Friend Property Name As String Implements IConsole.Name
	Friend Property Printers As String Implements IConsole.Printers
	Friend Property NetDrives As String Implements IConsole.NetDrives
	Friend Property Done As Boolean Implements IConsole.Done
	Friend Property Console As Integer Implements IConsole.Console
	Friend Property ConsoleNumber As Integer Implements IConsole.ConsoleNumber
	Friend Property CreatedTime As DateTime
	Private Property UserSid As String Implements IConsole.UserSid
#End Region 'Properties

	Public Sub New()
		Me.UserSid = ""
		Name = ""
		Printers = ""
		NetDrives = ""
		Done = False
		ConsoleNumber = 0
		CreatedTime = Now
	End Sub

	Public Property Tray As IRemoteTray Implements IConsole.Tray
		Get
			Return CType(_tray, IRemoteTray)
		End Get
		Set(value As IRemoteTray)
			_tray = value
		End Set
	End Property

End Class
