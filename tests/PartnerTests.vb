' Partner-device mode (Branding2 PbxSip): the devUC stand-in beside the PBX stand-in.
Public Class PartnerTests
    Inherits DeviceTest

    ''' <summary>
    ''' One peer entry in Key=Value form, merged into Configuration by PartnerSettings; the tests
    ''' read its name Andy back for extension 201 through GetPeers, GetPeer, PeerEvent and a dialled
    ''' call's CalledContact.
    ''' </summary>
    Private Const Peers As String = "Peers\Peer\Id=Device:201,Peers\Peer\ShortName=201,Peers\Peer\Name=Andy"

    ''' <summary>
    ''' Builds partner-mode settings. Branding2 gets PbxSip=UC, and sBranding2 is appended as it is,
    ''' so it must begin with a comma, as ",SoftphoneLicense=SOFTPHONE" does. Proxy2 is set empty
    ''' and PickupCode to *8.
    ''' </summary>
    Private Shared Function PartnerSettings(Optional sBranding2 As String = "") As dbPacket
        Dim x As dbPacket = Host.Settings("LocationAreaId=5,PickupCode=*8,DisplayName=Reception,Proxy2=," & Peers, "Id=B2,PbxSip=UC" & sBranding2)
        ' Seeds one outgoing call to 201 in the configured call history; CallsAreHandedOn expects
        ' it back as the first entry of GetCalls.
        x.SubPacket("Configuration").Value("CallHistory\Call\Direction") = "OUT"
        x.SubPacket("Configuration").Value("CallHistory\Call\CallHistory\CalledTel") = "201"
        Return x
    End Function

    ''' <summary>
    ''' Loads a partner-mode device and waits for the ONHOOK state and then a READY event, both
    ''' searched from its first event. If either is missing after 10 seconds, the test fails.
    ''' </summary>
    Private Shared Function Loaded(Optional sBranding2 As String = "") As Host
        Dim h As New Host(PartnerSettings(sBranding2))
        Assert.True(h.Load().Success)
        Assert.NotNull(h.WaitForState("ONHOOK"))
        Assert.NotNull(h.WaitFor(Function(e) e.Value("Event") = "READY"))
        Return h
    End Function

    <Fact>
    Public Sub LoadsThroughThePartner()
        Dim h As Host = Loaded()
        Dim d As devSip.Device = h.Device
        Assert.Equal("127.0.0.1:5070", CType(d.GetProperty("CONFIGURATION"), dbPacket).Value("Proxy2"))
        Assert.Equal("Albany", CType(d.GetProperty("LOCATION"), dbPacket).Value("Area\Name"))
        ' The partner's location gives the local areas: 838 is dialled in seven digits.
        Assert.Equal("95550100", d.ExternalNo("838 555 0100"))
        Assert.Contains(CType(d.GetProperty("LOG"), dbPacket).SubPackets(), Function(r) r.Value("Data") = "Partner loaded")
        ' Passing this count as iFrom skips the events posted before the call.
        Dim n As Integer = h.Events.Count
        d.MakeCall("201")
        ' The engine's 100 Trying and 180 Ringing may post DIALING and RINGBACK before MakeCall
        ' posts its DIALING with the number and the caller's name.
        Dim xCall As dbPacket = h.WaitFor(Function(e) e.Value("State") = "DIALING" AndAlso e.Value("Call\CalledContact\Tel") = "201", 10, n)
        ' Andy comes from the Peers entry for 201, and Reception from the DisplayName in
        ' PartnerSettings.
        Assert.Equal("Andy", xCall.Value("Call\CalledContact\Name"))
        Assert.Equal("Reception", xCall.Value("Call\CallerContact\Name"))
        d.Hangup(xCall.Id)
        ' With a pickup code the softphone picks up itself.
        Assert.True(d.Pickup("202").Success)
        ' Pickup joins PickupCode and the number, so *8 then 202 gives *8202. gSipLog is one log
        ' shared by every device in the run, so this only checks that such an INVITE was sent at
        ' some point.
        Assert.Contains("INVITE sip:*8202@127.0.0.1", devSip.devSIPGlobal.gSipLog)
        Assert.IsType(Of devSip.ConfigControl2)(d.GetProperty("CONFIGURATIONCONTROL"))
        n = h.Events.Count
        ' The count is taken first, so only a FAILED posted after the NOLICENSE state is set can
        ' match.
        d.SetProperty("State", "NOLICENSE")
        Assert.NotNull(h.WaitForState("FAILED", 10, n))
    End Sub

    <Fact>
    Public Sub RefusedSoftphoneLicenceFailsLoad()
        ' The settings go through a file under Host.Home because the example runs as a child
        ' process, with that path as its quoted argument and no input. Its printed Load result
        ' must be the NOPERMISSION failure.
        Dim sFile As String = Path.Combine(Host.Home, "partner-settings.xml")
        File.WriteAllText(sFile, PartnerSettings(",SoftphoneLicense=SOFTPHONE").OuterXml)
        Assert.Contains("Load: <Result><Result>FAILURE</Result><ErrorCode>NOPERMISSION</ErrorCode>", Host.RunExample("""" & sFile & """", ""))
    End Sub

    <Fact>
    Public Sub CallsAreHandedOn()
        Dim h As Host = Loaded()
        Dim d As devSip.Device = h.Device
        Assert.Equal("Andy", d.GetPeers().SubPacket(1).Value("Name"))
        Assert.Equal("Andy", d.GetPeer("201").Value("Name"))
        Dim xPeer As dbPacket = Nothing
        ' Keeps the last PeerEvent packet. The check after MonitorPeer needs that event to be
        ' posted before MonitorPeer returns.
        AddHandler d.PeerEvent, Sub(p) xPeer = p
        Assert.True(d.MonitorPeer("201").Success)
        Assert.Equal("Andy", xPeer.Value("Name"))
        Assert.True(d.UnmonitorPeer("201").Success)
        Assert.True(d.AcceptPeer("201", True).Success)
        ' RequestPeer reports a pending result rather than a success.
        Assert.True(d.RequestPeer("201", "hi").Pending)
        ' The new message's Id is kept so that SetRead can mark it.
        Dim sMessage As String = d.SendMessage("201", New dbPacket("Message", "Text=Hello")).Value("Id")
        Assert.Equal("201", d.GetThreads(Nothing, 10).FirstEntity.Value("Destination"))
        Assert.Equal("Hello", d.GetMessages(New dbFilter("Destination", "201"), 10).FirstEntity.Value("Text"))
        Assert.True(d.SetRead("Message", sMessage, True).Success)
        Assert.True(d.AgentLogin("a1", "g1", "pw").Success)
        Assert.True(d.AgentLogout("a1", "g1").Success)
        Assert.Equal("*72", d.Feature("*72", "").Value("Code"))
        Assert.Equal("301", d.Deflect("x", "301").Value("Number"))
        Assert.Equal("ABORTED", d.Search("Contact", New dbPacket("Filter", "NotUc=1")).Value("ErrorCode"))
        ' The count is taken before Save, so the matched CONTACTUPDATE must carry the Id that Save
        ' returns.
        Dim n As Integer = h.Events.Count
        Dim sId As String = d.Save("Contact", "", New dbPacket("Contact", "Contact=Carl,Telephone\Phone1=205")).Value("Id")
        Assert.NotNull(h.WaitFor(Function(e) e.Value("Event") = "CONTACTUPDATE" AndAlso e.Id = sId, 10, n))
        Assert.Equal("Carl", d.Search("Contact", New dbFilter("Telephone", "205")).FirstEntity.Value("Contact"))
        Assert.Equal("Carl", d.GetContactData("Contact", sId).Value("Contact"))
        Assert.True(d.Delete("Contact", sId).Success)
        Assert.Equal("ShowContact", d.DoAction("ShowContact", sId).Value("Action"))
        Assert.Equal("Call", d.GetActions(New dbPacket("Contact", "Tel=201"), "Contact").Value("Action1\Text"))
        Assert.Equal(ValidationResult.EXTENSION, d.ValidateDestination("201", False))
        Assert.True(d.CacheStart("Contact").Success)
        Assert.True(d.CacheStop().Success)
        ' The partner's call history; with PbxCallHistory through Feature("CallHistory"), marked.
        Dim xCall As dbPacket = d.GetCalls(Nothing, 10, 1).FirstEntity
        Assert.Equal("201", xCall.Value("CallHistory\CalledTel"))
        Assert.False(xCall.HasValue("noshow"))
        ' Replacing Branding2 with PbxCallHistory=1 changes what the next GetCalls returns: the
        ' same entry, now with noshow=1. The joined string "201|1" checks both values in one
        ' assertion.
        d.SetProperty("BRANDING2", New Branding(New dbPacket("Branding2", "Id=B2,PbxSip=UC,PbxCallHistory=1")))
        xCall = d.GetCalls(Nothing, 10, 1).FirstEntity
        Assert.Equal("201|1", xCall.Value("CallHistory\CalledTel") & "|" & xCall.Value("noshow"))
        Assert.Equal("Device=200", "Device=" & CType(d.GetProperty("LOCALINFORMATION"), dbPacket).Value("Device"))
        Assert.Equal("Yes", CType(d.GetProperty("FEATURES"), dbPacket).Value("CallHistory"))
        Dim xCaps As dbPacket = d.GetProperty("CAPABILITIES")
        ' Four capabilities are joined with "|" so one assertion compares them all.
        Assert.Equal("Yes|No|No|Yes", String.Join("|", xCaps.Value("Agents"), xCaps.Value("Conference"), xCaps.Value("Video"), xCaps.Value("Hold")))
        Assert.Equal("Device", CType(d.GetProperty("PEERTYPES"), dbPacket).Value("PeerType1\ShortName"))
        Assert.IsType(Of Session)(d.GetProperty("SESSION"))
        Assert.Equal("Reception", d.GetProperty("DISPLAYNAME"))
        Assert.Equal("ONLINE", CType(d.GetProperty("DATA"), dbPacket).Value("State"))
        ' A property name outside the known ones is stored and returned as given.
        d.SetProperty("Colour", "blue")
        Assert.Equal("blue", d.GetProperty("Colour"))
    End Sub

End Class
