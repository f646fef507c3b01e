Imports System.ServiceProcess

Namespace QUALAVEX
    ''' <summary>
    ''' The agent's Windows service: OnStart sets the agent's names, paths and logs and starts its
    ''' parts; OnStop ends them.
    ''' </summary>
    Public Class AgentService
        Inherits ServiceBase

        Public Sub New()
            ServiceName = LTServiceName
        End Sub

        ''' <summary>
        ''' Processes the recorded BITS jobs every minute while the service runs.
        ''' </summary>
        Private bitsJobs As Threading.Timer

        Protected Overrides Sub OnStart(ByVal args() As String)
            Settings.MainRegkey = "EvvaLin"
            If My.Settings.BasePath <> "" Then Settings.BasePath = Environment.ExpandEnvironmentVariables(My.Settings.BasePath)
            IO.Directory.CreateDirectory(SystemTasks.ExpandEvvaLinPath(Settings.BasePath))
            Diagnostics2.EventLogger.CreateSources()
            LogEvent(String.Format("{0} starting in {1}", LTServiceName, Settings.BasePath), False, False)
            Settings.ReadSettings(String.Empty)
            LogEvent(String.Format("Settings loaded: computer {0}, server {1}, check-in interval {2} s, passwords decrypted: {3}", Settings.GlobalSettings(GSettings.ID), Settings.GlobalSettings(GSettings.Server),
                                   Settings.GlobalSettings(GSettings.CheckinInterval), CStr(Settings.GlobalSettings(GSettings.Pass)) <> "" AndAlso CStr(Settings.GlobalSettings(GSettings.SvrPass)) <> ""), False, False)
            Net.ServicePointManager.CertificatePolicy = New CertificateProblemPolicy()
            clsRemoteService.StartTrayChannel(CInt(Configuration.ConfigurationManager.AppSettings("TrayPort")))
            Main.ObjPlugin.LoadPlugins()
            RemoteCommandHost.StartTemplateUpdate()
            modCache.InitCache()
            bitsJobs = New Threading.Timer(Sub(state) BitsJobHelper.ProcessPendingJobs(), Nothing, 0, 60000)
            InitCommunicationLibarary()
            modEventLogs.StartEventLogging()
            MonitorRunner.StartMonitors()
            modSensor.InitSensors()
            MetricsHost.Start()
            PatchingSystem.StartPatchWindows()
            If CInt(Settings.GlobalSettings(GSettings.ProbeInstalled)) = 1 Then BranoViaLibrary.BranoViaSystem.StartProbe()
            AgentCommands.StartCheckIns()
            LogEvent(LTServiceName & " started", False, False)
        End Sub

        Protected Overrides Sub OnStop()
            MonitorRunner.StopMonitors()
            StopCommunicationLibrary(LTServiceName & " stopping")
            modEventLogs.StopEventLogging()
            MetricsHost.Stop()
            PatchingSystem.StopPatchWindows()
            BranoViaLibrary.BranoViaSystem.StopProbe()
            AgentCommands.StopCheckIns()
            clsRemoteService.StopTrayChannel()
            Main.ObjPlugin.UnloadPlugins()
            bitsJobs.Dispose()
            modCache.CloseCache()
            modSensor.CloseSensors()
            LogEvent(LTServiceName & " stopped", False, False)
        End Sub
    End Class
End Namespace
