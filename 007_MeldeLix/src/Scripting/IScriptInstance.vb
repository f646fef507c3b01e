' Describes the running state of one script, which a host drives step by step. It tracks the
' current and next step index and a stack of step indices for calls into subscripts. It also holds
' a separate stack of ScriptStackObject entries. Variables live in two scopes, internal and
' script, each readable, listable and exportable to or importable from a Hashtable. The instance
' also carries the target computer's ids and OS, the startup values it was launched with, and
' outcome calls that mark the script finished or failed.
Namespace Scripting
    Public Interface IScriptInstance
        Property CurrentToken As String

        ReadOnly Property CurrentScriptId As Int32

        ReadOnly Property CurrentFunctionId As Int32

        ReadOnly Property LoggingScriptId As Int32

        ReadOnly Property MasterScriptGuid As System.Guid

        Property ScriptTheadId As Int32

        Property CurrentScriptGuid As System.Guid

        Property CurrentStepIndex As Int32

        Property NextStepIndex As Int32

        ''' <summary>
        ''' Pairs with PopScriptCallStepIndex to save and restore where execution continues after a
        ''' call.
        ''' </summary>
        Sub PushScriptCallStepIndex(ByVal stepIndex As Int32)

        Function PopScriptCallStepIndex() As Int32

        Property CurrentFunctionType As PackedScript.FunctionTypes

        Function GetInternalVariableValue(ByVal variableName As String) As Object

        Function GetScriptVariableValue(ByVal variableName As String) As Object

        Sub SetInternalVariableValue(ByVal variableName As String, ByVal value As Object)

        ''' <summary>
        ''' Unlike SetInternalVariableValue, setting a script variable is given the host, as is
        ''' ImportScriptVariables.
        ''' </summary>
        Sub SetScriptVariableValue(ByVal variableName As String, ByVal value As Object, ByVal host As IScriptProcessingUnitHost)

        Function GetAllInternalVariableNames() As List(Of String)

        Function GetAllScriptVariableNames() As List(Of String)

        Function HasInternalVariable(ByVal variableName As String) As Boolean

        Function HasScriptVariable(ByVal variableName As String) As Boolean

        ''' <summary>
        ''' The two Hashtable exports pair with ImportInternalVariables and ImportScriptVariables
        ''' for moving variable state between instances or snapshots.
        ''' </summary>
        Function GetInternalVariablesAsHashtable() As Hashtable

        Function GetScriptVariablesAsHashtable() As Hashtable

        Sub ImportInternalVariables(ByVal h As Hashtable)

        Sub ImportScriptVariables(ByVal h As Hashtable, ByVal host As IScriptProcessingUnitHost)

        ''' <summary>
        ''' Both MarkScriptAsFinished and FailScript report their outcome as a Boolean.
        ''' </summary>
        Function MarkScriptAsFinished() As Boolean

        Function FailScript() As Boolean

        Function FindLabelIndex(ByVal label As String) As Int32

        Function DoVariableReplacements(ByVal orignalString As String) As String

        Sub AddScriptLogMessage(ByVal message As String)

        Sub IndicateLongProcessFinished()

        Sub IndicateAynchronousStepFinished(ByVal result As ScriptFunctionResult)

        ''' <summary>
        ''' Takes the jump as one string rather than a step index. FindLabelIndex maps a label to an
        ''' index.
        ''' </summary>
        Function JumpToLabel(ByVal jumpInformation As String) As Boolean

        Function CanSubscriptBeCalled() As Boolean

        ReadOnly Property TargetComputerId As String

        ReadOnly Property TargetLocationId As String

        ReadOnly Property TargetClientId As String

        ReadOnly Property IsTargetOs64Bit As Boolean

        Property TargetOs As String

        ReadOnly Property TargetComputerPassword As String

        Property IsLicensed As Boolean

        Property IsComputerScript As Boolean

        Property TimeRecorder As ITimeRecorder

        Property ShutdownInEffect As Boolean

        ReadOnly Property CanBeResumed As Boolean

        Sub TakeSnapshot()

        Property StartupComputerId As Int32

        Property StartupClientId As Int32

        ''' <summary>
        ''' The startup flags are typed Int32, not Boolean, unlike IsComputerScript.
        ''' </summary>
        Property StartupIsMasterScript As Int32

        Property StartupIsComputerScript As Int32

        Property StartupParams As String

        Property StartupPendingScriptId As Int32

        Property StartupScriptId As Int32

        Property DebuggingInformation As ScriptDebuggingInformation

        ReadOnly Property ScriptStackCount As Int32

        Property ScriptInstanceID As Int32

        Sub PushScriptStackObject(ByVal so As ScriptStackObject)

        Function PeekScriptStack() As ScriptStackObject

        Function PopScriptStack() As ScriptStackObject
    End Interface
End Namespace
