Imports MeldeLix.Scripting
Imports wbem = System.Management
Imports MiriTix
Imports EvvaLin.Interfaces
Imports System.Text
Imports System.ServiceProcess

Namespace QUALAVEX
    ''' <summary>
    ''' Agent-side host for the scripting engine. It holds no fields, so every identifier and the
    ''' password are read from the global settings on each call.
    ''' </summary>
    Public Class UltimateHost
        Implements MeldeLix.Scripting.IScriptProcessingUnitHost
        Implements IRemoteAgentHost


        Sub LogSectionEvent(section As Integer, level As Integer, message As String) Implements IRemoteAgentHost.LogSectionEvent
            AgentMaintenance.LogTraced(section, level, message)
        End Sub

        Sub WriteTrace(msg As String, ByVal ParamArray args() As Object) Implements IRemoteAgentHost.WriteTrace
            Diagnostics2.Tracer.WriteTrace(msg, args)
        End Sub

        Sub WriteTraceException(ex As Exception, msg As String, ByVal ParamArray args() As Object) Implements MeldeLix.Scripting.IScriptProcessingUnitHost.WriteTraceException
            Diagnostics2.Tracer.WriteTraceException(ex, msg, args)
        End Sub

        ''' <summary>
        ''' Because the host keeps no state of its own, a fresh instance behaves the same as this
        ''' one.
        ''' </summary>
        Function CreateHostClone() As MeldeLix.Scripting.IScriptProcessingUnitHost Implements MeldeLix.Scripting.IScriptProcessingUnitHost.CreateHostClone
            Return New UltimateHost
        End Function

        Sub FinishTicketTime(ByVal scriptInstance As MeldeLix.Scripting.IScriptInstance) Implements MeldeLix.Scripting.IScriptProcessingUnitHost.FinishTicketTime

        End Sub

        ''' <summary>
        ''' The computerId argument is not used, so the operating system is always looked up through
        ''' this host.
        ''' </summary>
        Function GetComputerOperatingSystem(computerId As String) As String Implements MeldeLix.Scripting.IScriptProcessingUnitHost.GetComputerOperatingSystem
            Return MachineAccessOperatingSystem.GetOperatingSystem(Me)
        End Function

        ''' <summary>
        ''' The computerId argument is ignored, so this always returns the agent's own stored
        ''' password.
        ''' </summary>
        Function GetComputerPassword(computerId As String) As String Implements MeldeLix.Scripting.IScriptProcessingUnitHost.GetComputerPassword
            Dim ret As String
            ' Any failure reading or converting the setting gives an empty string instead of an
            ' exception.
            Try
                ret = CType(Settings.GlobalSettings.Item(GSettings.Pass), String)
            Catch ex As Exception
                ret = ""
            End Try
            Return ret
        End Function

        Function GetScriptTimeRecorder(scriptGuid As String) As MeldeLix.Scripting.ScriptTimeRecorder Implements MeldeLix.Scripting.IScriptProcessingUnitHost.GetScriptTimeRecorder
            Return Nothing
        End Function

        Function LoadScript(scriptIdentifer As String) As MeldeLix.Scripting.PackedScript Implements MeldeLix.Scripting.IScriptProcessingUnitHost.LoadScript
            Return Nothing
        End Function

        Sub LogErrorMessage(message As String) Implements MeldeLix.Scripting.IScriptProcessingUnitHost.LogErrorMessage
            AgentMaintenance.WriteLog(message, True, False)
        End Sub

        Sub RecordScriptTime(ByVal scriptInstance As MeldeLix.Scripting.IScriptInstance) Implements MeldeLix.Scripting.IScriptProcessingUnitHost.RecordScriptTime

        End Sub

        ''' <summary>
        ''' Assigned values are discarded here and in ComputerId and LocationId, so each getter
        ''' always returns what the global settings hold.
        ''' </summary>
        Property ClientId As Integer Implements MeldeLix.Scripting.IScriptProcessingUnitHost.ClientId
            Get
                ' CInt throws if the stored setting cannot be turned into an integer, and unlike
                ' the password there is no fallback.
                Return CInt(Settings.GlobalSettings.Item(GSettings.ClientId))
            End Get
            Set(value As Integer)

            End Set
        End Property

        Property ComputerId As Integer Implements MeldeLix.Scripting.IScriptProcessingUnitHost.ComputerId
            Get
                Return CInt(Settings.GlobalSettings.Item(GSettings.ID))
            End Get
            Set(value As Integer)

            End Set
        End Property

        Property LocationId As Integer Implements MeldeLix.Scripting.IScriptProcessingUnitHost.LocationId
            Get
                Return CInt(Settings.GlobalSettings.Item(GSettings.LocationId))
            End Get
            Set(value As Integer)

            End Set
        End Property


        Sub DumpEventsToStringBuilder(ByRef sb As StringBuilder) Implements MeldeLix.Scripting.IScriptProcessingUnitHost.DumpEventsToStringBuilder

        End Sub
    End Class
End Namespace
