' Adds the server-side counterpart of the client sink: it checks and decrypts incoming requests
' before passing them on, and can encrypt responses on the way back. The provider wraps whatever
' sink the next provider creates. For each request the sink requires an encrypted TimeStamp header
' from the last five minutes, then decrypts the body and rebuilds a plain stream from its
' '|'-separated Base64 text, raising RemotingException on any failure. ProcessResponse re-encodes
' a response only when it receives a non-Nothing state and stream, either right after a Complete
' synchronous call or through AsyncProcessResponse.
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Messaging
Imports MiriTix.Security.Interfaces
Imports MiriTix.Utilities

Namespace Remote
Public Class SecureServerSinkProvider
    Implements IServerChannelSinkProvider

    Private _nextProvider As IServerChannelSinkProvider

    Private ReadOnly _clientCrypto As IClientCrypto

    Public Sub New(clientCrypto As IClientCrypto)
        _clientCrypto = clientCrypto
    End Sub

    Public Property [Next] As IServerChannelSinkProvider Implements IServerChannelSinkProvider.Next
        Get
            Return _nextProvider
        End Get
        Set(value As IServerChannelSinkProvider)
            _nextProvider = value
        End Set
    End Property

    ''' <summary>
    ''' Adds nothing to the channel data.
    ''' </summary>
    Public Sub GetChannelData(channelData As IChannelDataStore) Implements IServerChannelSinkProvider.GetChannelData
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no next provider or it creates no sink, so the secure sink is
    ''' added only in front of an existing sink.
    ''' </summary>
    Public Function CreateSink(channel As IChannelReceiver) As IServerChannelSink Implements IServerChannelSinkProvider.CreateSink
        Dim sink As IServerChannelSink = Nothing
        Dim theNextSink As IServerChannelSink = Nothing

        If _nextProvider IsNot Nothing Then
            sink = _nextProvider.CreateSink(channel)
            If sink IsNot Nothing Then
                theNextSink = New SecureServerSink(sink, _clientCrypto)
            End If
        End If
        Return theNextSink
    End Function
End Class

'========================= NEXT CLASS ===========================
Public Class SecureServerSink
    Inherits BaseChannelSinkWithProperties
    Implements IServerChannelSink

#Region " Private members "

    Private ReadOnly _nextServerChannelSink As IServerChannelSink
    Private ReadOnly _cryptoHelper As IClientCrypto

#End Region

    Public Overrides ReadOnly Property Properties As IDictionary Implements IChannelSinkBase.Properties
        Get
            Return MyBase.Properties
        End Get
    End Property

    Public Sub New(nextSink As IServerChannelSink, cryptoHelper As IClientCrypto)
        _nextServerChannelSink = nextSink
        _cryptoHelper = cryptoHelper
    End Sub

    Public ReadOnly Property NextChannelSink() As IServerChannelSink Implements IServerChannelSink.NextChannelSink
        Get
            Return _nextServerChannelSink
        End Get
    End Property

    Public Sub AsyncProcessResponse(sinkStack As IServerResponseChannelSinkStack, state As Object, msg As IMessage, headers As ITransportHeaders, stream As Stream) Implements IServerChannelSink.AsyncProcessResponse
        ProcessResponse(stream, state)
        sinkStack.AsyncProcessResponse(msg, headers, stream)
    End Sub

    ''' <summary>
    ''' The request is checked before this sink is pushed and before the next sink runs, so a failed
    ''' check throws and nothing further down the chain sees the message.
    ''' </summary>
    Public Function ProcessMessage(sinkStack As IServerChannelSinkStack, requestMsg As IMessage, requestHeaders As ITransportHeaders, requestStream As Stream, ByRef responseMsg As IMessage, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As Stream) As ServerProcessing Implements IServerChannelSink.ProcessMessage
        Dim state As Object = Nothing
        ProcessRequest(requestHeaders, requestStream)
        sinkStack.Push(Me, state)
        Dim srvProcessing As ServerProcessing = _nextServerChannelSink.ProcessMessage(sinkStack, requestMsg, requestHeaders, requestStream, responseMsg, responseHeaders, responseStream)

        ' Only a Complete result has its response at hand here; other results leave the response
        ' to AsyncProcessResponse, or there is no response at all.
        If srvProcessing = ServerProcessing.Complete Then
            ProcessResponse(responseStream, state)
        End If
        Return srvProcessing
    End Function

    Private Sub ProcessRequest(ByRef headers As ITransportHeaders, ByRef stream As Stream)
        ' A request without a body is passed on with no TimeStamp check at all.
        If stream Is Nothing Then
            Return
        End If

        ' A missing header, text that cannot be decrypted or parsed, and a time outside the window
        ' all raise the same RemotingException message.
        If headers Is Nothing OrElse headers("TimeStamp") Is Nothing Then
            Throw New RemotingException("Invalid Request. TimeStamp value not valid.")
        End If

        ' Get the TimeStamp
        Dim strTimestamp As String = headers("TimeStamp").ToString()
        Dim theTime As DateTime
        Try
            strTimestamp = _cryptoHelper.Decrypt(strTimestamp)
            theTime = DateTime.Parse(strTimestamp)
            ' The parsed value is relabelled as UTC without changing its clock value.
            theTime = DateTime.SpecifyKind(theTime, DateTimeKind.Utc)
        Catch ex As Exception
            Throw New RemotingException("Invalid Request. TimeStamp value not valid.")
        End Try

        ' Window check against DateTime.Now: a parsed time 4 minutes before now passes, 6 minutes
        ' before fails, and any time after now fails.
        If theTime < DateTime.Now.AddMinutes(-5) OrElse theTime > DateTime.Now Then
            Throw New RemotingException("Invalid Request. TimeStamp value not valid.")
        End If


        Try
            ' Convert Stream to String
            Dim data As String = StreamHelper.GetASCIIStringFromStream(stream, 4096)
            ' The incoming stream is closed after it is read and is replaced through the ByRef
            ' parameter.
            stream.Close()

            ' Decrypt the data
            data = _cryptoHelper.Decrypt(data)

            ' Convert the string back to a stream for the next sink to handle
            stream = StreamHelper.GetStreamFromBase64MultipleString(data, "|"c)
        Catch ex As Exception
            ' Any error while reading, decrypting or Base64-decoding the body is reported as this
            ' RemotingException, and the original exception is not attached.
            Throw New RemotingException("Invalid Request. No valid data provided.")
        End Try
    End Sub

    Private Sub ProcessResponse(ByRef stream As Stream, state As Object)
        ' Encrypts only when both state and stream are non-Nothing; otherwise the response stream
        ' is left as the next sink produced it.
        If state IsNot Nothing AndAlso stream IsNot Nothing Then
            ' Convert response stream to base64 string representation
            Dim data As String = StreamHelper.GetBase64StringFromStream(stream, 4096, "|"c)
            stream.Close()

            ' Encrypt the data
            data = _cryptoHelper.Encrypt(data)

            ' Convert the string back to a stream for the next sink to handle
            stream = StreamHelper.GetStreamFromASCIIString(data)
        End If
    End Sub

    ''' <summary>
    ''' Returning Nothing leaves creation of the response stream to the channel instead of this
    ''' sink.
    ''' </summary>
    Public Function GetResponseStream(sinkStack As IServerResponseChannelSinkStack, state As Object, msg As IMessage, headers As ITransportHeaders) As Stream Implements IServerChannelSink.GetResponseStream
        Return Nothing
    End Function
End Class
'========================= CLASS END ============================
End Namespace
