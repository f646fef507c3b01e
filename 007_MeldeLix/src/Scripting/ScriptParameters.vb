' Keeps a script step's raw parameter strings next to their variable-expanded forms.
' DoStandardConversion fills ProcessedParameters in order, and SafeGetProcessedParameter reads
' from it, falling back to expanding the raw value and then to an empty string.
Namespace Scripting
Public Class ScriptParameters

    Public Property OriginalParameters As New List(Of String)
    Public Property ProcessedParameters As New List(Of String)

    Public Sub DoStandardConversion(ByVal si As IScriptInstance, ByVal numberOfParameters As Integer)
        For i As Integer = 0 To numberOfParameters - 1
            ' Indices past the end of OriginalParameters are skipped, so ProcessedParameters can
            ' end up shorter than numberOfParameters.
            If OriginalParameters.Count > i Then
                Dim p1 As String = si.DoVariableReplacements(OriginalParameters.Item(i))
                ' A second replacement pass expands variables whose values themselves hold
                ' variable references. Only one such level of nesting is resolved.
                Dim p2 As String = si.DoVariableReplacements(p1)
                Me.ProcessedParameters.Add(p2)
            End If
        Next
    End Sub

    Public Function SafeGetProcessedParameter(ByVal si As IScriptInstance, ByVal index As Integer) As String
        If index < Me.ProcessedParameters.Count Then
            Return Me.ProcessedParameters.Item(index)
        ElseIf index < Me.OriginalParameters.Count Then
            Return si.DoVariableReplacements(Me.OriginalParameters.Item(index))
        Else
            Return ""
        End If
    End Function


End Class
End Namespace
