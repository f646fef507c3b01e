' Defines the services a script processing unit calls on its host. These cover error logging,
' loading a script by identifier, and looking up a computer's OS and password by id. The host can
' also clone itself, record and finish script time for an instance, and write diagnostic events
' and exceptions.
Imports System.Text

Namespace Scripting
    Public Interface IScriptProcessingUnitHost
        Sub LogErrorMessage(ByVal message As String)

        Function LoadScript(ByVal scriptIdentifer As String) As PackedScript

        Function GetComputerOperatingSystem(ByVal computerId As String) As String

        Function GetComputerPassword(ByVal computerId As String) As String

        Function CreateHostClone() As IScriptProcessingUnitHost

        ''' <summary>
        ''' Looks up by the script's Guid passed as a string, while IScriptInstance exposes it as
        ''' System.Guid.
        ''' </summary>
        Function GetScriptTimeRecorder(ByVal scriptGuid As String) As ScriptTimeRecorder

        Sub RecordScriptTime(ByVal scriptInstance As IScriptInstance)

        Sub FinishTicketTime(ByVal scriptInstance As IScriptInstance)

        ''' <summary>
        ''' Passes the StringBuilder ByRef, so the host may replace the caller's builder as well as
        ''' append to it.
        ''' </summary>
        Sub DumpEventsToStringBuilder(ByRef sb As System.Text.StringBuilder)

        ''' <summary>
        ''' ParamArray lets callers pass any number of extra arguments after msg.
        ''' </summary>
        Sub WriteTraceException(ByVal ex As Exception, ByVal msg As String, ByVal ParamArray args() As Object)

        ''' <summary>
        ''' The ids of the computer the host runs for, as the agent's settings hold them.
        ''' </summary>
        Property ClientId As Integer

        Property ComputerId As Integer

        Property LocationId As Integer
    End Interface
End Namespace
