Namespace Scripting
''' <summary>
''' The scriptType codes of IScriptProcessorHost.QueueExcuteScript and
''' IPatchingHost.ExcuteScriptFile, numbered as the advanced instructions that run them.
''' </summary>
Public Enum ScriptTypes
    VBScript = 1
    Batch = 2
    Powershell = 3
    PowershellBypass = 4
End Enum
End Namespace
