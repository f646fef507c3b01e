Imports System.Net
Imports System.Runtime.InteropServices

Namespace QUALAVEX
    ''' <summary>
    ''' A connection to a network share under the given credentials, held until Dispose. Windows'
    ''' refusal comes as a Win32Exception.
    ''' </summary>
    Public Class NetworkConnection
        Implements IDisposable

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Class NetResource
            Public Scope As Integer
            ''' <summary>
            ''' RESOURCETYPE_DISK.
            ''' </summary>
            Public ResourceType As Integer = 1
            Public DisplayType As Integer
            Public Usage As Integer
            Public LocalName As String
            Public RemoteName As String
            Public Comment As String
            Public Provider As String
        End Class

        Private Declare Unicode Function WNetAddConnection2 Lib "mpr.dll" (ByVal resource As NetResource, ByVal password As String, ByVal userName As String, ByVal flags As Integer) As Integer
        Private Declare Unicode Function WNetCancelConnection2 Lib "mpr.dll" (ByVal name As String, ByVal flags As Integer, ByVal force As Boolean) As Integer

        Private ReadOnly share As String

        Public Sub New(ByVal share As String, ByVal credentials As NetworkCredential)
            Me.share = share
            Dim userName As String = If(String.IsNullOrEmpty(credentials.Domain), credentials.UserName, credentials.Domain & "\" & credentials.UserName)
            Dim result As Integer = WNetAddConnection2(New NetResource With {.RemoteName = share}, credentials.Password, userName, 0)
            If result <> 0 Then Throw New ComponentModel.Win32Exception(result)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            WNetCancelConnection2(share, 0, True)
        End Sub

        ''' <summary>
        ''' Disconnects a mapped drive such as "X:"; True when Windows did.
        ''' </summary>
        Public Shared Function UnMapDrive(ByVal drive As String) As Boolean
            Return WNetCancelConnection2(drive, 0, True) = 0
        End Function
    End Class
End Namespace
