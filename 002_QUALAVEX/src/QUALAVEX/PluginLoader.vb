Imports PluginLoadingHelpers
Imports QUALAVEX.Enums

Namespace QUALAVEX
    ''' <summary>
    ''' The plugin host: LoadPlugins fills the plugin tables from the DLLs of the plugin folder through
    ''' the plugin interface definitions, which initialise each plugin with this host; UnloadPlugins
    ''' decommissions them again.
    ''' </summary>
    Partial Public Class clsPlugin
        Implements IRemoteAgentHost

        ''' <summary>
        ''' The loaded service commands, by the command number each claims.
        ''' </summary>
        Public ReadOnly SvcCommandPlugin As New Dictionary(Of Integer, ISvcCommand)

        Private ReadOnly gatherDefinition As New PluginInterfaceComplexDefinition(Of IGather, IRemoteAgentHost, Integer, PluginInterfaceGatherKeyProvider) With {.InstanceTracker = New Hashtable}
        Private ReadOnly svcCommandDefinition As New PluginInterfaceComplexDefinition(Of ISvcCommand, IRemoteAgentHost, Integer, PluginInterfaceServiceCommandKeyProvider) With {.InstanceTracker = New Hashtable}
        Private ReadOnly inventoryDefinition As New PluginInterfaceSimpleDefinition(Of IInventory, IRemoteAgentHost) With {.InstanceTracker = New ArrayList}
        Private ReadOnly overrideDefinition As New PluginInterfaceSimpleDefinition(Of IInvOverride, IRemoteAgentHost) With {.InstanceTracker = New ArrayList}

        Private ReadOnly Property Definitions As IPluginInterfaceDefinition(Of IRemoteAgentHost)()
            Get
                Return {gatherDefinition, svcCommandDefinition, inventoryDefinition, overrideDefinition}
            End Get
        End Property

        ''' <summary>
        ''' The folder plugins under the agent's base path.
        ''' </summary>
        Public Shared ReadOnly Property PluginFolder As String
            Get
                Return SystemTasks.ExpandEvvaLinPath(Settings.BasePath & "\plugins")
            End Get
        End Property

        ''' <summary>
        ''' Decommissions the loaded plugins and loads those of the plugin folder: each DLL the hash
        ''' list approves (HashFileHelper; the computer's list is the lines of the folder's *.md5
        ''' files), one object of each public class in it that a definition takes. Gives the number
        ''' of plugin objects loaded.
        ''' </summary>
        Public Function LoadPlugins() As Integer
            SyncLock Me
                UnloadPlugins()
                If Not IO.Directory.Exists(PluginFolder) Then Return 0
                Dim hashHelper As IHashFileHelper = New Helpers.HashFileHelper(New LogErrorModuleWrapper())
                Dim hashes As List(Of String) = hashHelper.GetPluginHashListToUse(IO.Directory.GetFiles(PluginFolder, "*.md5").SelectMany(AddressOf IO.File.ReadAllLines).Select(Function(line) line.Trim()).Where(Function(line) line <> "").ToList(), New List(Of String))
                Dim approval As HashCheckOverride = hashHelper.GetOverrideValueFromHashList(hashes)
                Dim loaded As Integer = 0
                For Each file As String In IO.Directory.GetFiles(PluginFolder, "*.dll")
                    If approval = HashCheckOverride.DenyAll OrElse (approval = HashCheckOverride.PerformCheck AndAlso Not hashes.Contains(EvvaLinHashFile(file).ToLowerInvariant())) Then
                        LogEvent("Plugin file " & file & " is not approved by its hash", True, True)
                        Continue For
                    End If
                    Try
                        For Each pluginType As Type In Reflection.Assembly.LoadFrom(file).GetExportedTypes()
                            If pluginType.IsAbstract OrElse pluginType.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                            Dim taking As List(Of IPluginInterfaceDefinition(Of IRemoteAgentHost)) = Definitions.Where(Function(definition) definition.IsAssignableFrom(pluginType)).ToList()
                            If taking.Count = 0 Then Continue For
                            Dim instance As Object = Activator.CreateInstance(pluginType)
                            LogEvent(String.Format("Plugin {0} loaded from {1}", pluginType.FullName, file), False, True)
                            For Each definition As IPluginInterfaceDefinition(Of IRemoteAgentHost) In taking
                                If definition.DoInterfaceCheckAndStore(instance) Then definition.Initialize(instance, Me)
                            Next
                            LogEvent(String.Format("Plugin {0} initialised", pluginType.FullName), False, True)
                            loaded += 1
                        Next
                    Catch ex As Exception
                        LogEvent(String.Format("Plugin file {0} not loaded: {1}", file, If(ex.InnerException, ex).Message), True, True)
                    End Try
                Next
                For Each gather As IGather In gatherDefinition.GetInstances()
                    GatherPlugin(gather.ConfigurationNumber) = gather
                Next
                For Each command As ISvcCommand In svcCommandDefinition.GetInstances()
                    SvcCommandPlugin(command.CommandNumber) = command
                Next
                InventoryPlugin.AddRange(inventoryDefinition.GetInstances().Cast(Of IInventory)())
                InvOveridePlugin.AddRange(overrideDefinition.GetInstances().Cast(Of IInvOverride)())
                Return loaded
            End SyncLock
        End Function

        ''' <summary>
        ''' Decommissions every loaded plugin through its definitions and empties the plugin tables.
        ''' </summary>
        Public Sub UnloadPlugins()
            SyncLock Me
                For Each definition As IPluginInterfaceDefinition(Of IRemoteAgentHost) In Definitions
                    For Each instance As Object In definition.GetInstances()
                        Try
                            definition.Decomission(instance)
                        Catch ex As Exception
                            LogEvent(String.Format("Plugin {0} not decommissioned: {1}", instance.GetType().FullName, If(ex.InnerException, ex).Message), True, True)
                        End Try
                    Next
                Next
                gatherDefinition.InstanceTracker.Clear()
                svcCommandDefinition.InstanceTracker.Clear()
                inventoryDefinition.InstanceTracker.Clear()
                overrideDefinition.InstanceTracker.Clear()
                GatherPlugin.Clear()
                SvcCommandPlugin.Clear()
                InventoryPlugin.Clear()
                InvOveridePlugin.Clear()
            End SyncLock
        End Sub

        Public Sub LogSectionEvent(section As Integer, level As Integer, message As String) Implements IRemoteAgentHost.LogSectionEvent
            LogAgentEvent(section, level, message)
        End Sub

        Public Sub WriteTrace(msg As String, ParamArray args() As Object) Implements IRemoteAgentHost.WriteTrace
            Diagnostics2.Tracer.WriteTrace(msg, args)
        End Sub
    End Class
End Namespace
