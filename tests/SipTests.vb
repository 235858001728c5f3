' The telephony jobs against the PBX stand-in (sipp playing stubs/pbx/pbx.xml).
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class SipTests
    Inherits DeviceTest

    ''' <summary>A device loaded and registered with the PBX stand-in.</summary>
    Private Shared m_LastExtension As Integer = 210

    Private Shared Function Registered(Optional sConfig As String = "") As Host
        ' Each device its own extension, so that calls reach the right one.
        m_LastExtension += 1
        Dim h As New Host(Host.Settings("Id=Sip" & m_LastExtension & ",Device=" & m_LastExtension & ",Username=" & m_LastExtension & If(Len(sConfig) > 0, "," & sConfig, "")))
        Assert.True(h.Load().Success)
        ' An ONHOOK state, searched from the first event, is taken as the sign that registration
        ' went through.
        Assert.NotNull(h.WaitForState("ONHOOK"))
        Return h
    End Function

    ''' <summary>A new call from h to 201, once connected; n, the count of the events before it.</summary>
    Private Shared Function Connected(h As Host, ByRef n As Integer) As String
        ' n is set through ByRef before dialling, so the caller's later waits skip the events of
        ' earlier calls. The returned Id is that of the first CONNECTED connection event after it.
        n = h.Events.Count
        h.Device.MakeCall("201")
        Return h.WaitForCall("CONNECTED", 10, n).Id
    End Function

    Private Shared Function SipLog() As String
        Return devSip.devSIPGlobal.gSipLog
    End Function

    ''' <summary>Whether the SIP log, from iFrom on, comes to match sPattern within iSeconds.</summary>
    Private Shared Function LogMatches(sPattern As String, Optional iSeconds As Integer = 8, Optional iFrom As Integer = 0) As Boolean
        Dim tEnd As Date = Now.AddSeconds(iSeconds)
        ' Substring(iFrom) limits the match to what was logged after a mark, such as an earlier
        ' log length. The log is polled every 100 ms until the deadline.
        Do Until Regex.IsMatch(SipLog().Substring(iFrom), sPattern)
            If Now > tEnd Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>Runs a scenario of stubs/pbx against the softphone's own SIP port.</summary>
    Private Shared Function CallSoftphone(sScenario As String, sArgs As String) As Process
        ' The softphone's SIP port is read from the last Contact header logged for the latest
        ' extension; if none was logged, Last throws. sipp gets -p 0 so it picks its own port, -m
        ' 1 so it stops after one call, and -s so the extension is the request user.
        Dim sPort As String = Regex.Matches(SipLog(), "Contact: <sip:" & m_LastExtension & "@127\.0\.0\.1:(\d+)>").Cast(Of Match)().Last().Groups(1).Value
        Return Pbx.Sipp(sScenario, "-p 0 -m 1 -timeout 20s -s " & m_LastExtension & " " & sArgs & " 127.0.0.1:" & sPort)
    End Function

    ''' <summary>
    ''' The defaults give caller 201 named Ann Lee, with ;purpose=info as the call-info parameters;
    ''' all three are passed to caller.xml as sipp keys.
    ''' </summary>
    Private Shared Function Caller(Optional sCaller As String = "201", Optional sName As String = "Ann Lee", Optional sCallInfo As String = ";purpose=info") As Process
        Return CallSoftphone("caller.xml", "-key caller " & sCaller & " -key callername """ & sName & """ -key callinfo """ & sCallInfo & """")
    End Function

    <Fact>
    Public Sub RegistersAndUnregisters()
        Dim h As Host = Registered()
        Assert.Contains("REGISTER sip:127.0.0.1 SIP/2.0", SipLog())
        Assert.Contains("username=""" & m_LastExtension & """", SipLog())
        Assert.Equal("ONHOOK", h.Device.State)
        h.Device.Unload()
        ' Unload sends the unregistering REGISTER with Expires: 0.
        Assert.Contains("Expires: 0", SipLog())
        ' The next Load registers through Proxy2, which falls back to Proxy, port included.
        Dim n As Integer = SipLog().Length
        Assert.True(h.Load().Success)
        Assert.True(LogMatches("Rcvd\r\nSIP/2\.0 200 OK\r\n((?!\r\n\r\n)[\s\S])*To: <sip:" & m_LastExtension & "@", 8, n))
    End Sub

    <Fact>
    Public Sub RegistrationFailures()
        ' Only the password is overridden, so the device uses the example settings' extension with
        ' a password the PBX rejects.
        Dim h As New Host(Host.Settings("Password=" & Common.EncodeText("wrong")))
        h.Load()
        Assert.NotNull(h.WaitForState("FAILED"))
        Assert.Equal("Registration error: Wrong password", h.WaitFor(Function(p) p.Value("Event") = "ERROR").Value("Text"))
        ' Nothing answers on port 5999: the check after 7.5 seconds fails the registration.
        h = New Host(Host.Settings("Proxy=127.0.0.1:5999"))
        h.Load()
        ' No FAILED within 6 seconds shows that the failure waits for the check at 7.5 seconds;
        ' the 15-second wait then catches it.
        Assert.Null(h.WaitForState("FAILED", 6))
        Assert.NotNull(h.WaitForState("FAILED", 15))
        Assert.Equal("Registration error: Could not connect to the server", h.WaitFor(Function(p) p.Value("Event") = "ERROR").Value("Text"))
    End Sub

    <Fact>
    Public Sub OutgoingCallConnectsAndClears()
        Dim h As Host = Registered()
        Dim d As devSip.Device = h.Device
        Assert.Equal("NODESTINATION", d.MakeCall("").Value("ErrorCode"))
        Dim n As Integer = h.Events.Count
        ' The number is expected to be sent as 902079460000: spaces and brackets dropped, +44 and
        ' (0) replaced by 0, and 9 put in front.
        Assert.True(d.MakeCall("+44 (0)20 7946 0000").Success)
        Assert.Contains("INVITE sip:902079460000@127.0.0.1 SIP/2.0", SipLog())
        Assert.Contains("a=rtpmap:8 PCMA/8000", SipLog())
        Assert.NotNull(h.WaitForCall("DIALING", 10, n))
        Assert.NotNull(h.WaitForCall("RINGBACK", 10, n))
        Dim xCall As dbPacket = h.WaitForCall("CONNECTED", 10, n)
        Assert.Equal("Far Phone", xCall.Value("Call\CalledContact\Name"))
        ' The CONNECTED event carries a Hold command addressed to its own connection Id.
        Assert.Contains("Hold(,ConnectionId=" & xCall.Id & ")", xCall.OuterXml)
        Assert.True(d.Hangup(xCall.Id).Success)
        Assert.NotNull(h.WaitForCleared(5, n))
        Assert.NotNull(h.WaitForState("ONHOOK", 10, n))
        Assert.Contains("BYE sip:", SipLog())
        ' An empty Id gives MISSINGPARAMETER, while the Id of the call just cleared gives
        ' NOENTITY.
        Assert.Equal("MISSINGPARAMETER", d.Hangup("").Value("ErrorCode"))
        Assert.Equal("NOENTITY", d.Hangup(xCall.Id).Value("ErrorCode"))
    End Sub

    <Fact>
    Public Sub BusyNumber()
        Dim h As Host = Registered()
        Dim n As Integer = h.Events.Count
        ' Dialling 486 is expected to end in BUSY, followed by a CONNECTIONREMOVE for the call.
        h.Device.MakeCall("486")
        Assert.NotNull(h.WaitForCall("BUSY", 10, n))
        Assert.NotNull(h.WaitForCleared(5, n))
    End Sub

    <Fact>
    Public Sub IncomingCallAnsweredThenClearedByFarEnd()
        Dim h As Host = Registered()
        Dim n As Integer = h.Events.Count
        Using p As Process = Caller()
            Dim xRinging As dbPacket = h.WaitForCall("RINGING", 10, n)
            Assert.Equal("201", xRinging.Value("Call\CallerContact\Tel"))
            Assert.Equal("Ann Lee", xRinging.Value("Call\CallerContact\Name"))
            ' The ringing call's Id is also the device's RingingConnectionId and, once the call is
            ' answered, its ConnectedConnectionId.
            Assert.Equal(xRinging.Id, h.Device.RingingConnectionId)
            Assert.True(h.Device.Answer(xRinging.Id).Success)
            Assert.True(h.WaitForCall("CONNECTED", 10, n) IsNot Nothing, "CONNECTED")
            Assert.Equal(xRinging.Id, h.Device.ConnectedConnectionId)
            ' The far end clears the call, so the wait allows 15 seconds.
            Assert.True(h.WaitForCleared(15, n) IsNot Nothing, "CLEARED")
            Assert.True(h.WaitForState("ONHOOK", 10, n) IsNot Nothing, "ONHOOK")
            ' Over 2 seconds: the call goes into the history.
            Dim xDone As dbPacket = h.WaitFor(Function(e) e.Value("Event") = "CONNECTIONCOMPLETE", 10, n)
            Assert.Equal("201", xDone.Value("CallHistory\CallerTel"))
            Assert.Equal("I", xDone.Value("Direction"))
        End Using
    End Sub

    <Fact>
    Public Sub AnswerHoldsTheConnectedCall()
        Dim h As Host = Registered()
        Dim n As Integer
        ' Connected leaves n just before the first call, so the RINGING found next belongs to the
        ' incoming call.
        Dim sFirst As String = Connected(h, n)
        Using p As Process = Caller()
            Dim sSecond As String = h.WaitForCall("RINGING", 10, n).Id
            ' The call that rings in a later slot shows in the device state.
            Assert.NotNull(h.WaitForState("RINGING", 10, n))
            Assert.True(h.Device.Answer(sSecond).Success)
            ' Answering the second call puts the first into HELD; the second then connects, and a
            ' cleared call is awaited.
            Assert.NotNull(h.WaitFor(Function(e) e.Id = sFirst AndAlso e.Value("State") = "HELD", 10, n))
            Assert.NotNull(h.WaitFor(Function(e) e.Id = sSecond AndAlso e.Value("State") = "CONNECTED", 10, n))
            Assert.NotNull(h.WaitForCleared(8, n))
        End Using
        ' The held first call is hung up after the Using block has ended.
        h.Device.Hangup(sFirst)
    End Sub

    <Fact>
    Public Sub ManagedBlindTransfer()
        ' A Samsung SCM server: a blind transfer becomes a consult call completed a second later.
        ' Its port lies outside the softphones' own (5000 to 5999), which devices still about hold,
        ' and outside sipp's media ports (6000 upward).
        Using oSamsung As New Pbx(7075, "SAMSUNG SCM")
            ' The device registers with the SAMSUNG SCM server on port 7075 rather than the run's
            ' PBX. The Using block stops that sipp at the end.
            Dim h As Host = Registered("Proxy=127.0.0.1:7075")
            Dim n As Integer
            Assert.Equal("NOENTITY", h.Device.TransferBlind("nosuchcall", "204").Value("ErrorCode"))
            Dim sFirst As String = Connected(h, n)
            Assert.True(h.Device.TransferBlind(sFirst, "204").Success)
            ' The blind transfer shows as the first call held for transfer plus a new consult call
            ' dialling. The REFER with Replaces then shows it was completed as an attended
            ' transfer.
            Assert.NotNull(h.WaitFor(Function(e) e.Id = sFirst AndAlso e.Value("State") = "HELDXFER", 10, n))
            Dim sConsult As String = h.WaitFor(Function(e) e.Id <> sFirst AndAlso e.Value("State") = "DIALING", 10, n).Id
            Assert.True(LogMatches("Refer-To: <sip:204@127.0.0.1\?Replaces="))
            AssertTransferred(h, n, sFirst, sConsult)
        End Using
    End Sub

    <Fact>
    Public Sub IncomingCallerForms()
        Dim h As Host = Registered()
        Dim n As Integer = h.Events.Count
        ' %2B is the percent-encoded plus sign, so the caller's number must arrive as
        ' +442079460000. answer-after=0 in the call info makes the softphone answer by itself.
        Using p As Process = Caller("%2B442079460000", "Bob", ";answer-after=0")
            Dim xRinging As dbPacket = h.WaitForCall("RINGING", 10, n)
            Assert.Equal("+442079460000", xRinging.Value("Call\CallerContact\Tel"))
            ' answer-after=0: the softphone answers by itself.
            Assert.NotNull(h.WaitForCall("CONNECTED", 10, n))
            h.Device.Hangup(xRinging.Id)
            Assert.NotNull(h.WaitForCleared(5, n))
        End Using
        ' A short call is not written to the history.
        Assert.Null(h.WaitFor(Function(e) e.Value("Event") = "CONNECTIONCOMPLETE", 1, n))
        n = h.Events.Count
        ' With the caller name ClickToDial, the call shows as DIALBACK, and its caller number is
        ' the device's own extension.
        Using p As Process = Caller("201", "ClickToDial")
            Dim xBack As dbPacket = h.WaitForCall("DIALBACK", 10, n)
            Assert.Equal(CStr(m_LastExtension), xBack.Value("Call\CallerContact\Tel"))
            h.Device.Hangup(xBack.Id)
        End Using
    End Sub

    <Fact>
    Public Sub HoldUnholdAndDtmf()
        Dim h As Host = Registered()
        Dim d As devSip.Device = h.Device
        Dim n As Integer
        Dim sId As String = Connected(h, n)
        ' Binding the media port announced to the sipp PBX lets this test receive the softphone's
        ' RTP. The 3-second timeout makes Receive throw instead of blocking the test.
        Using rtp As New UdpClient(New IPEndPoint(IPAddress.Loopback, Pbx.MediaPort))
            rtp.Client.ReceiveTimeout = 3000
            Assert.True(d.SendDTMF(sId, "1#").Success)
            Dim ep As New IPEndPoint(IPAddress.Any, 0)
            Dim sEvents As String = ""
            For i As Integer = 1 To 8
                Dim b() As Byte = rtp.Receive(ep)
                ' Masking the second header byte with &H7F drops the RTP marker bit, leaving the
                ' payload type, which must be 101.
                Assert.Equal(101, b(1) And &H7F)
                ' Byte 12 is the first byte after the fixed 12-byte RTP header and holds the DTMF
                ' event code: 1 for the digit 1 and 11 for #. Four packets per digit give the
                ' expected string.
                sEvents &= b(12) & ","
            Next
            Assert.Equal("1,1,1,1,11,11,11,11,", sEvents)
        End Using
        n = h.Events.Count
        Assert.True(d.Hold(sId).Success)
        Assert.NotNull(h.WaitForCall("HELD", 10, n))
        ' The hold re-INVITE offers the stream as sendonly.
        Assert.Contains("a=sendonly", SipLog())
        Assert.Equal("NOENTITY", d.SendDTMF("nosuchcall", "1").Value("ErrorCode"))
        Assert.Equal("NOENTITY", d.Unhold("nosuchcall").Value("ErrorCode"))
        Assert.True(d.Unhold(sId).Success)
        Assert.NotNull(h.WaitForCall("CONNECTED", 10, n))
        ' Hold on an already held call still succeeds. The Unhold command is only pending, and the
        ' state read straight away is CONNECTED.
        Assert.True(d.Hold(sId).Success)
        Assert.True(d.Hold(sId).Success)
        Assert.True(d.ConnectionCommand("Unhold(,ConnectionId=" & sId & ")", "").Pending)
        Assert.Equal("CONNECTED", d.GetConnection(sId).State)
        d.Hangup(sId)
    End Sub

    <Fact>
    Public Sub ConnectionsAreListed()
        Dim h As Host = Registered()
        Dim d As devSip.Device = h.Device
        Dim n As Integer
        Dim sFirst As String = Connected(h, n)
        Assert.True(d.SetupTransfer(sFirst, "202").Success)
        Assert.NotNull(h.WaitForCall("HELDXFER", 10, n))
        ' Once the consult call rings back, as its user hears it: a 100 or 180 that the engine
        ' takes while the call is hung up would post it again after its CONNECTIONREMOVE.
        Dim sConsult As String = h.WaitFor(Function(e) e.Id <> sFirst AndAlso e.Value("State") = "RINGBACK", 10, n).Id
        ' Indexing the device by the consult call's Id gives its position, 2, and GetConnection(1)
        ' gives the first call. GetConnectionId takes a comma-separated list of states.
        Assert.Equal(2, d.ConnectionsCount)
        Assert.Equal(2, d(sConsult))
        Assert.Equal(sFirst, d.GetConnection(1).Id)
        Assert.Equal(sFirst, d.GetConnectionId("Held,HeldXfer"))
        Assert.Equal(sFirst, d.HeldConnectionId)
        Assert.Equal(2, CType(d.GetProperty("CONNECTIONS"), dbPacket).Count)
        ' TransferCancel returns Nothing here, and the first call reconnects. That leaves one
        ' connection and none Disconnected, for which GetConnectionId gives an empty string.
        Assert.True(d.TransferCancel(sFirst, sConsult) Is Nothing)
        Assert.NotNull(h.WaitFor(Function(e) e.Id = sFirst AndAlso e.Value("State") = "CONNECTED", 10, n))
        Assert.Equal(1, d.ConnectionsCount)
        Assert.Equal("", d.GetConnectionId("Disconnected"))
        d.Hangup(sFirst)
    End Sub

    ''' <summary>Asserts that the PBX ends each transferred call and the softphone goes on hook.</summary>
    Private Shared Sub AssertTransferred(h As Host, iFrom As Integer, ParamArray sIds() As String)
        ' Each call Id needs its own CONNECTIONREMOVE after iFrom before ONHOOK is awaited.
        For Each sId As String In sIds
            Assert.True(h.WaitFor(Function(e) e.Id = sId AndAlso e.Value("Event") = "CONNECTIONREMOVE", 10, iFrom) IsNot Nothing, "CONNECTIONREMOVE " & sId)
        Next
        Assert.NotNull(h.WaitForState("ONHOOK", 10, iFrom))
    End Sub

    <Fact>
    Public Sub Transfers()
        Dim h As Host = Registered()
        Dim d As devSip.Device = h.Device
        Dim n As Integer
        Dim sFirst As String = Connected(h, n)
        ' Attended, after the consult call answered: REFER with Replaces.
        d.SetupConference(sFirst, "202")
        Dim sConsult As String = h.WaitFor(Function(e) e.Id <> sFirst AndAlso e.Value("State") = "CONNECTED", 10, n).Id
        Assert.True(d.ConnectionCommand("Complete(,ConnectionId=" & sConsult & ",HeldConnectionId=" & sFirst & ")", "").Pending)
        Assert.True(LogMatches("Refer-To: <sip:202@127.0.0.1\?Replaces="))
        AssertTransferred(h, n, sFirst, sConsult)
        ' While the consult call still rings: TRANSFERING, then the REFER once it answers.
        sFirst = Connected(h, n)
        d.SetupTransfer(sFirst, "203")
        sConsult = h.WaitFor(Function(e) e.Id <> sFirst AndAlso e.Value("State") = "RINGBACK", 10, n).Id
        Assert.True(d.TransferComplete(sFirst, sConsult).Success)
        Assert.NotNull(h.WaitFor(Function(e) e.Id = sFirst AndAlso e.Value("State") = "TRANSFERING", 10, n))
        Assert.True(LogMatches("Refer-To: <sip:203@127.0.0.1\?Replaces="))
        AssertTransferred(h, n, sFirst, sConsult)
        ' Blind.
        sFirst = Connected(h, n)
        Assert.True(d.TransferBlind(sFirst, "301").Success)
        ' A blind REFER carries the target alone, without Replaces.
        Assert.Contains("Refer-To: <sip:301@127.0.0.1>", SipLog())
        AssertTransferred(h, n, sFirst)
    End Sub

    <Fact>
    Public Sub FarEndTransfersTheCall()
        Dim h As Host = Registered()
        Dim n As Integer = h.Events.Count
        ' refer.xml makes the far end refer the call to 301, and the softphone is expected to dial
        ' 301 itself.
        Using p As Process = CallSoftphone("refer.xml", "-key target 301")
            Assert.NotNull(h.WaitFor(Function(e) e.Value("State") = "DIALING" AndAlso e.Value("Call\CalledContact\Tel") = "301", 8, n))
        End Using
    End Sub

    <Fact>
    Public Sub DeflectAndFeature()
        Dim h As Host = Registered()
        Dim d As devSip.Device = h.Device
        Dim n As Integer = h.Events.Count
        Using p As Process = Caller()
            Dim sId As String = h.WaitForCall("RINGING", 10, n).Id
            Assert.Equal("NODESTINATION", d.Deflect(sId, "").Value("ErrorCode"))
            Assert.True(d.Deflect(sId, "301").Success)
            Assert.NotNull(h.WaitForCleared(5, n))
            Assert.Contains("SIP/2.0 302 Moved Temporarily", SipLog())
        End Using
        Assert.Equal("NODESTINATION", d.Feature("", "").Value("ErrorCode"))
        Assert.True(d.Feature("*72", "").Success)
        Assert.Contains("INVITE sip:*72@127.0.0.1", SipLog())
    End Sub

    <Fact>
    Public Sub VoicemailAndVideo()
        Dim h As Host = Registered()
        Dim n As Integer = h.Events.Count
        ' voicemail.xml runs to its end, waiting up to 5 seconds. An Update event with
        ' MessageState 2 must follow, and the DATA property must show the same value.
        CallSoftphone("voicemail.xml", "").WaitForExit(5000)
        Assert.NotNull(h.WaitFor(Function(e) e.Value("Event") = "Update" AndAlso e.Value("MessageState") = "2", 10, n))
        Assert.Equal("2", CType(h.Device.GetProperty("DATA"), dbPacket).Value("MessageState"))
        h.Device.MakeCall("201")
        Dim sId As String = h.WaitForCall("CONNECTED", 10, n).Id
        ' BeginVideo reports a pending result, and the VideoStart event must carry the same
        ' connection Id.
        Assert.True(h.Device.BeginVideo(sId).Pending)
        Assert.Equal(sId, h.WaitFor(Function(e) e.Value("Event") = "VideoStart", 10, n).Id)
        h.Device.Hangup(sId)
    End Sub

End Class
