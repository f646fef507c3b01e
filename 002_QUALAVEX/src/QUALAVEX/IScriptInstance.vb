' Exposes the state and controls of one running script to the code that executes its steps. A step
' cursor (CurrentStepIndex, NextStepIndex) works with a push/pop stack of step indexes for script
' calls and a separate stack of ScriptStackObject entries. Internal and script variables are kept
' in separate stores that can be read, written, listed, or exported and imported as Hashtables.
' Target computer details, licensing, time recording, debugging and snapshot/startup data travel
' with the instance.
Namespace QUALAVEX
    Public Interface IScriptInstance
        Property CurrentToken() As String
        ReadOnly Property CurrentScriptId As Integer
        ReadOnly Property CurrentFunctionId As Integer
        ReadOnly Property LoggingScriptId As Integer
        ReadOnly Property MasterScriptGuid As Guid
        Property ScriptTheadId As Integer
        Property CurrentScriptGuid As Guid
        Property CurrentStepIndex As Integer
        Property NextStepIndex As Integer
        ''' <summary>
        ''' Paired with PopScriptCallStepIndex, which hands back step indexes in the reverse of the
        ''' order they were pushed.
        ''' </summary>
        Sub PushScriptCallStepIndex(ByVal stepIndex As Integer)
        Function PopScriptCallStepIndex() As Integer
        Property CurrentFunctionType As PackedScript.FunctionTypes
        Function GetInternalVariableValue(ByVal variableName As String) As Object
        Function GetScriptVariableValue(ByVal variableName As String) As Object
        Sub SetInternalVariableValue(ByVal variableName As String, ByVal value As Object)
        ''' <summary>
        ''' Script-variable writes, here and in ImportScriptVariables, take the processing host as
        ''' an argument, while internal-variable writes do not.
        ''' </summary>
        Sub SetScriptVariableValue(ByVal variableName As String, ByVal value As Object, ByVal host As IScriptProcessingUnitHost)
        Function GetAllInternalVariableNames() As List(Of String)
        Function GetAllScriptVariableNames() As List(Of String)
        Function HasInternalVariable(ByVal variableName As String) As Boolean
        Function HasScriptVariable(ByVal variableName As String) As Boolean
        Function GetInternalVariablesAsHashtable() As Hashtable
        Function GetScriptVariablesAsHashtable() As Hashtable
        ''' <summary>
        ''' Accepts the same Hashtable shape that GetInternalVariablesAsHashtable returns, so the
        ''' internal variables of one instance can be copied into another.
        ''' </summary>
        Sub ImportInternalVariables(ByVal h As Hashtable)
        Sub ImportScriptVariables(ByVal h As Hashtable, ByVal host As IScriptProcessingUnitHost)
        Function MarkScriptAsFinished() As Boolean
        Function FailScript() As Boolean
        ''' <summary>
        ''' Returns the step index for a label name, whereas JumpToLabel takes a jump description
        ''' string and reports through its Boolean whether the jump was made.
        ''' </summary>
        Function FindLabelIndex(ByVal label As String) As Integer
        Function DoVariableReplacements(ByVal orignalString As String) As String
        Sub AddScriptLogMessage(ByVal message As String)

        ''' <summary>
        ''' Signals that a long-running step is done without passing a result;
        ''' IndicateAynchronousStepFinished instead carries the step's ScriptFunctionResult.
        ''' </summary>
        Sub IndicateLongProcessFinished()

        ''' <summary>
        ''' Indicates an asynchronous step has finished processing.
        ''' </summary>
        Sub IndicateAynchronousStepFinished(result As ScriptFunctionResult)

        Function JumpToLabel(ByVal jumpInformation As String) As Boolean

        Function CanSubscriptBeCalled() As Boolean

        ReadOnly Property TargetComputerId As String
        ReadOnly Property TargetLocationId As String
        ReadOnly Property TargetClientId As String
        ReadOnly Property IsTargetOs64Bit As Boolean
        Property TargetOs() As String

        ReadOnly Property TargetComputerPassword As String
        Property IsLicensed() As Boolean
        Property IsComputerScript() As Boolean

        Property TimeRecorder() As ITimeRecorder

        Property ShutdownInEffect As Boolean
        ReadOnly Property CanBeResumed As Boolean
        Sub TakeSnapshot()
        ''' <summary>
        ''' The Startup values use Integer ids, while the Target properties above expose their ids
        ''' as strings, so the two sets need converting when compared.
        ''' </summary>
        Property StartupComputerId() As Integer
        Property StartupClientId() As Integer
        Property StartupIsMasterScript() As Integer
        Property StartupIsComputerScript() As Integer
        Property StartupParams() As String
        Property StartupPendingScriptId() As Integer
        Property StartupScriptId() As Integer
        Property DebuggingInformation() As ScriptDebuggingInformation
        ReadOnly Property ScriptStackCount() As Integer

        ''' <summary>
        ''' Indicates the script instance ID running the active script 
        ''' </summary>
        ''' <remarks>
        ''' Set when the master is started and passed through to each child script (the slave's the master calls) </remarks>
        Property ScriptInstanceID As Integer

        ''' <summary>
        ''' This ScriptStackObject stack is separate from the step-index stack above;
        ''' PeekScriptStack reads the top entry without removing it, and PopScriptStack removes it.
        ''' </summary>
        Sub PushScriptStackObject(ByVal so As ScriptStackObject)
        Function PeekScriptStack() As ScriptStackObject
        Function PopScriptStack() As ScriptStackObject
    End Interface
End Namespace
