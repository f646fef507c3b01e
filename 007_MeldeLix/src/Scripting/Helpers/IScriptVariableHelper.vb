' Declares two passes that replace variables in a string: one using a given variable list, one
' using internal variables.
Imports System.Collections.Generic

Namespace Scripting.Helpers
    Public Interface IScriptVariableHelper
        Function ApplyConstantVariableReplacements(ByVal input As String, ByVal variableList As IDictionary(Of String, Object)) As String
        Function ApplyDynamicVariableReplacements(ByVal input As String, ByVal internalVariables As IDictionary(Of String, Object)) As String
    End Interface
End Namespace
