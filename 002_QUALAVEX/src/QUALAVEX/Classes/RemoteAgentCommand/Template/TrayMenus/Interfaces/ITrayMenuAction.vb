Imports MeldeLix.Constants

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces
    ''' <summary>
    ''' What a tray menu entry does: its kind, and the values the tray needs for it by name.
    ''' </summary>
    Public Interface ITrayMenuAction
        Function GetActionType() As modEnums.TrayMenuActionType
        Function GetPropertiesCollection() As IDictionary(Of String, String)
    End Interface
End Namespace
