' Stand-in for the native SIP SDK: the callback interface that the SDK calls on its client.
Namespace PortSIP

    Public Interface SIPCallbackEvents
        Function onACTVTransferFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer) As Integer
        Function onACTVTransferSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onAudioRawCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal callbackType As Integer, ByVal data() As Byte, ByVal dataLength As Integer, ByVal samplingFreqHz As Integer) As Integer
        Function onInviteAnswered(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal callerDisplayName As String, ByVal caller As String, ByVal calleeDisplayName As String, ByVal callee As String, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer
        Function onInviteBeginingForward(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal forwardTo As String) As Integer
        Function onInviteClosed(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onInviteConnected(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onInviteFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer, ByVal sipMessage As StringBuilder) As Integer
        Function onInviteIncoming(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal callerDisplayName As String, ByVal caller As String, ByVal calleeDisplayName As String, ByVal callee As String, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer
        Function onInviteRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer
        Function onInviteSessionProgress(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsEarlyMedia As Boolean, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer
        Function onInviteTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onInviteUpdated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer
        Function onPlayAudioFileFinished(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal fileName As String) As Integer
        Function onPlayVideoFileFinished(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onPresenceOffline(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String) As Integer
        Function onPresenceOnline(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal stateText As String) As Integer
        Function onPresenceRecvSubscribe(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal subject As String) As Integer
        Function onReceivedRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer
        Function onReceivedSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As StringBuilder) As Integer
        Function onRecvDtmfTone(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal tone As Integer) As Integer
        Function onRecvInfo(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal infoMessage As StringBuilder) As Integer
        Function onRecvMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal mimeType As String, ByVal subMimeType As String, ByVal messageData() As Byte, ByVal messageDataLength As Integer) As Integer
        Function onRecvOptions(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal optionsMessage As StringBuilder) As Integer
        Function onRecvOutOfDialogMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal mimeType As String, ByVal subMimeType As String, ByVal messageData() As Byte, ByVal messageDataLength As Integer) As Integer
        Function onReferAccepted(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onReferRejected(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer) As Integer
        Function onRegisterFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer
        Function onRegisterSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer
        Function onRemoteHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onRemoteUnHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean) As Integer
        Function onSendingRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer
        Function onSendingSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As StringBuilder) As Integer
        Function onSendMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer, ByVal reason As String, ByVal code As Integer) As Integer
        Function onSendMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer) As Integer
        Function onSendOutOfDialogMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal reason As String, ByVal code As Integer) As Integer
        Function onSendOutOfDialogMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String) As Integer
        Function onTransferRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onTransferTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer
        Function onVideoRawCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal callbackType As Integer, ByVal width As Integer, ByVal height As Integer, ByVal data() As Byte, ByVal dataLength As Integer) As Integer
        Function onWaitingFaxMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer
        Function onWaitingVoiceMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer
        Function onVideoDecoderCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal width As Integer, ByVal height As Integer, ByVal framerate As Integer, ByVal bitrate As Integer) As Integer
        Function onDialogStateUpdated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal BLFMonitoredUri As String, ByVal BLFDialogState As String, ByVal BLFDialogId As String, ByVal BLFDialogDirection As String) As Integer
        Function onRecvNotifyOfSubscription(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal notifyMsg As StringBuilder, ByVal contentData As Byte(), ByVal contentLenght As Integer) As Integer
        Function onSubscriptionFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal statusCode As Integer) As Integer
        Function onSubscriptionTerminated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer) As Integer
        Function onReceivedRefer(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal referId As Integer, ByVal [to] As String, ByVal from As String, ByVal referSipMessage As StringBuilder) As Integer
    End Interface

End Namespace
