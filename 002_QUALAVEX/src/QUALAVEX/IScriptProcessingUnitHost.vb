Imports System.Text

Namespace QUALAVEX
    ''' <summary>
    ''' Callbacks a script processing unit makes into its host. The time routines take the running
    ''' IScriptInstance, so time is tied to that script.
    ''' </summary>
    Public Interface IScriptProcessingUnitHost
        Sub LogErrorMessage(ByVal message As String)
        ''' <summary>
        ''' Scripts are looked up by a String identifier here, while IScriptInstance exposes Integer
        ''' script ids.
        ''' </summary>
        Function LoadScript(ByVal scriptIdentifer As String) As PackedScript
        ''' <summary>
        ''' Computer ids are Strings on this host but Integers on IScriptProcessorHost.
        ''' </summary>
        Function GetComputerOperatingSystem(ByVal computerId As String) As String
        Function GetComputerPassword(ByVal computerId As String) As String
        Function CreateHostClone() As IScriptProcessingUnitHost
        'This routine is for returning a running time accumulator class
        Function GetScriptTimeRecorder(ByVal scriptGuid As String) As ScriptTimeRecorder
        'This routine gets called every three or so lines of script execution to dump the running total of the time
        Sub RecordScriptTime(ByVal scriptInstance As IScriptInstance)
        'This routine is called when a script is ending OR the master has completed and a time needs to be posted.
        Sub FinishTicketTime(ByVal scriptInstance As IScriptInstance)
        'This routine fills a string builder with events
        Sub DumpEventsToStringBuilder(ByRef sb As StringBuilder)

    End Interface
End Namespace
