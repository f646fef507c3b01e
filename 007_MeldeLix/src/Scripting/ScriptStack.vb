' Last-in, first-out store of ScriptStackObject entries, built on a non-generic
' System.Collections.Stack. All three push methods accept or build only ScriptStackObject, so Peek
' and Pop can convert their Object results back to that type.
Namespace Scripting
Public Class ScriptStack
    Private _scriptStack As New Stack

    Public ReadOnly Property StackCount As Integer
        Get
            Return _scriptStack.Count
        End Get
    End Property

    ''' <summary>
    ''' Peek leaves the stack as it is. Both Peek and Pop throw InvalidOperationException when
    ''' StackCount is zero, so callers should check it first.
    ''' </summary>
    Public Function Peek() As ScriptStackObject
        Return _scriptStack.Peek
    End Function

    Public Function Pop() As ScriptStackObject
        Return _scriptStack.Pop()
    End Function

    Public Sub PushRequestToken(ByVal g As Guid)
        Dim sso As New ScriptStackObject
        sso.ObjectType = ScriptStackObject.StackObjectTypes.RequestToken
        sso.ObjectGuid = g
        _scriptStack.Push(sso)
    End Sub

    Public Sub PushCurrentScriptInformation(ByVal csi As String)
        Dim sso As ScriptStackObject
        sso = ScriptStackObject.CreateCurrentScriptInformationObject(csi)
        _scriptStack.Push(sso)
    End Sub

    Public Sub PushScriptStackObject(ByVal sso As ScriptStackObject)
        _scriptStack.Push(sso)
    End Sub

End Class
End Namespace
