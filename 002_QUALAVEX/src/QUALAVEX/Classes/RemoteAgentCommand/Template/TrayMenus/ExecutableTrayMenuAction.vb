' Describes a tray-menu entry that launches a program, holding the executable path and its
' argument string. It flattens them into a string dictionary whose "Action" entry, like
' GetActionType, reports the EXE action type.
Imports MeldeLix.Constants
Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces
Imports System.Collections.Generic

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus

Public Class ExecutableTrayMenuAction
    Implements ITrayMenuAction

    Private Const TrayMenuActionType As modEnums.TrayMenuActionType = modEnums.TrayMenuActionType.EXE

    Public Property Executable As String
    Public Property Arguments As String

#Region "Constructors and Destructor"

    ''' <summary>
    ''' The parameterless form starts both values as empty strings, so the dictionary holds no
    ''' Nothing unless a property is set to it later.
    ''' </summary>
    Public Sub New()
        Me.Executable = String.Empty
        Me.Arguments = String.Empty
    End Sub

    ''' <summary>
    ''' Both values are stored as given, including Nothing.
    ''' </summary>
    Public Sub New(ByVal executablePath As String, ByVal arguments As String)
        Me.Executable = executablePath
        Me.Arguments = arguments
    End Sub

#End Region

#Region "Interface specific methods"

    Public Function GetActionType() As modEnums.TrayMenuActionType Implements ITrayMenuAction.GetActionType
        Return TrayMenuActionType.EXE
    End Function

    Public Function GetPropertiesCollection() As IDictionary(Of String, String) Implements ITrayMenuAction.GetPropertiesCollection
        ' A new dictionary is built on each call. "Action" holds the enum member name, such as
        ' "EXE", and the other keys hold the property values at call time.
        Return New Dictionary(Of String, String)() From {
            {"Action", System.Enum.GetName(GetType(modEnums.TrayMenuActionType), modEnums.TrayMenuActionType.EXE)},
            {"Executable", Me.Executable},
            {"Arguments", Me.Arguments}
        }
    End Function

#End Region

End Class

End Namespace
