' Adds a client-side .NET Remoting channel sink that encrypts outgoing calls through an
' IClientCrypto. The provider first builds the rest of the sink chain and wraps its result, so the
' secure sink sits in front of the next sink. For each request the sink adds an encrypted UTC
' TimeStamp header and replaces the body with an encrypted Base64 form. A response is decrypted
' and turned back into a stream only when a non-Nothing state reaches ProcessResponse. The '|'
' separator and the TimeStamp header name must match what SecureServerSink expects.
Imports System.IO
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Messaging
Imports MiriTix.Security.Interfaces
Imports MiriTix.Utilities

Namespace Remote
Public Class SecureClientSinkProvider
    Implements IClientChannelSinkProvider

    Private _nextProvider As IClientChannelSinkProvider
    Private ReadOnly _clientCrypto As IClientCrypto

    Public Sub New(clientCrypto As IClientCrypto)
        _clientCrypto = clientCrypto
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no next provider or it creates no sink, so this provider must
    ''' be followed by another in the chain to have any effect.
    ''' </summary>
    Public Function CreateSink(channel As IChannelSender, url As String, remoteChannelData As Object) As IClientChannelSink Implements IClientChannelSinkProvider.CreateSink
        Dim nextSink As IClientChannelSink = Nothing

        If _nextProvider IsNot Nothing Then
            nextSink = _nextProvider.CreateSink(channel, url, remoteChannelData)
        End If

        If nextSink IsNot Nothing Then
            Return New SecureClientSink(nextSink, _clientCrypto)
        End If
        Return Nothing
    End Function

    Public Property [Next] As IClientChannelSinkProvider Implements IClientChannelSinkProvider.Next
        Get
            Return _nextProvider
        End Get
        Set(value As IClientChannelSinkProvider)
            _nextProvider = value
        End Set
    End Property
End Class

Public Class SecureClientSink
    Inherits BaseChannelSinkWithProperties
    Implements IClientChannelSink

    ''' <summary>
    ''' Stays Nothing when the constructor argument is not an IClientChannelSink.
    ''' </summary>
    Private ReadOnly _nextClientChannelSink As IClientChannelSink = Nothing
    Private ReadOnly _cryptoHelper As IClientCrypto

    Public Overrides ReadOnly Property Properties As IDictionary Implements IChannelSinkBase.Properties
        Get
            Return MyBase.Properties
        End Get
    End Property

    Public Sub New(ByRef nextSink As Object, cryptoHelper As IClientCrypto)
        If TypeOf nextSink Is IClientChannelSink Then
            _nextClientChannelSink = DirectCast(nextSink, IClientChannelSink)
        End If

        _cryptoHelper = cryptoHelper
    End Sub

#Region "IClientChannelSink Members"

    Public ReadOnly Property NextChannelSink() As IClientChannelSink Implements IClientChannelSink.NextChannelSink
        Get
            Return _nextClientChannelSink
        End Get
    End Property

    ''' <summary>
    ''' Synchronous path: ProcessRequest replaces requestStream in place through its ByRef
    ''' parameter, so the next sink receives the encrypted stream and the encrypted TimeStamp
    ''' header.
    ''' </summary>
    Public Sub ProcessMessage(msg As IMessage, requestHeaders As ITransportHeaders, requestStream As Stream, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As Stream) Implements IClientChannelSink.ProcessMessage
        Dim state As Object = Nothing
        ProcessRequest(requestHeaders, requestStream)
        _nextClientChannelSink.ProcessMessage(msg, requestHeaders, requestStream, responseHeaders, responseStream)
        ProcessResponse(responseStream, state)
    End Sub

    Public Sub AsyncProcessRequest(sinkStack As IClientChannelSinkStack, msg As IMessage, headers As ITransportHeaders, stream As Stream) Implements IClientChannelSink.AsyncProcessRequest
        Dim state As Object = Nothing
        ProcessRequest(headers, stream)
        ' Pushing this sink with its state makes the channel call AsyncProcessResponse on this
        ' sink when the reply arrives.
        sinkStack.Push(Me, state)
        _nextClientChannelSink.AsyncProcessRequest(sinkStack, msg, headers, stream)
    End Sub

    Public Sub AsyncProcessResponse(sinkStack As IClientResponseChannelSinkStack, state As Object, headers As ITransportHeaders, stream As Stream) Implements IClientChannelSink.AsyncProcessResponse
        ProcessResponse(stream, state)
        sinkStack.AsyncProcessResponse(headers, stream)
    End Sub

    ''' <summary>
    ''' Creating the request stream is left to the next sink.
    ''' </summary>
    Public Function GetRequestStream(msg As IMessage, headers As ITransportHeaders) As Stream Implements IClientChannelSink.GetRequestStream
        Return _nextClientChannelSink.GetRequestStream(msg, headers)
    End Function

#End Region

    Private Sub ProcessRequest(ByRef headers As ITransportHeaders, ByRef stream As Stream)
        If headers IsNot Nothing Then
            ' Create TimeStamp Header
            Dim str As String = DateTime.Now.ToUniversalTime().ToString("u")
            ' The "u" format gives sortable UTC text ending in Z; the server decrypts and parses
            ' it back, and rejects it if that fails or the time falls outside its window.
            str = _cryptoHelper.Encrypt(str)

            headers("TimeStamp") = str
        End If

        If stream IsNot Nothing Then
            ' Convert the stream to a base64 string representation.
            Dim data As String = StreamHelper.GetBase64StringFromStream(stream, 4096, "|"c)
            ' The original stream is closed once it has been read, so it must not be used
            ' afterwards; the caller sees the replacement through the ByRef parameter.
            stream.Close()

            ' Encrypt the data
            data = _cryptoHelper.Encrypt(data)

            ' Convert the string back to a stream for the next sink to handle
            stream = StreamHelper.GetStreamFromASCIIString(data)
        End If
    End Sub

    Private Sub ProcessResponse(ByRef stream As Stream, state As Object)
        ' Decoding runs only when both state and stream are non-Nothing; otherwise the stream
        ' passes through untouched.
        If state IsNot Nothing AndAlso stream IsNot Nothing Then
            ' Convert response stream to String
            Dim data As String = StreamHelper.GetASCIIStringFromStream(stream, 4096)
            ' The '|' used when rebuilding must match the separator the server used when it built
            ' the Base64 text.
            stream.Close()

            ' Decrypt the data
            data = _cryptoHelper.Decrypt(data)

            ' Convert the string back to a stream for the next sink to handle
            stream = StreamHelper.GetStreamFromBase64MultipleString(data, "|"c)
        End If
    End Sub
End Class
End Namespace
