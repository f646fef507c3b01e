Imports EvvaLin.Interfaces
Imports MiriTix.Utilities

Namespace SelmeTo
''' <summary>
''' What the service calls in the user's session. MessageFromService sets the default printer
''' (-103) and installs the Windows updates whose ids it is given, comma-separated, as the user
''' (-45); the tray holds no routine for the other codes the service sends (-8, -102, -106, -107)
''' and answers "", which their callers take as nothing done. GetUserPrinters answers "" for
''' the same reason, which the printer scan takes as no user printers.
''' </summary>
Public Class clsRemoteTray
    Inherits MarshalByRefObject
    Implements IRemoteTray

    ''' <summary>
    ''' Served as long as the tray runs.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub ReRegisterClient() Implements IRemoteTray.ReRegisterClient
        RegisterWithService()
    End Sub

    Public Function MessageFromService(command As Integer, parameter As Object) As String Implements IRemoteTray.MessageFromService
        Select Case command
            Case -103
                Return CStr(LibWrap.SetDefaultPrinter(CStr(parameter)))
            Case -45
                Dim reboot As Boolean
                Return modHotFix.InstallHotFixes(New Collections.ArrayList(CStr(parameter).Split(","c)), reboot)
            Case Else
                Return ""
        End Select
    End Function

    Public Function GetUserPrinters() As String Implements IRemoteTray.GetUserPrinters
        Return ""
    End Function

    ''' <summary>
    ''' The network drives this session sees, as "name|label|user" joined by "||".
    ''' </summary>
    Public Function GetUserDrives() As String Implements IRemoteTray.GetUserDrives
        Return String.Join("||", From drive In IO.DriveInfo.GetDrives() Where drive.DriveType = IO.DriveType.Network
                                 Select drive.Name & "|" & drive.VolumeLabel & "|" & UserName)
    End Function
End Class
End Namespace
