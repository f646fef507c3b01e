Imports System.Runtime.InteropServices

Namespace QUALAVEX
''' <summary>
''' The Windows Event Log ("Crimson") API of wevtapi.dll, Windows Vista and later. Each call sets
''' the last Win32 error, which LastError reads.
''' </summary>
Public NotInheritable Class clsCrimsonEventLog
    ''' <summary>
    ''' Called for each event of a subscription: action 0 is an error, 1 an event to deliver.
    ''' </summary>
    Public Delegate Function EventSubscribeCallback(ByVal action As Integer, ByVal context As IntPtr, ByVal eventPtr As IntPtr) As Integer

    ''' <summary>
    ''' A session or enumerator handle as the API takes it; 0 is the local computer.
    ''' </summary>
    Public Structure EventSafeHandle
        Public Handle As IntPtr
    End Structure

    Public Enum EventQueryFlags
        EvtQueryChannelPath = &H1
        EvtQueryReverseDirection = &H200
    End Enum

    Public Enum EventRenderFlags
        EvtRenderEventValues = 0
        EvtRenderEventXml = 1
    End Enum

    Public Enum EventFormatMessageFlags
        EvtFormatMessageEvent = 1
    End Enum

    Public NotInheritable Class EventSubscribeFlags
        Public Enum EVT_SUBSCRIBE_FLAG
            EvtSubscribeToFutureEvents = 1
        End Enum
    End Class

    Public Declare Unicode Function EventQuery Lib "wevtapi.dll" Alias "EvtQuery" (ByVal session As IntPtr, ByVal path As String, ByVal query As String, ByVal flags As EventQueryFlags) As IntPtr

    Public Declare Unicode Function EventNext Lib "wevtapi.dll" Alias "EvtNext" (ByVal resultSet As IntPtr, ByVal eventArraySize As Integer, <Out()> ByVal events() As IntPtr, ByVal timeout As Integer, ByVal flags As Integer, ByRef returned As Integer) As Boolean

    Public Declare Unicode Function EventRender Lib "wevtapi.dll" Alias "EvtRender" (ByVal context As IntPtr, ByVal fragment As IntPtr, ByVal flags As Integer, ByVal bufferSize As Integer, <Out()> ByVal buffer() As Byte, ByRef bufferUsed As Integer, ByRef propertyCount As Integer) As Boolean

    Public Declare Unicode Function EventClose Lib "wevtapi.dll" Alias "EvtClose" (ByVal handle As IntPtr) As Boolean

    Public Declare Unicode Function EventSubscribe Lib "wevtapi.dll" Alias "EvtSubscribe" (ByVal session As EventSafeHandle, ByVal signalEvent As IntPtr, ByVal channelPath As String, ByVal query As String, ByVal bookmark As IntPtr, ByVal context As IntPtr, ByVal callback As EventSubscribeCallback, ByVal flags As EventSubscribeFlags.EVT_SUBSCRIBE_FLAG) As IntPtr

    Public Declare Unicode Function EventOpenChannelEnum Lib "wevtapi.dll" Alias "EvtOpenChannelEnum" (ByVal session As EventSafeHandle, ByVal flags As Integer) As IntPtr

    Public Declare Unicode Function EventNextChannelPath Lib "wevtapi.dll" Alias "EvtNextChannelPath" (ByVal channelEnum As EventSafeHandle, ByVal bufferSize As Integer, ByVal buffer As Text.StringBuilder, ByRef bufferUsed As Integer) As Boolean

    Public Declare Unicode Function EventOpenPublisherMetadata Lib "wevtapi.dll" Alias "EvtOpenPublisherMetadata" (ByVal session As IntPtr, ByVal publisherId As String, ByVal logFilePath As IntPtr, ByVal locale As Integer, ByVal flags As Integer) As IntPtr

    Public Declare Unicode Function EventFormatMessage Lib "wevtapi.dll" Alias "EvtFormatMessage" (ByVal publisherMetadata As IntPtr, ByVal eventHandle As IntPtr, ByVal messageId As Integer, ByVal valueCount As Integer, ByVal values As IntPtr, ByVal flags As Integer, ByVal bufferSize As Integer, ByVal buffer As Text.StringBuilder, ByRef bufferUsed As Integer) As Boolean

    Public Shared Function LastError() As Integer
        Return Marshal.GetLastWin32Error()
    End Function
End Class
End Namespace
