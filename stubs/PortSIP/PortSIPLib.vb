' Stand-in for the native SIP SDK that devSip drives: plain SIP over UDP (a small subset of
' RFC 3261) to the configured server, calling SIPCallbackEvents from the messages that arrive.
' This machine has no sound card or camera: the device lists are empty and no audio flows.
Imports System.Security.Cryptography
Imports System.Threading

Namespace PortSIP

    Public Enum TRANSPORT_TYPE
        TRANSPORT_UDP = 0
    End Enum

    Public Enum PORTSIP_LOG_LEVEL
        PORTSIP_LOG_NONE = -1
        PORTSIP_LOG_ERROR = 1
        PORTSIP_LOG_DEBUG = 4
    End Enum

    Public Enum PortSIP_Errors
        ECoreErrorNone = 0
        ECoreNotInitialized = -60001
        ECoreCreateTransportFailure = -60002
        ECoreCallIdNotFound = -60003
        ECoreCallAlreadyHold = -60004
        ECoreCallNotHold = -60005
        ECoreInvalidSessionState = -60006
        ECoreLicenseKeyRefused = -60007
        ECoreDeviceNotFound = -60008
    End Enum

    Public Enum SRTP_POLICY
        SRTP_POLICY_NONE = 0
    End Enum

    Public Enum EC_MODES
        EC_NONE = 0
        EC_DEFAULT = 1
    End Enum

    Public Enum AGC_MODES
        AGC_NONE = 0
        AGC_DEFAULT = 1
    End Enum

    ''' <summary>The values are the RTP payload types offered in SDP.</summary>
    Public Enum AUDIOCODEC_TYPE
        AUDIOCODEC_PCMU = 0
        AUDIOCODEC_GSM = 3
        AUDIOCODEC_PCMA = 8
        AUDIOCODEC_G722 = 9
        AUDIOCODEC_G729 = 18
        AUDIOCODEC_OPUS = 111
    End Enum

    Public Enum DTMF_METHOD
        DTMF_RFC2833 = 0
        DTMF_INFO = 1
    End Enum

    ''' <summary>A SIP message: start line, headers in order (compact names expanded), body.</summary>
    Friend Class SipMessage
        Public StartLine As String = ""
        Public Headers As New List(Of String())
        Public Body As String = ""
        Public Source As IPEndPoint

        Private Shared ReadOnly Compact As String() = {"i", "Call-ID", "f", "From", "t", "To", "v", "Via", "m", "Contact", "l", "Content-Length", "c", "Content-Type", "r", "Refer-To", "o", "Event", "k", "Supported"}

        Public Shared Function Parse(sText As String) As SipMessage
            Dim m As New SipMessage
            Dim iBody As Integer = sText.IndexOf(vbCrLf & vbCrLf)
            Dim sHead As String = If(iBody < 0, sText, sText.Substring(0, iBody))
            If iBody >= 0 Then m.Body = sText.Substring(iBody + 4)
            Dim sLines() As String = sHead.Split({vbCrLf}, StringSplitOptions.None)
            m.StartLine = sLines(0)
            For i As Integer = 1 To sLines.Length - 1
                Dim iColon As Integer = sLines(i).IndexOf(":"c)
                If iColon <= 0 Then Continue For
                Dim sName As String = sLines(i).Substring(0, iColon).Trim()
                Dim iCompact As Integer = Array.IndexOf(Compact, sName.ToLowerInvariant())
                If sName.Length = 1 AndAlso iCompact >= 0 AndAlso iCompact Mod 2 = 0 Then sName = Compact(iCompact + 1)
                m.Headers.Add({sName, sLines(i).Substring(iColon + 1).Trim()})
            Next
            Return m
        End Function

        Public ReadOnly Property IsRequest As Boolean
            Get
                Return Not StartLine.StartsWith("SIP/2.0")
            End Get
        End Property

        ''' <summary>The request's method, or the method of the request a response answers.</summary>
        Public ReadOnly Property Method As String
            Get
                If IsRequest Then Return StartLine.Split(" "c)(0).ToUpperInvariant()
                Return Header("CSeq").Split(" "c).Last().ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property CSeqNo As Integer
            Get
                Return CInt(Val(Header("CSeq")))
            End Get
        End Property

        Public ReadOnly Property StatusCode As Integer
            Get
                Return If(IsRequest, 0, CInt(Val(StartLine.Split(" "c)(1))))
            End Get
        End Property

        Public ReadOnly Property Reason As String
            Get
                Dim sParts() As String = StartLine.Split({" "c}, 3)
                Return If(sParts.Length > 2, sParts(2), "")
            End Get
        End Property

        Public ReadOnly Property RequestUri As String
            Get
                Return StartLine.Split(" "c)(1)
            End Get
        End Property

        Public Function Header(sName As String) As String
            For Each h As String() In Headers
                If String.Equals(h(0), sName, StringComparison.OrdinalIgnoreCase) Then Return h(1)
            Next
            Return ""
        End Function

        Public Sub SetHeader(sName As String, sValue As String)
            Headers.RemoveAll(Function(h) String.Equals(h(0), sName, StringComparison.OrdinalIgnoreCase))
            If sValue IsNot Nothing Then Headers.Add({sName, sValue})
        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder(StartLine & vbCrLf)
            For Each h As String() In Headers
                If Not String.Equals(h(0), "Content-Length", StringComparison.OrdinalIgnoreCase) Then sb.Append(h(0) & ": " & h(1) & vbCrLf)
            Next
            sb.Append("Content-Length: " & Encoding.UTF8.GetByteCount(Body) & vbCrLf & vbCrLf & Body)
            Return sb.ToString()
        End Function

        ''' <summary>The value of a ";name=value" parameter of a header, without quotes.</summary>
        Public Shared Function Param(sHeader As String, sName As String) As String
            For Each sPart As String In sHeader.Split(";"c, ","c)
                Dim kv() As String = sPart.Trim().Split({"="c}, 2)
                If kv.Length = 2 AndAlso String.Equals(kv(0).Trim(), sName, StringComparison.OrdinalIgnoreCase) Then Return kv(1).Trim().Trim(""""c)
            Next
            Return ""
        End Function

        ''' <summary>The URI inside &lt;&gt; of a From, To or Contact value (or the value itself).</summary>
        Public Shared Function Uri(sHeader As String) As String
            Dim i As Integer = sHeader.IndexOf("<"c)
            If i >= 0 Then Return sHeader.Substring(i + 1, sHeader.IndexOf(">"c, i) - i - 1)
            Return sHeader.Split(";"c)(0).Trim()
        End Function

        Public Shared Function DisplayName(sHeader As String) As String
            Dim i As Integer = sHeader.IndexOf("<"c)
            Return If(i > 0, sHeader.Substring(0, i).Trim().Trim(""""c), "")
        End Function
    End Class

    ''' <summary>One call: its dialog and media addresses.</summary>
    Friend Class SipSession
        Public Id As Integer
        Public CallId As String
        Public LocalTag As String
        Public RemoteTag As String = ""
        Public LocalParty As String
        Public RemoteParty As String
        Public RemoteTarget As String
        Public CSeq As Integer = 1
        Public Incoming As Boolean
        ''' <summary>CALLING, EARLY, RINGING (incoming, not answered), CONNECTED or CLOSED.</summary>
        Public State As String
        Public Invite As SipMessage
        Public Held As Boolean
        Public Challenged As Boolean
        Public MediaHost As String = ""
        Public MediaPort As Integer
    End Class

    Public Class PortSIPLib
        Private ReadOnly m_Index As Integer
        Private ReadOnly m_Object As Integer
        Private ReadOnly m_Events As SIPCallbackEvents
        Private ReadOnly m_Lock As New Object
        Private m_Socket As UdpClient
        Private m_LocalIP As String = ""
        Private m_LocalPort As Integer
        Private m_Agent As String = ""
        Private m_SendSignaling As Boolean
        Private m_User As String = ""
        Private m_Display As String = ""
        Private m_AuthName As String = ""
        Private m_Password As String = ""
        Private m_Domain As String = ""
        Private m_Server As IPEndPoint
        Private m_RegCallId As String = ""
        Private m_RegTag As String = ""
        Private m_RegCSeq As Integer
        Private m_RegChallenged As Boolean
        Private m_RegExpires As Integer
        Private m_LastSession As Integer
        Private ReadOnly m_Sessions As New Dictionary(Of Integer, SipSession)
        Private ReadOnly m_Refers As New Dictionary(Of Integer, String)
        Private ReadOnly m_Codecs As New List(Of AUDIOCODEC_TYPE)
        Private ReadOnly m_Settings As New Dictionary(Of String, Object)
        Private ReadOnly m_Random As New Random

        Public Sub New(callbackIndex As Integer, callbackObject As Integer, events As SIPCallbackEvents)
            m_Index = callbackIndex
            m_Object = callbackObject
            m_Events = events
        End Sub

        ''' <summary>
        ''' In this stub this always returns True and sets nothing up. Events go straight to the
        ''' SIPCallbackEvents object given to New, whereas the PortSIP SDK registers its callback
        ''' handlers here.
        ''' </summary>
        Public Function createCallbackHandlers() As Boolean
            Return True
        End Function

        Public Sub releaseCallbackHandlers()
        End Sub

        ''' <summary>
        ''' Only localIP, localSIPPort and sipAgent are used here. The transport, log level, log
        ''' file, maxCallLines, device layers and TLS arguments are ignored, so signalling is always
        ''' plain UDP and no log file is written. The PortSIP SDK honours all of these arguments.
        ''' </summary>
        Public Function initialize(transport As TRANSPORT_TYPE, localIP As String, localSIPPort As Integer, logLevel As PORTSIP_LOG_LEVEL, logFilePath As String, maxCallLines As Integer, sipAgent As String, audioDeviceLayer As Integer, videoDeviceLayer As Integer, tlsCertificatesRootPath As String, tlsCipherList As String, verifyTLSCertificate As Boolean) As Integer
            Try
                ' The port is this engine's alone: a port in use fails, as a native socket would.
                m_Socket = New UdpClient(AddressFamily.InterNetwork) With {.ExclusiveAddressUse = True}
                m_Socket.Client.Bind(New IPEndPoint(IPAddress.Parse(localIP), localSIPPort))
            Catch ex As Exception
                If m_Socket IsNot Nothing Then m_Socket.Close()
                Return PortSIP_Errors.ECoreCreateTransportFailure
            End Try
            m_LocalIP = localIP
            m_LocalPort = localSIPPort
            m_Agent = sipAgent
            Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
            t.Start(m_Socket)
            Return 0
        End Function

        Public Sub unInitialize()
            If m_Socket IsNot Nothing Then m_Socket.Close()
            m_Socket = Nothing
            SyncLock m_Lock
                m_Sessions.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The STUN and outbound-proxy arguments are ignored, so every request goes straight to
        ''' sipServer. The PortSIP SDK uses STUN to find its public address and sends requests
        ''' through the outbound proxy when one is given.
        ''' </summary>
        Public Function setUser(userName As String, displayName As String, authName As String, password As String, userDomain As String, sipServer As String, sipServerPort As Integer, stunServer As String, stunServerPort As Integer, outboundServer As String, outboundServerPort As Integer) As Integer
            If m_Socket Is Nothing Then Return PortSIP_Errors.ECoreNotInitialized
            Try
                Dim addr As IPAddress = Nothing
                If Not IPAddress.TryParse(sipServer, addr) Then addr = Dns.GetHostAddresses(sipServer).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
                m_Server = New IPEndPoint(addr, If(sipServerPort = 0, 5060, sipServerPort))
            Catch ex As Exception
                Return PortSIP_Errors.ECoreCreateTransportFailure
            End Try
            m_User = userName
            m_Display = displayName
            m_AuthName = If(String.IsNullOrEmpty(authName), userName, authName)
            m_Password = password
            m_Domain = If(String.IsNullOrEmpty(userDomain), sipServer, userDomain)
            If m_LocalIP = "0.0.0.0" Then
                Using probe As New UdpClient()
                    probe.Connect(m_Server)
                    m_LocalIP = CType(probe.Client.LocalEndPoint, IPEndPoint).Address.ToString()
                End Using
            End If
            Return 0
        End Function

        ' Settings without effect on signalling: kept, and accepted.
        Private Function Keep(sName As String, vValue As Object) As Integer
            m_Settings(sName) = vValue
            Return 0
        End Function

        Public Function setSrtpPolicy(policy As SRTP_POLICY, allowSrtpOverUnsecureTransport As Boolean) As Integer
            Return Keep("SrtpPolicy", policy)
        End Function

        ''' <summary>No key is valid for this stand-in: the caller goes on without one.</summary>
        Public Function setLicenseKey(key As String) As Integer
            Return PortSIP_Errors.ECoreLicenseKeyRefused
        End Function

        Public Function enableAEC(mode As EC_MODES) As Integer
            Return Keep("AEC", mode)
        End Function

        Public Function enableAGC(mode As AGC_MODES) As Integer
            Return Keep("AGC", mode)
        End Function

        Public Function enableVAD(state As Boolean) As Integer
            Return Keep("VAD", state)
        End Function

        Public Function enableCNG(state As Boolean) As Integer
            Return Keep("CNG", state)
        End Function

        Public Function enableReliableProvisional(state As Boolean) As Integer
            Return Keep("ReliableProvisional", state)
        End Function

        Public Function setAudioDeviceId(recordingDeviceId As Integer, playoutDeviceId As Integer) As Integer
            Return Keep("AudioDevice", {recordingDeviceId, playoutDeviceId})
        End Function

        Public Function setMicVolume(volume As Integer) As Integer
            Return Keep("MicVolume", volume)
        End Function

        Public Function setSpeakerVolume(volume As Integer) As Integer
            Return Keep("SpeakerVolume", volume)
        End Function

        Public Sub enableCallbackSendingSignaling(state As Boolean)
            m_SendSignaling = state
        End Sub

        Public Function getNumOfRecordingDevices() As Integer
            Return 0
        End Function

        Public Function getNumOfPlayoutDevices() As Integer
            Return 0
        End Function

        Public Function getNumOfVideoCaptureDevices() As Integer
            Return 0
        End Function

        Public Function getRecordingDeviceName(index As Integer, nameUTF8 As StringBuilder, nameUTF8Length As Integer) As Integer
            Return PortSIP_Errors.ECoreDeviceNotFound
        End Function

        Public Function getPlayoutDeviceName(index As Integer, nameUTF8 As StringBuilder, nameUTF8Length As Integer) As Integer
            Return PortSIP_Errors.ECoreDeviceNotFound
        End Function

        Public Function getVideoCaptureDeviceName(index As Integer, uniqueIdUTF8 As StringBuilder, uniqueIdUTF8Length As Integer, deviceNameUTF8 As StringBuilder, deviceNameUTF8Length As Integer) As Integer
            Return PortSIP_Errors.ECoreDeviceNotFound
        End Function

        Public Sub clearAudioCodec()
            m_Codecs.Clear()
        End Sub

        Public Function addAudioCodec(codecType As AUDIOCODEC_TYPE) As Integer
            m_Codecs.Add(codecType)
            Return 0
        End Function

#Region "Registration"

        ''' <summary>
        ''' The retryTimes argument is ignored, and the REGISTER is sent once. Nothing resends it
        ''' over UDP or refreshes the registration before it expires; the PortSIP SDK retries the
        ''' registration and keeps it refreshed.
        ''' </summary>
        Public Function registerServer(expires As Integer, retryTimes As Integer) As Integer
            If m_Server Is Nothing Then Return PortSIP_Errors.ECoreNotInitialized
            m_RegCallId = NewToken() & "@" & m_LocalIP
            m_RegTag = NewToken()
            m_RegChallenged = False
            m_RegExpires = expires
            Send(RegisterRequest(), 0)
            Return 0
        End Function

        Public Function unRegisterServer() As Integer
            If m_Server Is Nothing OrElse Len(m_RegCallId) = 0 Then Return PortSIP_Errors.ECoreNotInitialized
            m_RegExpires = 0
            Send(RegisterRequest(), 0)
            Return 0
        End Function

        Private Function RegisterRequest() As SipMessage
            m_RegCSeq += 1
            Dim m As New SipMessage With {.StartLine = "REGISTER sip:" & m_Domain & " SIP/2.0"}
            AddCommon(m, Aor() & ";tag=" & m_RegTag, Aor(), m_RegCallId, m_RegCSeq, "REGISTER")
            m.SetHeader("Expires", CStr(m_RegExpires))
            Return m
        End Function

        Private Sub OnRegisterResponse(m As SipMessage, sRaw As String)
            If m.StatusCode < 200 Then Exit Sub
            If m_RegExpires = 0 Then Exit Sub
            If (m.StatusCode = 401 OrElse m.StatusCode = 407) AndAlso Not m_RegChallenged Then
                m_RegChallenged = True
                Dim r As SipMessage = RegisterRequest()
                Authorize(r, m)
                Send(r, 0)
            ElseIf m.StatusCode < 300 Then
                m_RegChallenged = False
                m_Events.onRegisterSuccess(m_Index, m_Object, m.Reason, m.StatusCode, New StringBuilder(sRaw))
            Else
                m_Events.onRegisterFailure(m_Index, m_Object, m.Reason, m.StatusCode, New StringBuilder(sRaw))
            End If
        End Sub

#End Region

#Region "Calls"

        ''' <summary>Starts a call to callee (a number or a SIP URI); the positive session id.</summary>
        Public Function [call](callee As String, sendSdp As Boolean, videoCall As Boolean) As Integer
            If m_Server Is Nothing Then Return PortSIP_Errors.ECoreNotInitialized
            Dim s As New SipSession With {.CallId = NewToken() & "@" & m_LocalIP, .LocalTag = NewToken(), .State = "CALLING",
                .LocalParty = If(Len(m_Display) > 0, """" & m_Display & """ ", "") & Aor(), .RemoteParty = "<" & TargetUri(callee) & ">", .RemoteTarget = TargetUri(callee)}
            SyncLock m_Lock
                m_LastSession += 1
                s.Id = m_LastSession
                m_Sessions(s.Id) = s
            End SyncLock
            s.Invite = InDialog(s, "INVITE")
            If sendSdp Then AddSdp(s.Invite, "sendrecv")
            Send(s.Invite, s.Id)
            Return s.Id
        End Function

        ''' <summary>
        ''' The videoCall argument is ignored here, and the answer carries audio only.
        ''' </summary>
        Public Function answerCall(sessionId As Integer, videoCall As Boolean) As Integer
            Dim s As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr <> 0 Then Return iErr
            If s.State <> "RINGING" Then Return PortSIP_Errors.ECoreInvalidSessionState
            Dim r As SipMessage = Response(s.Invite, 200, "OK", s.LocalTag)
            AddSdp(r, "sendrecv")
            s.State = "ANSWERED"
            Send(r, s.Id)
            Return 0
        End Function

        ''' <summary>BYE for a call in progress, CANCEL for one still ringing out, 486 for one ringing in.</summary>
        Public Function hangUp(sessionId As Integer) As Integer
            Dim s As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr <> 0 Then Return iErr
            Select Case s.State
                Case "CALLING", "EARLY"
                    Send(InInviteTransaction(s, "CANCEL", s.Invite.CSeqNo, s.Invite.Header("To")), s.Id)
                Case "RINGING"
                    Send(Response(s.Invite, 486, "Busy Here", s.LocalTag), s.Id)
                Case Else
                    Send(InDialog(s, "BYE"), s.Id)
            End Select
            s.State = "CLOSED"
            Return 0
        End Function

        Public Function hold(sessionId As Integer) As Integer
            Return Reinvite(sessionId, True)
        End Function

        Public Function unHold(sessionId As Integer) As Integer
            Return Reinvite(sessionId, False)
        End Function

        Private Function Reinvite(sessionId As Integer, bHold As Boolean) As Integer
            Dim s As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr <> 0 Then Return iErr
            If s.Held = bHold Then Return If(bHold, PortSIP_Errors.ECoreCallAlreadyHold, PortSIP_Errors.ECoreCallNotHold)
            If s.State <> "CONNECTED" Then Return PortSIP_Errors.ECoreInvalidSessionState
            s.Held = bHold
            Dim m As SipMessage = InDialog(s, "INVITE")
            AddSdp(m, If(bHold, "sendonly", "sendrecv"))
            Send(m, s.Id)
            Return 0
        End Function

        Public Function refer(sessionId As Integer, referTo As String) As Integer
            Dim s As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr <> 0 Then Return iErr
            Dim m As SipMessage = InDialog(s, "REFER")
            m.SetHeader("Refer-To", "<" & TargetUri(referTo) & ">")
            m.SetHeader("Referred-By", Aor())
            Send(m, s.Id)
            Return 0
        End Function

        ''' <summary>REFER whose Refer-To replaces the other call (replaceSessionId) at its far end.</summary>
        Public Function attendedRefer(sessionId As Integer, replaceSessionId As Integer, referTo As String) As Integer
            Dim s As SipSession = Nothing, r As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr = 0 Then iErr = Find(replaceSessionId, r)
            If iErr <> 0 Then Return iErr
            Dim sReplaces As String = Uri.EscapeDataString(r.CallId & ";to-tag=" & r.RemoteTag & ";from-tag=" & r.LocalTag)
            Dim m As SipMessage = InDialog(s, "REFER")
            m.SetHeader("Refer-To", "<" & SipMessage.Uri(r.RemoteParty) & "?Replaces=" & sReplaces & ">")
            m.SetHeader("Referred-By", Aor())
            Send(m, s.Id)
            Return 0
        End Function

        ''' <summary>Answers a call ringing in with 302, its Contact the new target.</summary>
        Public Function forwardCall(sessionId As Integer, forwardTo As String) As Integer
            Dim s As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr <> 0 Then Return iErr
            If s.State <> "RINGING" Then Return PortSIP_Errors.ECoreInvalidSessionState
            Dim r As SipMessage = Response(s.Invite, 302, "Moved Temporarily", s.LocalTag)
            r.SetHeader("Contact", "<" & TargetUri(forwardTo) & ">")
            s.State = "CLOSED"
            Send(r, s.Id)
            Return 0
        End Function

        ''' <summary>Starts the call that a received REFER asks for; the new session id.</summary>
        Public Function acceptRefer(referId As Integer, referSignaling As String) As Integer
            Dim sTarget As String = ""
            SyncLock m_Lock
                If Not m_Refers.TryGetValue(referId, sTarget) Then Return PortSIP_Errors.ECoreCallIdNotFound
                m_Refers.Remove(referId)
            End SyncLock
            Return [call](sTarget.Split("?"c)(0), True, False)
        End Function

        ''' <summary>RFC 2833 telephone-event packets to the far side's media address.</summary>
        Public Function sendDtmf(sessionId As Integer, dtmfMethod As DTMF_METHOD, code As Integer, dtmfDuration As Integer, playDtmfTone As Boolean) As Integer
            Dim s As SipSession = Nothing
            Dim iErr As Integer = Find(sessionId, s)
            If iErr <> 0 Then Return iErr
            If s.State <> "CONNECTED" OrElse s.MediaPort = 0 Then Return PortSIP_Errors.ECoreInvalidSessionState
            Dim iSsrc As Integer = m_Random.Next()
            Dim iStamp As Integer = m_Random.Next()
            Using rtp As New UdpClient()
                For i As Integer = 0 To 3
                    Dim bEnd As Boolean = i >= 2
                    Dim iDuration As Integer = If(bEnd, dtmfDuration, dtmfDuration * (i + 1) \ 3) * 8
                    Dim b() As Byte = {&H80, CByte(101 Or If(i = 0, &H80, 0)), CByte((s.CSeq + i) >> 8 And &HFF), CByte((s.CSeq + i) And &HFF),
                        CByte(iStamp >> 24 And &HFF), CByte(iStamp >> 16 And &HFF), CByte(iStamp >> 8 And &HFF), CByte(iStamp And &HFF),
                        CByte(iSsrc >> 24 And &HFF), CByte(iSsrc >> 16 And &HFF), CByte(iSsrc >> 8 And &HFF), CByte(iSsrc And &HFF),
                        CByte(code), CByte(If(bEnd, &H80, 0) Or 10), CByte(iDuration >> 8 And &HFF), CByte(iDuration And &HFF)}
                    rtp.Send(b, b.Length, s.MediaHost, s.MediaPort)
                Next
            End Using
            Return 0
        End Function

#End Region

#Region "Messages"

        Private Function NewToken() As String
            Return Guid.NewGuid().ToString("N").Substring(0, 10)
        End Function

        Private Function Aor() As String
            Return "<sip:" & m_User & "@" & m_Domain & ">"
        End Function

        Private Function TargetUri(sTarget As String) As String
            If sTarget.StartsWith("sip:", StringComparison.OrdinalIgnoreCase) Then Return sTarget
            Return "sip:" & sTarget & If(sTarget.Contains("@"), "", "@" & m_Domain)
        End Function

        Private Function Find(sessionId As Integer, ByRef s As SipSession) As Integer
            SyncLock m_Lock
                If Not m_Sessions.TryGetValue(sessionId, s) OrElse s.State = "CLOSED" Then Return PortSIP_Errors.ECoreCallIdNotFound
            End SyncLock
            Return 0
        End Function

        Private Sub AddCommon(m As SipMessage, sFrom As String, sTo As String, sCallId As String, iCSeq As Integer, sMethod As String)
            m.SetHeader("Via", "SIP/2.0/UDP " & m_LocalIP & ":" & m_LocalPort & ";rport;branch=z9hG4bK" & NewToken())
            m.SetHeader("Max-Forwards", "70")
            m.SetHeader("From", sFrom)
            m.SetHeader("To", sTo)
            m.SetHeader("Call-ID", sCallId)
            m.SetHeader("CSeq", iCSeq & " " & sMethod)
            m.SetHeader("Contact", "<sip:" & m_User & "@" & m_LocalIP & ":" & m_LocalPort & ">")
            m.SetHeader("User-Agent", m_Agent)
        End Sub

        ''' <summary>A request inside the session's dialog (the INVITE that starts it included).</summary>
        Private Function InDialog(s As SipSession, sMethod As String) As SipMessage
            If sMethod <> "ACK" Then s.CSeq += 1
            Dim m As New SipMessage With {.StartLine = sMethod & " " & s.RemoteTarget & " SIP/2.0"}
            AddCommon(m, s.LocalParty & ";tag=" & s.LocalTag, s.RemoteParty & If(Len(s.RemoteTag) > 0, ";tag=" & s.RemoteTag, ""), s.CallId, s.CSeq, sMethod)
            Return m
        End Function

        ''' <summary>A CANCEL, or the ACK of a failure, in the INVITE's own transaction (its Via).</summary>
        Private Function InInviteTransaction(s As SipSession, sMethod As String, iCSeq As Integer, sTo As String) As SipMessage
            Dim m As New SipMessage With {.StartLine = sMethod & " " & s.Invite.RequestUri & " SIP/2.0"}
            For Each sName As String In {"Via", "From", "Call-ID"}
                m.SetHeader(sName, s.Invite.Header(sName))
            Next
            m.SetHeader("To", sTo)
            m.SetHeader("CSeq", iCSeq & " " & sMethod)
            m.SetHeader("Max-Forwards", "70")
            Return m
        End Function

        Private Function Response(req As SipMessage, iCode As Integer, sReason As String, Optional sToTag As String = "") As SipMessage
            Dim m As New SipMessage With {.StartLine = "SIP/2.0 " & iCode & " " & sReason}
            For Each h As String() In req.Headers
                If h(0) = "Via" OrElse h(0) = "Record-Route" Then m.Headers.Add(h)
            Next
            Dim sTo As String = req.Header("To")
            If Len(sToTag) > 0 AndAlso Len(SipMessage.Param(sTo, "tag")) = 0 Then sTo &= ";tag=" & sToTag
            m.SetHeader("From", req.Header("From"))
            m.SetHeader("To", sTo)
            m.SetHeader("Call-ID", req.Header("Call-ID"))
            m.SetHeader("CSeq", req.Header("CSeq"))
            m.SetHeader("Contact", "<sip:" & m_User & "@" & m_LocalIP & ":" & m_LocalPort & ">")
            m.SetHeader("Server", m_Agent)
            m.Source = req.Source
            Return m
        End Function

        Private Sub AddSdp(m As SipMessage, sDirection As String)
            Dim iPort As Integer = m_LocalPort + 10000
            Dim sPts As String = String.Join(" ", m_Codecs.Select(Function(c) CInt(c).ToString()))
            Dim sb As New StringBuilder
            sb.Append("v=0" & vbCrLf & "o=- " & iPort & " " & (Environment.TickCount And &H7FFFFFFF))
            sb.Append(" IN IP4 " & m_LocalIP & vbCrLf & "s=-" & vbCrLf & "c=IN IP4 " & m_LocalIP & vbCrLf & "t=0 0" & vbCrLf)
            sb.Append("m=audio " & iPort & " RTP/AVP " & If(Len(sPts) > 0, sPts & " ", "") & "101" & vbCrLf)
            For Each c As AUDIOCODEC_TYPE In m_Codecs
                sb.Append("a=rtpmap:" & CInt(c) & " " & Mid(c.ToString(), 12) & If(c = AUDIOCODEC_TYPE.AUDIOCODEC_OPUS, "/48000/2", "/8000") & vbCrLf)
            Next
            sb.Append("a=rtpmap:101 telephone-event/8000" & vbCrLf & "a=fmtp:101 0-15" & vbCrLf & "a=" & sDirection & vbCrLf)
            m.Body = sb.ToString()
            m.SetHeader("Content-Type", "application/sdp")
        End Sub

        ''' <summary>Takes the far side's media address and codec names from an SDP body.</summary>
        Private Function ReadSdp(s As SipSession, m As SipMessage) As String
            Dim sCodecs As New List(Of String)
            For Each sLine As String In m.Body.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If sLine.StartsWith("c=IN IP4 ") Then s.MediaHost = sLine.Substring(9).Trim()
                If sLine.StartsWith("m=audio ") Then s.MediaPort = CInt(Val(sLine.Substring(8)))
                If sLine.StartsWith("a=rtpmap:") AndAlso Not sLine.Contains("telephone-event") Then sCodecs.Add(sLine.Split(" "c)(1).Split("/"c)(0))
            Next
            Return String.Join("#", sCodecs)
        End Function

        Private Shared Function Md5Hex(sText As String) As String
            Using md5 As MD5 = MD5.Create()
                Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(sText)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>Adds the digest answer (RFC 2617, MD5) to a challenge in the response ch.</summary>
        Private Sub Authorize(req As SipMessage, ch As SipMessage)
            Dim bProxy As Boolean = ch.StatusCode = 407
            Dim sChallenge As String = ch.Header(If(bProxy, "Proxy-Authenticate", "WWW-Authenticate"))
            Dim sRealm As String = SipMessage.Param(sChallenge.Replace("Digest ", ""), "realm")
            Dim sNonce As String = SipMessage.Param(sChallenge, "nonce")
            Dim sQop As String = SipMessage.Param(sChallenge, "qop")
            Dim sOpaque As String = SipMessage.Param(sChallenge, "opaque")
            Dim sUri As String = req.RequestUri
            Dim sHa1 As String = Md5Hex(m_AuthName & ":" & sRealm & ":" & m_Password)
            Dim sHa2 As String = Md5Hex(req.Method & ":" & sUri)
            Dim sCnonce As String = NewToken()
            Dim sResponse As String = If(Len(sQop) > 0, Md5Hex(sHa1 & ":" & sNonce & ":00000001:" & sCnonce & ":auth:" & sHa2), Md5Hex(sHa1 & ":" & sNonce & ":" & sHa2))
            Dim sAuth As String = "Digest username=""" & m_AuthName & """, realm=""" & sRealm & """, nonce=""" & sNonce & """, uri=""" & sUri & """, response=""" & sResponse & """, algorithm=MD5"
            If Len(sQop) > 0 Then sAuth &= ", qop=auth, nc=00000001, cnonce=""" & sCnonce & """"
            If Len(sOpaque) > 0 Then sAuth &= ", opaque=""" & sOpaque & """"
            req.SetHeader(If(bProxy, "Proxy-Authorization", "Authorization"), sAuth)
        End Sub

        ''' <summary>
        ''' Each message goes out on a single UDP send and is never resent. A lost datagram is
        ''' simply lost, unlike the PortSIP SDK, which retransmits unanswered UDP requests as RFC
        ''' 3261 requires.
        ''' </summary>
        Private Sub Send(m As SipMessage, sessionId As Integer)
            Dim oSocket As UdpClient = m_Socket
            If oSocket Is Nothing Then Exit Sub
            Dim sText As String = m.ToString()
            Dim b() As Byte = Encoding.UTF8.GetBytes(sText)
            Try
                oSocket.Send(b, b.Length, If(m.Source, m_Server))
            Catch ex As Exception
                Exit Sub
            End Try
            If m_SendSignaling Then m_Events.onSendingSignaling(m_Index, m_Object, sessionId, New StringBuilder(sText))
        End Sub

        Private Sub ReceiveLoop(oState As Object)
            Dim oSocket As UdpClient = oState
            Do
                Dim ep As New IPEndPoint(IPAddress.Any, 0)
                Dim b() As Byte
                Try
                    b = oSocket.Receive(ep)
                Catch ex As Exception
                    Exit Do
                End Try
                Try
                    Dim sRaw As String = Encoding.UTF8.GetString(b)
                    Dim m As SipMessage = SipMessage.Parse(sRaw)
                    m.Source = ep
                    Dim s As SipSession = Nothing
                    SyncLock m_Lock
                        s = m_Sessions.Values.FirstOrDefault(Function(x) x.CallId = m.Header("Call-ID"))
                    End SyncLock
                    If m_SendSignaling Then m_Events.onReceivedSignaling(m_Index, m_Object, If(s Is Nothing, 0, s.Id), New StringBuilder(sRaw))
                    If m.IsRequest Then
                        OnRequest(m, s, sRaw)
                    ElseIf m.Header("Call-ID") = m_RegCallId Then
                        OnRegisterResponse(m, sRaw)
                    ElseIf s IsNot Nothing Then
                        OnResponse(m, s, sRaw)
                    End If
                Catch ex As Exception
                    Diagnostics.Trace.WriteLine("SIP: " & ex.Message)
                End Try
            Loop
        End Sub

        Private Sub OnResponse(m As SipMessage, s As SipSession, sRaw As String)
            Dim sb As New StringBuilder(sRaw)
            Dim iCode As Integer = m.StatusCode
            Select Case m.Method
                Case "INVITE"
                    If iCode >= 300 Then
                        ' The ACK of a final failure belongs to the INVITE's transaction.
                        Send(InInviteTransaction(s, "ACK", m.CSeqNo, m.Header("To")), s.Id)
                    End If
                    If m.CSeqNo <> s.Invite.CSeqNo Then
                        ' The answer to a re-INVITE (hold or resume).
                        If iCode >= 200 AndAlso iCode < 300 Then Send(InDialog(s, "ACK"), s.Id)
                        Exit Sub
                    End If
                    If s.State = "CLOSED" OrElse s.State = "CONNECTED" Then
                        If iCode >= 200 AndAlso iCode < 300 AndAlso s.State = "CLOSED" Then Send(InDialog(s, "ACK"), s.Id) : Send(InDialog(s, "BYE"), s.Id)
                        Exit Sub
                    End If
                    If Len(SipMessage.Param(m.Header("To"), "tag")) > 0 AndAlso iCode > 100 AndAlso iCode < 300 Then s.RemoteTag = SipMessage.Param(m.Header("To"), "tag")
                    If Len(m.Header("Contact")) > 0 AndAlso iCode < 300 AndAlso iCode > 100 Then s.RemoteTarget = SipMessage.Uri(m.Header("Contact"))
                    Dim sCodecs As String = If(Len(m.Body) > 0, ReadSdp(s, m), "")
                    If iCode = 100 Then
                        m_Events.onInviteTrying(m_Index, m_Object, s.Id)
                    ElseIf iCode = 183 Then
                        s.State = "EARLY"
                        m_Events.onInviteSessionProgress(m_Index, m_Object, s.Id, sCodecs, "", Len(m.Body) > 0, Len(sCodecs) > 0, False, sb)
                    ElseIf iCode < 200 Then
                        s.State = "EARLY"
                        m_Events.onInviteRinging(m_Index, m_Object, s.Id, m.Reason, iCode, sb)
                    ElseIf iCode < 300 Then
                        s.State = "CONNECTED"
                        Send(InDialog(s, "ACK"), s.Id)
                        m_Events.onInviteAnswered(m_Index, m_Object, s.Id, SipMessage.DisplayName(m.Header("From")), SipMessage.Uri(m.Header("From")), SipMessage.DisplayName(m.Header("To")), SipMessage.Uri(m.Header("To")), sCodecs, "", True, False, sb)
                        m_Events.onInviteConnected(m_Index, m_Object, s.Id)
                    ElseIf (iCode = 401 OrElse iCode = 407) AndAlso Not s.Challenged Then
                        s.Challenged = True
                        Dim r As SipMessage = InDialog(s, "INVITE")
                        r.Body = s.Invite.Body
                        r.SetHeader("Content-Type", s.Invite.Header("Content-Type"))
                        Authorize(r, m)
                        s.Invite = r
                        Send(r, s.Id)
                    Else
                        s.State = "CLOSED"
                        m_Events.onInviteFailure(m_Index, m_Object, s.Id, m.Reason, iCode, sb)
                    End If
                Case "REFER"
                    If iCode >= 200 AndAlso iCode < 300 Then
                        m_Events.onReferAccepted(m_Index, m_Object, s.Id)
                    ElseIf iCode >= 300 Then
                        m_Events.onReferRejected(m_Index, m_Object, s.Id, m.Reason, iCode)
                    End If
            End Select
        End Sub

        Private Sub OnRequest(m As SipMessage, s As SipSession, sRaw As String)
            Dim sb As New StringBuilder(sRaw)
            Select Case m.Method
                Case "INVITE"
                    If s IsNot Nothing AndAlso s.Incoming AndAlso m.CSeqNo = s.Invite.CSeqNo Then
                        ' The caller sent its INVITE again: it hears the last answer again.
                        Dim r As SipMessage = Response(s.Invite, If(s.State = "RINGING", 180, 200), If(s.State = "RINGING", "Ringing", "OK"), s.LocalTag)
                        If s.State <> "RINGING" Then AddSdp(r, "sendrecv")
                        If s.State <> "CLOSED" Then Send(r, s.Id)
                        Exit Sub
                    ElseIf s IsNot Nothing Then
                        ' A re-INVITE of a call in progress.
                        Dim sCodecs As String = ReadSdp(s, m)
                        Dim r As SipMessage = Response(m, 200, "OK")
                        AddSdp(r, "sendrecv")
                        Send(r, s.Id)
                        m_Events.onInviteUpdated(m_Index, m_Object, s.Id, sCodecs, "", True, False, sb)
                        Exit Sub
                    End If
                    s = New SipSession With {.CallId = m.Header("Call-ID"), .LocalTag = NewToken(), .Incoming = True, .State = "RINGING", .Invite = m,
                        .RemoteTag = SipMessage.Param(m.Header("From"), "tag"), .LocalParty = m.Header("To").Split(";"c)(0), .RemoteParty = m.Header("From").Split(";"c)(0),
                        .RemoteTarget = SipMessage.Uri(If(Len(m.Header("Contact")) > 0, m.Header("Contact"), m.Header("From")))}
                    SyncLock m_Lock
                        m_LastSession += 1
                        s.Id = m_LastSession
                        m_Sessions(s.Id) = s
                    End SyncLock
                    Dim sIncomingCodecs As String = ReadSdp(s, m)
                    Send(Response(m, 100, "Trying"), s.Id)
                    Send(Response(m, 180, "Ringing", s.LocalTag), s.Id)
                    m_Events.onInviteIncoming(m_Index, m_Object, s.Id, SipMessage.DisplayName(m.Header("From")), SipMessage.Uri(m.Header("From")), SipMessage.DisplayName(m.Header("To")), SipMessage.Uri(m.Header("To")), sIncomingCodecs, "", Len(sIncomingCodecs) > 0, False, sb)
                Case "ACK"
                    If s IsNot Nothing AndAlso s.State = "ANSWERED" Then
                        s.State = "CONNECTED"
                        m_Events.onInviteConnected(m_Index, m_Object, s.Id)
                    End If
                Case "BYE", "CANCEL"
                    Send(Response(m, If(s Is Nothing, 481, 200), If(s Is Nothing, "Call/Transaction Does Not Exist", "OK")), If(s Is Nothing, 0, s.Id))
                    If s Is Nothing OrElse s.State = "CLOSED" Then Exit Sub
                    If m.Method = "CANCEL" Then Send(Response(s.Invite, 487, "Request Terminated", s.LocalTag), s.Id)
                    s.State = "CLOSED"
                    m_Events.onInviteClosed(m_Index, m_Object, s.Id)
                Case "UPDATE"
                    If s Is Nothing Then Send(Response(m, 481, "Call/Transaction Does Not Exist"), 0) : Exit Sub
                    Send(Response(m, 200, "OK"), s.Id)
                    m_Events.onInviteUpdated(m_Index, m_Object, s.Id, ReadSdp(s, m), "", True, False, sb)
                Case "REFER"
                    If s Is Nothing Then Send(Response(m, 481, "Call/Transaction Does Not Exist"), 0) : Exit Sub
                    Dim iRefer As Integer
                    SyncLock m_Lock
                        m_LastSession += 1
                        iRefer = m_LastSession
                        m_Refers(iRefer) = SipMessage.Uri(m.Header("Refer-To"))
                    End SyncLock
                    Send(Response(m, 202, "Accepted"), s.Id)
                    m_Events.onReceivedRefer(m_Index, m_Object, s.Id, iRefer, m_Refers(iRefer), SipMessage.Uri(m.Header("From")), sb)
                Case "NOTIFY"
                    Send(Response(m, 200, "OK"), If(s Is Nothing, 0, s.Id))
                    If m.Header("Event").StartsWith("message-summary", StringComparison.OrdinalIgnoreCase) Then
                        ' "Voice-Message: 2/8 (1/0)" is 2 new, 8 old, 1 urgent new, 0 urgent old.
                        Dim n() As Integer = {0, 0, 0, 0}
                        Dim sAccount As String = ""
                        For Each sLine As String In m.Body.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                            If sLine.StartsWith("Message-Account:", StringComparison.OrdinalIgnoreCase) Then sAccount = sLine.Substring(16).Trim()
                            If sLine.StartsWith("Voice-Message:", StringComparison.OrdinalIgnoreCase) Then
                                Dim sNums() As String = sLine.Substring(14).Split({"/"c, "("c, ")"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                                For i As Integer = 0 To Math.Min(3, sNums.Length - 1)
                                    n(i) = CInt(Val(sNums(i)))
                                Next
                            End If
                        Next
                        m_Events.onWaitingVoiceMessage(m_Index, m_Object, sAccount, n(2), n(3), n(0), n(1))
                    End If
                Case Else
                    Send(Response(m, 200, "OK"), If(s Is Nothing, 0, s.Id))
            End Select
        End Sub

#End Region

    End Class

End Namespace
