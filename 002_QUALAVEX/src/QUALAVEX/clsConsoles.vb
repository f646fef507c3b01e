Namespace QUALAVEX
Friend Class clsConsoles
	Implements EvvaLin.Interfaces.IConsole

	Friend Property Name As String = ""
    Friend Property Printers As String = ""
    Friend Property NetDrives As String = ""
    Friend Property Done As Boolean = False
    Friend Property Console As Integer
    Friend Property ConsoleNumber As Integer = 0
    ''' <summary>
    ''' Set to local time when each instance is constructed, not when the class loads.
    ''' </summary>
    Friend Property CreationDate As Date = Now
    Public Property Tray As EvvaLin.Interfaces.IRemoteTray Implements EvvaLin.Interfaces.IConsole.Tray
    ''' <summary>
    ''' The tray, under the name the printer, inventory and patching modules read it by.
    ''' </summary>
    Friend ReadOnly Property TrayObject As EvvaLin.Interfaces.IRemoteTray
        Get
            Return Tray
        End Get
    End Property
    Property UserSid As String = "" Implements EvvaLin.Interfaces.IConsole.UserSid
End Class
End Namespace
