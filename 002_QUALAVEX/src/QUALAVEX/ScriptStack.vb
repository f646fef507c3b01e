' Keeps a last-in, first-out stack of ScriptStackObject entries on a plain object Stack, with
' helpers that build typed entries before pushing them. Each entry's ObjectType tag says which
' payload property (ObjectGuid, ObjectIdList, ObjectData or ObjectDataSet) holds its value.
Imports System.Data.SQLite
Imports System.Runtime.InteropServices

Namespace QUALAVEX
Public Class ScriptStack
    ''' <summary>
    ''' Untyped Stack; every push in this class adds a ScriptStackObject, which lets Peek and Pop
    ''' cast back with DirectCast.
    ''' </summary>
    Dim stackItems As New Stack()


    Public ReadOnly Property StackCount() As Integer
        Get
            Return stackItems.Count
        End Get
    End Property


    ''' <summary>
    ''' Peek and Pop throw InvalidOperationException when StackCount is zero, so callers check
    ''' StackCount first.
    ''' </summary>
    Public Function Peek() As ScriptStackObject
        Return DirectCast(stackItems.Peek(), ScriptStackObject)
    End Function

    Public Function Pop() As ScriptStackObject
        Return DirectCast(stackItems.Pop(), ScriptStackObject)
    End Function

    Public Sub PushRequestToken(g As Guid)
        Dim sso As New ScriptStackObject()
        With sso
            .ObjectType = ScriptStackObject.StackObjectTypes.RequestToken
            .ObjectGuid = g
        End With
        stackItems.Push(sso)
    End Sub

    ''' <summary>
    ''' The entry is tagged CallingScriptInformation, not NewScriptInformation, and csi goes into
    ''' ObjectData.
    ''' </summary>
    Public Sub PushCurrentScriptInformation(csi As String)
        Dim sso As ScriptStackObject = ScriptStackObject.CreateCurrentScriptInformationObject(csi)
        stackItems.Push(sso)
    End Sub

    Public Sub PushScriptStackObject(sso As ScriptStackObject)
        stackItems.Push(sso)
    End Sub


End Class

Public Class ScriptStackObject
    ''' <summary>
    ''' Members start at 1, so an entry whose ObjectType was never assigned reads as 0, which
    ''' matches no named member.
    ''' </summary>
    Public Enum StackObjectTypes
        RequestToken = 1
        ProcessList = 2
        NewScriptInformation = 3
        CallingScriptInformation = 4
        DataSetResult = 5
    End Enum
    Public Property ObjectType() As StackObjectTypes
    Public Property ObjectGuid() As Guid = New Guid
    Public Property ObjectIdList() As List(Of Integer) = Nothing
    Public Property ObjectData() As String = Nothing
    Public Property ObjectDataSet() As DataSet = Nothing

    Public Shared Function CreateRequestTokenObject(g As Guid) As ScriptStackObject
        Return Nothing
    End Function
    Public Shared Function CreateCurrentScriptInformationObject(scriptInfo As String) As ScriptStackObject
        Return New ScriptStackObject() With
        {
        .ObjectType = ScriptStackObject.StackObjectTypes.CallingScriptInformation,
        .ObjectData = scriptInfo
            }
    End Function
    Public Shared Function CreateDataSetObject(ds As DataSet) As ScriptStackObject
        Return New ScriptStackObject() With
        {
        .ObjectType = ScriptStackObject.StackObjectTypes.DataSetResult,
        .ObjectDataSet = ds
            }
    End Function
End Class
End Namespace
