' Holds one trace entry: whether it is an error, its message text and the local time when it was
' created.
Option Strict On
Option Explicit On
Option Infer Off
Imports System
Imports System.Runtime.Remoting
Imports System.Security.Permissions
Namespace QUALAVEX
Public Class TraceItem
    Public IsError As Boolean
    Public Message As String
    Public EventDateTime As DateTime = New DateTime

    Public Sub New(isErr As Boolean, msg As String)
        IsError = isErr
        Message = msg
        EventDateTime = DateTime.Now
    End Sub

    Public Sub New(isErr As Boolean, msgFormat As String, ParamArray args As Object())
        IsError = isErr
        ' String.Format throws a FormatException when msgFormat refers to more arguments than args
        ' supplies.
        Message = String.Format(msgFormat, args)
        EventDateTime = DateTime.Now
    End Sub

End Class 'TraceItem

End Namespace
