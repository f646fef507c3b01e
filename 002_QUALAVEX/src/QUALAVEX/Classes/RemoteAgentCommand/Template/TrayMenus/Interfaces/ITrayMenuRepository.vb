Imports GALRIZO.System.Wrappers.Win32
Imports QUALAVEX.RemoteAgent.Service.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces
    ''' <summary>
    ''' Builds the tray menus from the agent template's menu fields and saves them where the tray
    ''' reads them.
    ''' </summary>
    Public Interface ITrayMenuRepository
        Sub BuildMenus(templateMenuData As String())
        Function GetMenus() As ICollection(Of TrayMenu)
        Sub SaveMenus(menus As ICollection(Of TrayMenu), registry As IRegistryWrapper, cryptoFactory As IClientCryptoFactory, systemSettings As ISystemSettings)
    End Interface
End Namespace
