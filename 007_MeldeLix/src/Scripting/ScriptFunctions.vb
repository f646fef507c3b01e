Namespace Scripting
''' <summary>
''' The IF check that always holds: a script's IF section starts with it to run its Then section.
''' </summary>
Public Class InitialIfTrueFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialIfTrue)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return "If True"
    End Function
End Class

''' <summary>
''' A check that compares a value with Param3 by the comparer number in Param2 (0 Exists to 11 Not In
''' Set, see PackedScript.DoComparison). In the IF section its result picks the Then or the Else
''' section. As a body step it jumps to Param4 through ScriptUtilities.HandleIfJumpScenarios when
''' the comparison holds (or, with "!", when it does not) and the script goes on either way.
''' </summary>
Public MustInherit Class ComparisonCheckFunction
    Inherits ScriptFunctionBase

    Private ReadOnly _isBodyStep As Boolean

    Protected Sub New(ByVal functionIdentifier As Integer, ByVal isBodyStep As Boolean)
        MyBase.New(functionIdentifier)
        _isBodyStep = isBodyStep
    End Sub

    ''' <summary>
    ''' The value compared: Param1 itself, or what Param1 names on the target computer.
    ''' </summary>
    Protected MustOverride Function GetCheckedValue(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim value As String = GetCheckedValue(host, scriptInstance, scriptParameters)
        Dim result As ScriptFunctionResult = ScriptFunctionResult.CreateSuccessResult()
        If Not PackedScript.DoComparison(value, scriptParameters.ProcessedParameters(1), scriptParameters.ProcessedParameters(2)) Then
            result = ScriptFunctionResult.CreateFailureResult("The check did not hold for: " & value)
        End If
        If Not _isBodyStep Then Return result
        ' A jump to "" ends the script, which must then not be advanced again.
        Return ScriptFunctionResult.CreateSuccessResult(ScriptUtilities.HandleIfJumpScenarios(scriptInstance, result, scriptParameters.ProcessedParameters(3)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Value", "Comparer", "Data", If(_isBodyStep, "Jump", ""))
    End Function
End Class

''' <summary>
''' Compares a variable to a given value: Param1 holds the variable, e.g. "@count@".
''' </summary>
Public Class InitialVariableCheckFunction
    Inherits ComparisonCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialVariableCheck, False)
    End Sub

    Protected Sub New(ByVal functionIdentifier As Integer, ByVal isBodyStep As Boolean)
        MyBase.New(functionIdentifier, isBodyStep)
    End Sub

    Protected Overrides Function GetCheckedValue(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return scriptParameters.ProcessedParameters(0)
    End Function
End Class

''' <summary>
''' Compares a variable to the specified data and skips to Param4 if the result is TRUE.
''' </summary>
Public Class VariableCheckFunction
    Inherits InitialVariableCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.VariableCheck, True)
    End Sub
End Class

''' <summary>
''' Set a script variable: Param3 names it (taken as written, "x" or "@x@"), Param2 is the value,
''' and Param1 says what Param2 is: 0 or empty the value itself, 1 a file whose contents are read
''' on the target computer.
''' </summary>
Public Class VariableSetFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.VariableSet)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim value As String = scriptParameters.ProcessedParameters(1)
        Select Case scriptParameters.ProcessedParameters(0)
            Case "", "0"
            Case "1"
                Dim read As ScriptQueueRequestResult = ScriptFunctionHelpers.Processor(host).QueueFileGetContents(value, ScriptFunctionHelpers.TargetComputer(scriptInstance))
                If read.QueueResult <> ScriptQueueRequestResult.QueueResults.Succeeded Then Return ScriptFunctionHelpers.ToStepResult(read)
                value = CStr(read.ResultObject)
            Case Else
                Return ScriptFunctionResult.CreateFailureResult("Unknown kind of value: " & scriptParameters.ProcessedParameters(0))
        End Select
        scriptInstance.SetScriptVariableValue(ScriptUtilities.ConvertToScriptVariableName(scriptParameters.OriginalParameters(2)), value, host)
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Kind", "Value", "Variable")
    End Function
End Class

''' <summary>
''' Performs basic Math on Param1 (EquationEvaluator: + - * / and brackets) and stores the result in
''' %mathresult% and in the script variable Param2 names, when it names one.
''' </summary>
Public Class ScriptMathFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptMath)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim result As String = New Utilities.EquationEvaluator().Evaluate(scriptParameters.ProcessedParameters(0)).ToString()
        scriptInstance.SetInternalVariableValue(PackedScript.IV_MATH_RESULT, result)
        If scriptParameters.OriginalParameters(1) <> "" Then
            scriptInstance.SetScriptVariableValue(ScriptUtilities.ConvertToScriptVariableName(scriptParameters.OriginalParameters(1)), result, host)
        End If
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Expression", "Variable")
    End Function
End Class

''' <summary>
''' Writes Param1 as an informational entry to the script log.
''' </summary>
Public Class ScriptLogMessageFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptLogMessage)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        scriptInstance.AddScriptLogMessage(scriptParameters.ProcessedParameters(0))
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Message")
    End Function
End Class

''' <summary>
''' A remark that is not executed; with Param1 starting with ":" it is a label the jumps find.
''' </summary>
Public Class ScriptNoteFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptNote)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Note")
    End Function
End Class

''' <summary>
''' Skips steps forward or backward: to the label in Param1, or by the number of steps it gives.
''' </summary>
Public Class ScriptGotoFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptGoto)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionResult.CreateSuccessResult(scriptInstance.JumpToLabel(scriptParameters.ProcessedParameters(0)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Label")
    End Function
End Class

''' <summary>
''' Jumps to the label in Param1; a later Script Return comes back to the step after this one.
''' </summary>
Public Class ScriptCallFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptCall)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim returnIndex As Integer = scriptInstance.NextStepIndex
        Dim advance As Boolean = scriptInstance.JumpToLabel(scriptParameters.ProcessedParameters(0))
        scriptInstance.PushScriptCallStepIndex(returnIndex)
        Return ScriptFunctionResult.CreateSuccessResult(advance)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Label")
    End Function
End Class

''' <summary>
''' Returns to the step after the last Script Call; with no call to return to, the step fails.
''' </summary>
Public Class ScriptReturnFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptReturn)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim returnIndex As Integer = scriptInstance.PopScriptCallStepIndex()
        If returnIndex < 0 Then Return ScriptFunctionResult.CreateFailureResult("No script call to return to.")
        scriptInstance.NextStepIndex = returnIndex
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return "Return"
    End Function
End Class

''' <summary>
''' Ends the script as a normal exit: with success, or back in the script that called it.
''' </summary>
Public Class ScriptExitFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptExit)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        ' Returning to a caller already moves it on, so the step does not advance again.
        scriptInstance.MarkScriptAsFinished()
        Return ScriptFunctionResult.CreateSuccessResult(False)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return "Exit"
    End Function
End Class

''' <summary>
''' Exits the script with the failure status; a subscript returns to the script that called it.
''' </summary>
Public Class ScriptExitWithErrorFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptExitWithError)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        scriptInstance.FailScript()
        Return ScriptFunctionResult.CreateSuccessResult(False)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return "Exit With Error"
    End Function
End Class

''' <summary>
''' Pauses the script for the seconds in Param1. The step waits asynchronously, so the processing
''' unit goes on with its other scripts meanwhile.
''' </summary>
Public Class ScriptSleepFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptSleep)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim seconds As Integer = CInt(scriptParameters.ProcessedParameters(0))
        Task.Delay(seconds * 1000).ContinueWith(Sub(t) scriptInstance.IndicateAynchronousStepFinished(ScriptFunctionResult.CreateSuccessResult()))
        Return ScriptFunctionResult.CreateStillProcessingResult(token)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Seconds")
    End Function
End Class

''' <summary>
''' Runs the script whose id is in Param1 as a subscript, through the engine's CallingScript path
''' and the host's LoadScript. Param2 "1" fails the step when the host cannot load the script;
''' otherwise the step is skipped then.
''' </summary>
Public Class ScriptRunFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptRun)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        If Not scriptInstance.CanSubscriptBeCalled() Then Return ScriptFunctionResult.CreateFailureResult("Scripts are nested too deep.")
        Return ScriptFunctionResult.CreateCallScriptResult(scriptParameters.ProcessedParameters(0), "", scriptParameters.ProcessedParameters(1) = "1")
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Script", "Fail If Missing")
    End Function
End Class
End Namespace
