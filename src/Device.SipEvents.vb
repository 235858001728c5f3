' Handles the callbacks raised by the PortSIP stack for the Device class. These cover call
' progress, transfer requests, registration results, signalling logs and voicemail counts, and
' they turn them into connection and state events. Handlers that read headers first copy the SIP
' message into m_LastSignalling, because GetHeaderValue only scans that field. SplitContact splits
' a header into number and display name, and PostConnection normalises the parties, looks up
' contacts, stops tones and posts the event. The tone helpers share two audio outputs, and
' m_RingbackId and m_RingingId record which connection owns each one.
Imports UCClient
Imports System.Threading
Imports Newtonsoft.Json

Imports System.Math
Imports System.Web
Imports System.Text
Imports System.ComponentModel
Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports System.Management
Imports devSip.PortSIP

Public Partial Class Device
    Implements Interfaces.IDevice
    Implements Interfaces.IDeviceTelephony
    Implements Interfaces.IDeviceMessaging
    Implements Interfaces.IDevicePeers
    Implements Interfaces.IDeviceContacts
    Implements Interfaces.IDeviceVideo
    Implements PortSIP.SIPCallbackEvents

    ''' <summary>
    ''' Waits "Delay" milliseconds on the calling thread, then runs ConnectionCommand with the
    ''' packet's "Command" and "Destination". For example, Delay 500 holds the thread for half a
    ''' second. Its single Object parameter matches the shape of thread and timer callbacks.
    ''' </summary>
    Sub ConnectionCommandDelay(ByVal state As Object)
        On Error GoTo ErrProc

        Dim oMess As UCClient.dbPacket

        ' If state is not a dbPacket, the failed conversion goes to ErrProc and Resume Next leaves
        ' oMess as Nothing, so the next line exits.
        oMess = state
        If oMess Is Nothing Then Exit Sub

        Thread.Sleep(oMess.Value("Delay"))

        ConnectionCommand(oMess.Value("Command"), oMess.Value("Destination"))
        Exit Sub
ErrProc:
        DealError(Err.Description & "  @  basSip.ConnectionCommandDelay")
        Resume Next
    End Sub

	''' <summary>
	''' Starts local ringback for this session and reads From, To and P-Asserted-Identity from the
	''' message. It then posts the connection as RINGBACK.
	''' </summary>
	Public Function onInviteRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onInviteRinging
		On Error GoTo ErrProc

		' The id is kept as a string, so the session is converted before comparing. A repeated
		' ringing callback, or a session already marked by early media, leaves the tone alone.
		If m_RingbackId <> CStr(sessionId) Then PlayRingback(sessionId)

		Dim sFrom As Object = Nothing
		Dim sFromName As Object = Nothing
		Dim sTo As Object = Nothing
		Dim sToName As Object = Nothing
		Dim sAssert As String = Nothing
		Dim sAssertName As String = Nothing

		' This must come before the GetHeaderValue calls, which read only m_LastSignalling.
		m_LastSignalling = sipMessage.ToString

		SplitContact(GetHeaderValue("From"), sFrom, sFromName)
		SplitContact(GetHeaderValue("To"), sTo, sToName)

		' A missing header gives "", so sAssert stays empty. Only when the asserted number equals
		' the To number does its display name replace the To name.
		SplitContact(GetHeaderValue("P-Asserted-Identity"), sAssert, sAssertName)
		If sTo = sAssert Then sToName = sAssertName

		PostConnection(sessionId, "RINGBACK", sFrom, sFromName, sTo, sToName)

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onInviteRinging")
		Resume Next
	End Function

	''' <summary>
	''' Splits a header value into a number and a display name. Example: "Sales"
	''' &lt;sip:1234@pbx&gt;;tag=x gives sName Sales and sTel 1234. When there is no "&lt;", the
	''' whole trimmed value becomes sName and sTel comes out empty.
	''' </summary>
	Sub SplitContact(ByVal sContact As String, ByRef sTel As String, ByRef sName As String)
		On Error GoTo ErrProc

		sName = Trim(Left(sContact, InStr(sContact & "<", "<") - 1))
		' A leading quote makes the first and last characters drop, so the name must end in the
		' matching quote.
		If Left(sName, 1) = """" Then sName = Mid(sName, 2, Len(sName) - 2)

		' Appending "<" makes InStr always find one. With no real "<", this yields an empty
		' remainder.
		sContact = Mid(sContact, InStr(sContact & "<", "<") + 1)

		' "sip:" is removed case-insensitively wherever it appears in the part before "@".
		sTel = Replace(Left(sContact, InStr(sContact & "@", "@") - 1), "sip:", "", 1, -1, CompareMethod.Text)
		' InStr returns a position, and any non-zero value counts as True. Example: %2B49%20123
		' decodes to "+49 123", and removing spaces leaves +49123.
		If InStr(sTel, "%") Then sTel = Replace(HttpUtility.UrlDecode(sTel), " ", "")

		' A name that only repeats the number is cleared, so the number is not shown twice.
		If sTel = sName Then sName = ""

		Exit Sub
ErrProc:
		DealError(Err.Description & "  @  basSip.onInviteRinging")
		Resume Next
	End Sub

	''' <summary>
	''' If there is no early media, local ringback plays for this session. With early media, the
	''' tone is stopped but m_RingbackId is still set to the session. That makes later
	''' onInviteRinging calls skip the tone, while PostConnection can still clear it.
	''' </summary>
	Public Function onInviteSessionProgress(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsEarlyMedia As Boolean, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onInviteSessionProgress
		On Error GoTo ErrProc

		' In a single-line If, both statements after Else belong to the Else branch.
		If existsEarlyMedia = False Then PlayRingback(sessionId) Else PlayRingback("") : m_RingbackId = sessionId

		Dim sFrom As String = Nothing
		Dim sFromName As String = Nothing
		Dim sTo As String = Nothing
		Dim sToName As String = Nothing
		Dim sAssert As String = Nothing
		Dim sAssertName As String = Nothing

		m_LastSignalling = sipMessage.ToString

		SplitContact(GetHeaderValue("From"), sFrom, sFromName)
		SplitContact(GetHeaderValue("To"), sTo, sToName)

		SplitContact(GetHeaderValue("P-Asserted-Identity"), sAssert, sAssertName)
		If sTo = sAssert Then sToName = sAssertName

		PostConnection(sessionId, "RINGBACK", sFrom, sFromName, sTo, sToName)

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onInviteSessionProgress")
		Resume Next
	End Function

	''' <summary>
	''' Reports that dialling has started. No party data is passed yet.
	''' </summary>
	Public Function onInviteTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteTrying
		On Error GoTo ErrProc

		PostConnection(sessionId, "DIALING", Nothing, Nothing, Nothing, Nothing)

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onInviteTrying")
		Resume Next
	End Function

	''' <summary>
	''' Handles a mid-call update. When P-Asserted-Identity is present, the connection is re-posted
	''' in its current state with the asserted number and name as caller.
	''' </summary>
	Public Function onInviteUpdated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onInviteUpdated
		On Error GoTo ErrProc

		Dim sAssert As String = ""
		Dim sAssertName As String = ""
		Dim oConn As Connection

		m_LastSignalling = sipMessage.ToString

		SplitContact(GetHeaderValue("P-Asserted-Identity"), sAssert, sAssertName)
		If Len(sAssert) > 0 Then
			' Appending "" turns the session number into the string key that GetConnection takes.
			oConn = GetConnection(sessionId & "")
			PostConnection(sessionId, oConn.State, sAssert, sAssertName, "", "")
			' Return 0 and Exit Function give the same result, since an Integer function returns 0
			' by default.
			Return 0
		End If

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onInviteUpdated")
		Resume Next
	End Function

	''' <summary>
	''' Empty handlers like this return the default 0.
	''' </summary>
	Public Function onPlayAudioFileFinished(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal fileName As String) As Integer Implements PortSIP.SIPCallbackEvents.onPlayAudioFileFinished

	End Function

	Public Function onPlayVideoFileFinished(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onPlayVideoFileFinished

	End Function

	Public Function onPresenceOffline(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceOffline

	End Function

	Public Function onPresenceOnline(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal stateText As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceOnline

	End Function

	Public Function onPresenceRecvSubscribe(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal subject As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceRecvSubscribe

	End Function

	''' <summary>
	''' Accepts every transfer request without asking. acceptRefer returns the new session id. A
	''' positive id is posted as DIALING from our own display to the number in the refer target, and
	''' a zero or negative result posts nothing.
	''' </summary>
	Public Function onReceivedRefer(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal referId As Integer, ByVal [to] As String, ByVal from As String, ByVal referSipMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedRefer
		On Error GoTo ErrProc

		Dim iNewId As Integer

		iNewId = m_sdkLib.acceptRefer(referId, referSipMessage.ToString)
		If iNewId > 0 Then
			PostConnection(iNewId, "DIALING", m_Display, "", GetTel([to]), "")
		End If

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onReceivedRefer")
		Resume Next
	End Function

	Public Function onReceivedRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedRtpPacket

	End Function

	''' <summary>
	''' Logs each received message and keeps it as m_LastSignalling for later header reads.
	''' </summary>
	Public Function onReceivedSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedSignaling
		On Error GoTo ErrProc

		AddSipLog("Rcvd", signaling.ToString)
		m_LastSignalling = signaling.ToString

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onReceivedSignaling")
		Resume Next
	End Function

	''' <summary>
	''' Returns the trimmed text after "Name:" up to the next carriage return. Example: "User-Agent:
	''' PBX 1.0" followed by CR gives PBX 1.0. Appending the searched text means a missing header is
	''' found at the very end, so the result is "". The first case-insensitive match anywhere in the
	''' text is the one used.
	''' </summary>
	Function GetHeaderValue(ByVal sName As String) As String
		On Error GoTo ErrProc

		Dim s As String

		s = Mid(m_LastSignalling, InStr(m_LastSignalling & sName & ":", sName & ":", CompareMethod.Text) + Len(sName) + 1)
		GetHeaderValue = Trim(Left(s, InStr(s & vbCr, vbCr) - 1))

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  devSip.UpdateName")
		Resume Next
	End Function

	''' <summary>
	''' Re-posts every stored connection in its current state with Refresh=1. The sTel and sName
	''' arguments are not read.
	''' </summary>
	Public Sub UpdateName(ByVal sTel As String, ByVal sName As String)
		On Error GoTo ErrProc

		' Holding SyncRoot keeps the loop from sharing Connections with other code that takes the
		' same lock.
		SyncLock Connections.SyncRoot
			For Each oConn As Connection In Connections
				If Not oConn Is Nothing Then
					With oConn
						PostConnectionEvent(.HostId, oConn.Value("State"), New dbPacket("", "Refresh=1"))
					End With
				End If
			Next
		End SyncLock

		Exit Sub
ErrProc:
		DealError(Err.Description & "  @  devSip.UpdateName")
		Resume Next
	End Sub

	Public Function onRecvDtmfTone(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal tone As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvDtmfTone

	End Function

	Public Function onRecvInfo(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal infoMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRecvInfo

	End Function

	Public Function onRecvMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal mimeType As String, ByVal subMimeType As String, ByVal messageData() As Byte, ByVal messageDataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvMessage

	End Function

	Public Function onRecvOptions(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal optionsMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRecvOptions

	End Function

	Public Function onRecvOutOfDialogMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal mimeType As String, ByVal subMimeType As String, ByVal messageData() As Byte, ByVal messageDataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvOutOfDialogMessage

	End Function

	Public Function onReferAccepted(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReferAccepted

	End Function

	Public Function onReferRejected(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReferRejected

	End Function

	''' <summary>
	''' Marks registration as failed (-1) and records the server's agent string. It also replaces
	''' statusText with the quoted text from any Reason header.
	''' </summary>
	Public Function onRegisterFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRegisterFailure
		On Error GoTo ErrProc

		m_RegistrationState = -1
		' The null-conditional and & "" turn a missing message into "", so the header reads below
		' return "".
		m_LastSignalling = sipMessage?.ToString & ""

		gUserAgent = GetHeaderValue("User-Agent")
		If Len(gUserAgent) = 0 Then gUserAgent = GetHeaderValue("Server")
		AppendLog("User agent: " & gUserAgent, "")

		Dim sError As String = GetHeaderValue("Reason")

		' Example: SIP;cause=403;text="Forbidden" yields Forbidden. With no quotes, InStr gives 0
		' and Mid starts at 1. Left then cuts at the appended quote, so the whole Reason value, if
		' any, is used.
		sError = Mid(sError, InStr(sError, """") + 1)
		sError = Left(sError, InStr(sError & """", """") - 1)
		If Len(sError) > 0 Then statusText = sError

		' Only the first failure after a success is reported, because onRegisterSuccess clears
		' m_ErrorShown.
		If Not m_ErrorShown Then
			m_ErrorShown = True
			' m_Started is set only on success. A failure after a working registration resets it
			' and is posted as info, while a failure before any success is posted as an error.
			If m_Started.WaitOne(1) Then
				m_Started.Reset()
				PostEventInfo(QT("Registration error:", False, "", "") & " " & QT(statusText, False, "", ""))
			Else
				PostEventError(QT("Registration error:", False, "", "") & " " & QT(statusText, False, "", ""))
			End If
			PostStateEvent("FAILED", "")
		End If

		Exit Function
ErrProc:
		' This handler logs the error and keeps it in m_Error instead of calling DealError.
		m_Error = Err.Description
		AppendLog(m_Error, "")
		Resume Next
	End Function

	''' <summary>
	''' While State is FAILED, each call alternates m_IPSel between 0 and 1 and switches to the
	''' first or second proxy. Example: 0 becomes 1 and picks m_Proxy2, and the next call wraps 2
	''' back to 0 and picks m_Proxy. After one second, it calls registerServer again.
	''' </summary>
	Sub RetryRegister(ByVal oState As Object)
		On Error GoTo ErrProc

		Do
			' If registration has recovered, it leaves at once without touching the proxy choice.
			If State <> "FAILED" Then Exit Sub
			m_IPSel += 1
			If m_IPSel >= 2 Then m_IPSel = 0
			Select Case m_IPSel
				Case 0 : m_sdkLib.setUser(m_Extension, m_Display, m_User, m_Password, m_Server, m_Proxy, m_ProxyPort, "", 0, "", 0) : Exit Do
				Case 1 : m_sdkLib.setUser(m_Extension, m_Display, m_User, m_Password, m_Server, m_Proxy2, m_ProxyPort2, "", 0, "", 0) : Exit Do
				Case Else : Thread.Sleep(30000)
			End Select
		Loop
		Thread.Sleep(1000)
		m_sdkLib.registerServer(120, 0)

		Exit Sub
ErrProc:
		DealError(Err.Description & "  @  basSip.RetryRegister")
		Resume Next
	End Sub

	''' <summary>
	''' Sets m_Started and state 1, then reads the agent from User-Agent, falling back to Server and
	''' then to a translated "(None)". It also clears m_ErrorShown so the next failure is reported.
	''' </summary>
	Public Function onRegisterSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRegisterSuccess
		On Error GoTo ErrProc

		m_Started.Set()
		m_RegistrationState = 1
		m_LastSignalling = sipMessage.ToString

		gUserAgent = GetHeaderValue("User-Agent")
		If Len(gUserAgent) = 0 Then
			gUserAgent = GetHeaderValue("Server")
			If Len(gUserAgent) = 0 Then gUserAgent = QT("(None)", False, "", "")
		End If

		AppendLog("User agent: " & gUserAgent, "")
		m_ErrorShown = False
		' m_CanDeflect is cleared first, so only the first case can turn it on. m_ManagedBlind and
		' m_DoubleBlind keep their old values for agents that set neither.
		m_CanDeflect = False
		' Select Case True takes the first true case. The 11-character prefix must be tested
		' before its 7-character stem, or it would never match. The empty case ends the match
		' without changes, and the server check runs only when no agent prefix matched.
		Select Case True
			Case UCase(Left(gUserAgent, 11)) = "SAMSUNG SCM" : m_ManagedBlind = True : m_CanDeflect = True
			Case UCase(Left(gUserAgent, 7)) = "SAMSUNG" : m_ManagedBlind = False : m_DoubleBlind = False
			Case UCase(Left(gUserAgent, 9)) = "PANASONIC" : m_ManagedBlind = False : m_DoubleBlind = False
			Case UCase(Left(gUserAgent, 9)) = "NETSAPIENS"
			Case UCase(m_Server) = "NFON.NET" : AppendLog("Server: " & m_Server, "")
		End Select

		AppendLog("Registered", "")
		PostStateEvent("ONHOOK", "")

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onRegisterSuccess")
		Resume Next
	End Function

	Public Function onRemoteHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRemoteHold

	End Function

	Public Function onRemoteUnHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onRemoteUnHold

	End Function

	Public Function onSendingRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendingRtpPacket

	End Function

	''' <summary>
	''' Outgoing messages are only logged. m_LastSignalling keeps the last received text.
	''' </summary>
	Public Function onSendingSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onSendingSignaling
		On Error GoTo ErrProc

		AddSipLog("Sent", signaling.ToString)

		Exit Function
ErrProc:
		DealError(Err.Description & "  @  basSip.onSendingSignaling")
		Resume Next
	End Function

	Public Function onSendMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer, ByVal reason As String, ByVal code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendMessageFailure

	End Function

	Public Function onSendMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendMessageSuccess

	End Function

	Public Function onSendOutOfDialogMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal reason As String, ByVal code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendOutOfDialogMessageFailure

	End Function

	Public Function onSendOutOfDialogMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String) As Integer Implements PortSIP.SIPCallbackEvents.onSendOutOfDialogMessageSuccess

	End Function

	Public Function onTransferRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onTransferRinging

	End Function

	Public Function onTransferTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onTransferTrying

	End Function

	Public Function onVideoRawCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal callbackType As Integer, ByVal width As Integer, ByVal height As Integer, ByVal data() As Byte, ByVal dataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onVideoRawCallback

	End Function

	Public Function onVideoDecoderCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal width As Integer, ByVal height As Integer, ByVal framerate As Integer, ByVal bitrate As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onVideoDecoderCallback

	End Function

	Public Function onWaitingFaxMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onWaitingFaxMessage

	End Function

	Public Function onDialogStateUpdated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal BLFMonitoredUri As String, ByVal BLFDialogState As String, ByVal BLFDialogId As String, ByVal BLFDialogDirection As String) As Integer Implements PortSIP.SIPCallbackEvents.onDialogStateUpdated

	End Function

	Public Function onRecvNotifyOfSubscription(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal notifyMsg As StringBuilder, ByVal contentData() As Byte, ByVal contentLenght As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvNotifyOfSubscription

	End Function

	Public Function onSubscriptionFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSubscriptionFailure

	End Function

	Public Function onSubscriptionTerminated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSubscriptionTerminated

	End Function

	Public Function onWaitingVoiceMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onWaitingVoiceMessage
		On Error GoTo ErrProc

		' The new count, urgent ones included, drives the indicator: 0 gives "OFF", 3 gives 3.
		m_LocalData.Value("MessageState") = IIf(newMessageCount = 0, "OFF", newMessageCount)
		' The whole m_LocalData packet is posted with the new MessageState.
		PostEvent("Update", m_LocalData)

		Exit Function
ErrProc:
		DealError(Err.Description & " @ onWaitingVoiceMessage")
		Resume Next
	End Function

	''' <summary>
	''' Plays the busy stream on the same output as ringback, so it replaces any ringback. Stopping
	''' before Init lets the output reload another stream. An empty id stops the output and clears
	''' the owner, and PostConnection uses that owner to stop the tone.
	''' </summary>
	Sub PlayBusy(ByVal sConnId As String)
		On Error GoTo ErrProc

		m_RingbackOut.Stop()
		If Len(sConnId) > 0 Then m_RingbackOut.Init(m_BusyStream) : m_RingbackOut.Play() Else m_RingbackOut.Stop()
		m_RingbackId = sConnId

		Exit Sub
ErrProc:
		DealError(Err.Description & " @ PlayBusy")
		Resume Next
	End Sub

	''' <summary>
	''' Same pattern as PlayBusy with the ringback stream. PlayRingback("") is the common way to
	''' stop the tone and clear m_RingbackId.
	''' </summary>
	Sub PlayRingback(ByVal sConnId As String)
		On Error GoTo ErrProc

		m_RingbackOut.Stop()
		If Len(sConnId) > 0 Then m_RingbackOut.Init(m_RingbackStream) : m_RingbackOut.Play() Else m_RingbackOut.Stop()
		m_RingbackId = sConnId

		Exit Sub
ErrProc:
		DealError(Err.Description & " @ PlayRingback")
		Resume Next
	End Sub

	''' <summary>
	''' Uses a separate output from ringback, so incoming ringing and outgoing ringback can sound at
	''' once. The owner is kept in m_RingingId.
	''' </summary>
	Sub PlayRinging(ByVal sConnId As String)
		On Error GoTo ErrProc

		m_RingingOut.Stop()
		If Len(sConnId) > 0 Then m_RingingOut.Init(m_RingingStream) : m_RingingOut.Play() Else m_RingingOut.Stop()
		m_RingingId = sConnId

		Exit Sub
ErrProc:
		DealError(Err.Description & " @ PlayRinging")
		Resume Next
	End Sub

	''' <summary>
	''' Shares m_RingingOut with PlayRinging, so the waiting tone replaces ringing and takes over
	''' m_RingingId.
	''' </summary>
	Sub PlayWaiting(ByVal sConnId As String)
		On Error GoTo ErrProc

		m_RingingOut.Stop()
		If Len(sConnId) > 0 Then m_RingingOut.Init(m_WaitingStream) : m_RingingOut.Play() Else m_RingingOut.Stop()
		m_RingingId = sConnId

		Exit Sub
ErrProc:
		DealError(Err.Description & " @ PlayWaiting")
		Resume Next
	End Sub

	''' <summary>
	''' Builds and posts one connection event under syncConnection, so concurrent callbacks post one
	''' at a time. It normalises numbers, resolves names and contacts, and stops tones owned by this
	''' connection.
	''' </summary>
	Private Sub PostConnection(ByVal HostId As String, ByVal sState As String, Optional ByVal sCaller As String = Nothing, Optional ByVal sCallerName As String = Nothing, Optional ByVal sCalled As String = Nothing, Optional ByVal sCalledName As String = Nothing)
		On Error GoTo ErrProc

		Dim dbConnection As New dbPacket
		Dim sContactId As String = ""

		SyncLock syncConnection

			sCaller = GetTel(sCaller)
			sCalled = GetTel(sCalled)

			' The length check matters, because an empty code would make Left return "" and match
			' every number. Example: code *8 and called *8123 leave 123.
			If Len(m_PickupCode) > 0 AndAlso Left(sCalled, Len(m_PickupCode)) = m_PickupCode Then sCalled = Mid(sCalled, Len(m_PickupCode) + 1)

			If sCallerName = sCaller Then sCallerName = ""
			If sCalledName = sCalled Then sCalledName = ""

			' Our own extension is shown as m_Display only when a display value exists.
			If Len(m_Display) > 0 Then
				If sCaller = m_Extension Then sCaller = m_Display
				If sCalled = m_Extension Then sCalled = m_Display
			End If

			' "MakeCall" as the caller name marks a callback. The called party moves into the
			' caller slot, the called side is dropped, and the state becomes DIALBACK. Example:
			' called 555 becomes caller 555 with no called block.
			If sCallerName = "MakeCall" Then sCaller = sCalled : sCallerName = sCalledName : sCalled = Nothing : sState = "DIALBACK"

			If sCaller IsNot Nothing Then
				dbConnection.Value("Call\CallerContact\Tel") = sCaller
				' sContactId is filled by GetName and read straight after it, because the called
				' lookup reuses the same variable.
				dbConnection.Value("Call\CallerContact\Name") = GetName(HostId, "Caller", sCaller, sCallerName, sContactId)
				dbConnection.Value("Call\CallerContact\ForeignId") = sContactId
				If Len(sContactId) > 0 Then dbConnection.Value("Call\CallerContact\ClassType") = "CI"
				FirstAddContact(dbConnection, "Caller")
				If IsTrue(dbConnection.Value("Call\CallerContact\External")) Then dbConnection.Value("Call\External") = "1"
			End If

			If sCalled IsNot Nothing Then
				' The trunk prefix is stripped only when it differs from m_StdAccess. Example:
				' trunk 9, standard 0 and called 9012 give 012.
				If Left(sCalled, Len(m_TrunkAccess)) = m_TrunkAccess AndAlso m_TrunkAccess <> m_StdAccess Then sCalled = Mid(sCalled, Len(m_TrunkAccess) + 1)
				dbConnection.Value("Call\CalledContact\Tel") = sCalled
				dbConnection.Value("Call\CalledContact\Name") = GetName(HostId, "Called", sCalled, sCalledName, sContactId)
				dbConnection.Value("Call\CalledContact\ForeignId") = sContactId
				If Len(sContactId) > 0 Then dbConnection.Value("Call\CalledContact\ClassType") = "CI"
				FirstAddContact(dbConnection, "Called")
				If IsTrue(dbConnection.Value("Call\CalledContact\External")) Then dbConnection.Value("Call\External") = "1"
			End If

			' A tone stops once its owning connection leaves the matching state. Example: RINGBACK
			' moving to CONNECTED clears ringback, while DIALING keeps it.
			If m_RingingId = HostId AndAlso sState <> "RINGING" Then PlayRinging("")
			If m_RingbackId = HostId AndAlso (sState <> "DIALING" And sState <> "RINGBACK") Then PlayRingback("")

			' An answered call is marked not missed both at the top level and inside Call.
			If sState = "CONNECTED" Then
				dbConnection.Value("Missed") = "0"
				dbConnection.Value("Call\Missed") = "0"
			End If

			PostConnectionEvent(HostId, sState, dbConnection)
		End SyncLock
		Exit Sub
ErrProc:
		DealError(Err.Description & " @ PostConnection")
		Resume Next
	End Sub

End Class
