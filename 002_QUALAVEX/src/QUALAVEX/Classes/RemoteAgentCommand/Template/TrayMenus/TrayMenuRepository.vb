Imports GALRIZO.System.Wrappers.Win32
Imports MeldeLix.Constants
Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces
Imports QUALAVEX.RemoteAgent.Service.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus
    ''' <summary>
    ''' The agent template's tray menus. Each menu field holds one menu as "^"-separated values:
    ''' name, parent, order, console, description, image URL, text, the action's TrayMenuActionType
    ''' (number or name), then the action's values: URL the address; SVCEXE and EXE the executable and
    ''' its arguments; SCRIPT the script id and its parameters; MESSAGE title, body, height, width and
    ''' image URL; MENU none. SaveMenus replaces the subkey TrayMenus of the registry it is given with
    ''' one subkey a menu, named after the menu, holding Parent, Order and the menu's and its action's
    ''' properties, each value encrypted.
    ''' </summary>
    Public Class TrayMenuRepository
        Implements ITrayMenuRepository

        Public Const MenusKey As String = "TrayMenus"

        Private ReadOnly logger As ILogErrorModuleWrapper
        Private ReadOnly menus As New List(Of TrayMenu)

        Public Sub New(ByVal logger As ILogErrorModuleWrapper)
            Me.logger = logger
        End Sub

        ''' <summary>
        ''' Replaces the menus with those of the fields; an empty field is passed over, a field that
        ''' does not read as a menu is logged and passed over.
        ''' </summary>
        Public Sub BuildMenus(ByVal templateMenuData As String()) Implements ITrayMenuRepository.BuildMenus
            menus.Clear()
            For Each field As String In templateMenuData
                If String.IsNullOrEmpty(field) Then Continue For
                Try
                    Dim values() As String = field.Split("^"c)
                    Dim actionType As modEnums.TrayMenuActionType = CType([Enum].Parse(GetType(modEnums.TrayMenuActionType), values(7), True), modEnums.TrayMenuActionType)
                    menus.Add(New TrayMenu(values(0), values(1), CInt(values(2)), CInt(values(3)), values(4), values(5), values(6), CreateAction(actionType, values.Skip(8).ToArray())))
                Catch ex As Exception
                    logger.LogAgentEvent(AgentConstants.LogSection.Commands, AgentConstants.LogLevel.Errors, "tray menu field not understood: " & ex.Message)
                End Try
            Next
        End Sub

        Private Shared Function CreateAction(ByVal actionType As modEnums.TrayMenuActionType, ByVal values As String()) As ITrayMenuAction
            Select Case actionType
                Case modEnums.TrayMenuActionType.URL
                    Return New URLTrayMenuAction(values(0))
                Case modEnums.TrayMenuActionType.SVCEXE
                    Return New ServiceTrayMenuAction(values(0), values(1))
                Case modEnums.TrayMenuActionType.EXE
                    Return New ExecutableTrayMenuAction(values(0), values(1))
                Case modEnums.TrayMenuActionType.SCRIPT
                    Return New ScriptTrayMenuAction(values(0), values(1))
                Case modEnums.TrayMenuActionType.MESSAGE
                    Return New MessageTrayMenuAction(values(0), values(1), CInt(values(2)), CInt(values(3)), values(4))
                Case modEnums.TrayMenuActionType.MENU
                    Return New MenuTrayMenuAction()
            End Select
            Throw New ArgumentException("no tray menu action of type " & actionType.ToString())
        End Function

        Public Function GetMenus() As ICollection(Of TrayMenu) Implements ITrayMenuRepository.GetMenus
            Return menus
        End Function

        ''' <summary>
        ''' The values are encrypted under the server password (systemSettings.ServerPassword).
        ''' </summary>
        Public Sub SaveMenus(ByVal menus As ICollection(Of TrayMenu), ByVal registry As IRegistryWrapper, ByVal cryptoFactory As IClientCryptoFactory, ByVal systemSettings As ISystemSettings) Implements ITrayMenuRepository.SaveMenus
            registry.DeleteSubKeyTree(MenusKey)
            Using crypto As IClientCrypto = cryptoFactory.CreateClientCrypto(systemSettings.ServerPassword)
                For Each menu As TrayMenu In menus
                    Dim values As New Dictionary(Of String, String) From {{"Parent", menu.Parent}, {"Order", CStr(menu.Order)}}
                    For Each value As KeyValuePair(Of String, String) In menu.GetPropertiesCollection().Concat(menu.Action.GetPropertiesCollection())
                        values(value.Key) = value.Value
                    Next
                    For Each value As KeyValuePair(Of String, String) In values
                        registry.SetValue(MenusKey & "\" & menu.Name, value.Key, crypto.Encrypt(If(value.Value, "")))
                    Next
                Next
            End Using
        End Sub
    End Class
End Namespace
