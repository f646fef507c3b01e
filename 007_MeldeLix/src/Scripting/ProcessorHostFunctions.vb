Namespace Scripting
''' <summary>
''' What the steps that act on a computer share: the host's IScriptProcessorHost, the computer the
''' script targets, and the step result of a queue request.
''' </summary>
Friend Module ScriptFunctionHelpers
    Public Function Processor(ByVal host As IScriptProcessingUnitHost) As IScriptProcessorHost
        Dim result As IScriptProcessorHost = TryCast(host, IScriptProcessorHost)
        If result Is Nothing Then Throw New InvalidOperationException("The script host does not act on computers.")
        Return result
    End Function

    Public Function TargetComputer(ByVal scriptInstance As IScriptInstance) As Integer
        Return CInt(Val(scriptInstance.TargetComputerId))
    End Function

    ''' <summary>
    ''' Succeeded gives a success; anything else fails the step with the request's message.
    ''' </summary>
    Public Function ToStepResult(ByVal request As ScriptQueueRequestResult) As ScriptFunctionResult
        If request.QueueResult = ScriptQueueRequestResult.QueueResults.Succeeded Then Return ScriptFunctionResult.CreateSuccessResult()
        Return ScriptFunctionResult.CreateFailureResult(CStr(request.ResultObject))
    End Function
End Module

''' <summary>
''' Returns TRUE if the file exists/does not exist: the value compared is the file name (Param1)
''' when the file exists and empty when it does not, so comparer 0 (Exists) or 1 (Missing) decides.
''' </summary>
Public Class InitialFileCheckFunction
    Inherits ComparisonCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialFileCheck, False)
    End Sub

    Protected Sub New(ByVal functionIdentifier As Integer, ByVal isBodyStep As Boolean)
        MyBase.New(functionIdentifier, isBodyStep)
    End Sub

    Protected Overrides Function GetCheckedValue(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Dim fileName As String = scriptParameters.ProcessedParameters(0)
        Dim check As ScriptQueueRequestResult = ScriptFunctionHelpers.Processor(host).QueueFileExistsCheck(fileName, ScriptFunctionHelpers.TargetComputer(scriptInstance))
        Return If(check.QueueResult = ScriptQueueRequestResult.QueueResults.Succeeded, fileName, "")
    End Function
End Class

''' <summary>
''' Check if the file exists or does not exist, and jump as Param4 says.
''' </summary>
Public Class IfFileCheckFunction
    Inherits InitialFileCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.IfFileCheck, True)
    End Sub
End Class

''' <summary>
''' Returns TRUE if the registry value matches the given data. Param1 is the value's path,
''' "HKEY_LOCAL_MACHINE\Software\Key\Value"; the value read (empty when there is none) is compared
''' and kept in %registryresult%.
''' </summary>
Public Class InitialRegistryCheckFunction
    Inherits ComparisonCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialRegistryCheck, False)
    End Sub

    Protected Sub New(ByVal functionIdentifier As Integer, ByVal isBodyStep As Boolean)
        MyBase.New(functionIdentifier, isBodyStep)
    End Sub

    Protected Overrides Function GetCheckedValue(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Dim key As String = ScriptUtilities.ConvertScriptRegsitryParameterToCommandRegistryParameter(scriptParameters.ProcessedParameters(0), scriptInstance)
        Dim read As ScriptQueueRequestResult = ScriptFunctionHelpers.Processor(host).QueueGetRegistry(key, ScriptFunctionHelpers.TargetComputer(scriptInstance))
        Dim value As String = If(read.QueueResult = ScriptQueueRequestResult.QueueResults.Succeeded, CStr(read.ResultObject), "")
        scriptInstance.SetInternalVariableValue(PackedScript.IV_REGISTRY_RESULT, value)
        Return value
    End Function
End Class

''' <summary>
''' The registry check as a body step, jumping as Param4 says.
''' </summary>
Public Class IfRegistryCheckFunction
    Inherits InitialRegistryCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.IfRegistryCheck, True)
    End Sub
End Class

''' <summary>
''' Returns TRUE if the process is running: the value compared is the process name (Param1) while
''' one runs and empty otherwise. The host has no request for this, so it is checked only where the
''' host runs on the target computer itself.
''' </summary>
Public Class InitialProcessExistsFunction
    Inherits ComparisonCheckFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialProcessExists, False)
    End Sub

    Protected Sub New(ByVal functionIdentifier As Integer, ByVal isBodyStep As Boolean)
        MyBase.New(functionIdentifier, isBodyStep)
    End Sub

    Protected Overrides Function GetCheckedValue(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        If Not ScriptFunctionHelpers.Processor(host).IsRunLocally() Then Throw New NotSupportedException("Processes are checked only on the host's own computer.")
        Dim processName As String = scriptParameters.ProcessedParameters(0)
        Return If(Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(processName)).Length > 0, processName, "")
    End Function
End Class

''' <summary>
''' The process check as a body step, jumping as Param4 says.
''' </summary>
Public Class IfProcessExistsFunction
    Inherits InitialProcessExistsFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.IfProcessExists, True)
    End Sub
End Class

''' <summary>
''' End Process Param1 on the currently targeted computer.
''' </summary>
Public Class ProcessKillFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ProcessKill)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionHelpers.ToStepResult(ScriptFunctionHelpers.Processor(host).QueueProcessKillRequest(scriptParameters.ProcessedParameters(0), ScriptFunctionHelpers.TargetComputer(scriptInstance)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Process")
    End Function
End Class

''' <summary>
''' Delete file Param1 on the targeted computer.
''' </summary>
Public Class FileDeleteFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.FileDelete)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionHelpers.ToStepResult(ScriptFunctionHelpers.Processor(host).QueueFileDeleteRequest(scriptParameters.ProcessedParameters(0), ScriptFunctionHelpers.TargetComputer(scriptInstance)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "File")
    End Function
End Class

''' <summary>
''' Save the text in Param2 to the file Param1 on the target computer.
''' </summary>
Public Class FileWriteTextFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.FileWriteText)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionHelpers.ToStepResult(ScriptFunctionHelpers.Processor(host).QueueFileWriteData(scriptParameters.ProcessedParameters(0), scriptParameters.ProcessedParameters(1), ScriptFunctionHelpers.TargetComputer(scriptInstance)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "File", "Text")
    End Function
End Class

''' <summary>
''' Download the file at the address in Param1 and save it as Param2 on the target computer.
''' </summary>
Public Class FileDownloadUrlSiteFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.FileDownloadUrlSite)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Return ScriptFunctionHelpers.ToStepResult(ScriptFunctionHelpers.Processor(host).QueueDownloadFile(scriptParameters.ProcessedParameters(0), scriptParameters.ProcessedParameters(1), ScriptFunctionHelpers.TargetComputer(scriptInstance)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Url", "File")
    End Function
End Class

''' <summary>
''' Write the registry value whose path is Param1 ("HKEY_LOCAL_MACHINE\Software\Key\Value") with the
''' data in Param2; Param3 is the value's type as a RegistryValueKind number, 0 or empty for a
''' string.
''' </summary>
Public Class RegistrySetValueFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.RegistrySetValue)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim key As String = ScriptUtilities.ConvertScriptRegsitryParameterToCommandRegistryParameter(scriptParameters.ProcessedParameters(0), scriptInstance)
        Return ScriptFunctionHelpers.ToStepResult(ScriptFunctionHelpers.Processor(host).QueueSetRegistry(key, scriptParameters.ProcessedParameters(1), CInt(Val(scriptParameters.ProcessedParameters(2))), ScriptFunctionHelpers.TargetComputer(scriptInstance)))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Registry", "Data", "Type")
    End Function
End Class

''' <summary>
''' Execute the shell command in Param1 in the background, through the computer's command
''' interpreter. Its output is stored in %shellresult%.
''' </summary>
Public Class ShellFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.Shell)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim shell As ScriptQueueRequestResult = ScriptFunctionHelpers.Processor(host).QueueShellCommand(scriptParameters.ProcessedParameters(0), "", ScriptFunctionHelpers.TargetComputer(scriptInstance))
        scriptInstance.SetInternalVariableValue(PackedScript.IV_SHELL_RESULT, ScriptUtilities.NormalizeShellResponse(CStr(shell.ResultObject)))
        Return ScriptFunctionHelpers.ToStepResult(shell)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Command")
    End Function
End Class

''' <summary>
''' Runs the PowerShell command in Param1 (ScriptUtilities.CreatePowershellCommand) through the
''' host's shell and stores its output, without PowerShell's CLIXML, in %powershellresult%.
''' </summary>
Public Class PowershellCommandFunction
    Inherits ScriptFunctionBase

    Private ReadOnly _asAdmin As Boolean

    Public Sub New()
        Me.New(PackedScript.FunctionIdentifiers.PowershellCommand, False)
    End Sub

    Protected Sub New(ByVal functionIdentifier As Integer, ByVal asAdmin As Boolean)
        MyBase.New(functionIdentifier)
        _asAdmin = asAdmin
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim command As String = ScriptUtilities.CreatePowershellCommand(scriptParameters.ProcessedParameters(0), _asAdmin)
        Dim shell As ScriptQueueRequestResult = ScriptFunctionHelpers.Processor(host).QueueShellCommand(command, "", ScriptFunctionHelpers.TargetComputer(scriptInstance))
        scriptInstance.SetInternalVariableValue(PackedScript.IV_POWERSHELL_RESULT, ScriptUtilities.CleansePowershellResponse(CStr(shell.ResultObject)))
        Return ScriptFunctionHelpers.ToStepResult(shell)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Command")
    End Function
End Class

''' <summary>
''' The PowerShell command run through the computer's Cmd.exe.
''' </summary>
Public Class PowershellCommandAsAdminFunction
    Inherits PowershellCommandFunction

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.PowershellCommandAsAdmin, True)
    End Sub
End Class

''' <summary>
''' Create the local file Param3 holding the script text in Param2 (an empty Param2 runs the file as
''' it is) and execute it with the parameters in Param4. Param1 is its ScriptTypes number. The file
''' is stored in %invokedscript% and the script's output in the variable Param5 names.
''' </summary>
Public Class ExecuteScriptFileFunction
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ExecuteScript)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim processor As IScriptProcessorHost = ScriptFunctionHelpers.Processor(host)
        Dim computerId As Integer = ScriptFunctionHelpers.TargetComputer(scriptInstance)
        Dim fileName As String = scriptParameters.ProcessedParameters(2)
        If scriptParameters.ProcessedParameters(1) <> "" Then
            Dim written As ScriptQueueRequestResult = processor.QueueFileWriteData(fileName, scriptParameters.ProcessedParameters(1), computerId)
            If written.QueueResult <> ScriptQueueRequestResult.QueueResults.Succeeded Then Return ScriptFunctionHelpers.ToStepResult(written)
        End If
        scriptInstance.SetInternalVariableValue(PackedScript.IV_INVOKED_SCRIPT, fileName)
        Dim run As ScriptQueueRequestResult = processor.QueueExcuteScript(CInt(scriptParameters.ProcessedParameters(0)), fileName, scriptParameters.ProcessedParameters(3), 1, computerId)
        If scriptParameters.OriginalParameters(4) <> "" Then
            scriptInstance.SetScriptVariableValue(ScriptUtilities.ConvertToScriptVariableName(scriptParameters.OriginalParameters(4)), CStr(run.ResultObject), host)
        End If
        Return ScriptFunctionHelpers.ToStepResult(run)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Type", "", "File", "Parameters", "Variable")
    End Function
End Class
End Namespace
