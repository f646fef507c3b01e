' Describes a tray-menu entry that runs a script identified by an id string, along with a
' parameter string. Both are flattened into a string dictionary tagged with the Script action
' type.
Imports MeldeLix.Constants
Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus

Public Class ScriptTrayMenuAction
    Implements ITrayMenuAction

    Private Const TrayMenuActionType As modEnums.TrayMenuActionType = modEnums.TrayMenuActionType.Script

    Public Property ScriptID As String
    Public Property Parameters As String

#Region "Constructors and Destructor"

    ''' <summary>
    ''' Empty strings rather than Nothing, so GetPropertiesCollection returns non-null values for an
    ''' unconfigured action.
    ''' </summary>
    Public Sub New()
        Me.ScriptID = String.Empty
        Me.Parameters = String.Empty
    End Sub

    Public Sub New(ByVal scriptID As String, ByVal parameters As String)
        Me.ScriptID = scriptID
        Me.Parameters = parameters
    End Sub

#End Region

#Region "Interface specific methods"

    Public Function GetActionType() As modEnums.TrayMenuActionType Implements ITrayMenuAction.GetActionType
        Return TrayMenuActionType.Script
    End Function

    Public Function GetPropertiesCollection() As IDictionary(Of String, String) Implements ITrayMenuAction.GetPropertiesCollection
        ' Holds three keys: "Action" with the enum member name, then the script id and the
        ' parameters passed through unchanged.
        Return New Dictionary(Of String, String)() From {
            {"Action", System.Enum.GetName(GetType(modEnums.TrayMenuActionType), modEnums.TrayMenuActionType.Script)},
            {"ScriptID", Me.ScriptID},
            {"Parameters", Me.Parameters}
        }
    End Function

#End Region

End Class

End Namespace
