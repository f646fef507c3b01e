' Represents the MENU tray-menu action, which has no settings of its own. GetActionType reports
' MENU, and GetPropertiesCollection emits a one-entry dictionary naming that member.
Imports MeldeLix.Constants
Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus

Public Class MenuTrayMenuAction
    Implements ITrayMenuAction

    Private Const TrayMenuActionType As modEnums.TrayMenuActionType = modEnums.TrayMenuActionType.MENU

#Region "Interface specific methods"

    Public Function GetActionType() As modEnums.TrayMenuActionType Implements ITrayMenuAction.GetActionType
        ' Returns MENU. No constructor is declared, so the implicit parameterless one is the only
        ' way to create this type.
        Return TrayMenuActionType.MENU
    End Function

    ''' <summary>
    ''' Emits only the "Action" key, named after the MENU enum member.
    ''' </summary>
    Public Function GetPropertiesCollection() As IDictionary(Of String, String) Implements ITrayMenuAction.GetPropertiesCollection
        Return New Dictionary(Of String, String)() From {
            {"Action", System.Enum.GetName(GetType(modEnums.TrayMenuActionType), modEnums.TrayMenuActionType.MENU)}
        }
    End Function

#End Region

End Class

End Namespace
