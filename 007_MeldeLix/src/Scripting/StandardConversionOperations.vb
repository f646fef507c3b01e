Namespace Scripting
''' <summary>
''' How many step parameters ScriptParameters.DoStandardConversion converts. A step has five
''' (Param1 to Param5), and All converts every one of them.
''' </summary>
Public Enum StandardConversionOperations
    All = 5
End Enum
End Namespace
