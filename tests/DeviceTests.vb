' The device's own jobs: licence, configuration, properties, local contacts, contact forms, peers.
Public Class DeviceTests
    Inherits DeviceTest

    <Fact>
    Public Sub LoadWithoutLicenceFails()
        ' The example without -licove: the licence server cannot be reached.
        Dim sOut As String = Host.RunExample("", "")
        ' ERROR comes with some event number, followed by a FAILED state update and a FAILURE load
        ' result.
        Assert.Matches("Event: <Packet><EventNo>\d+</EventNo><Event>ERROR</Event>", sOut)
        Assert.Contains("<Event>STATEUPDATE</Event><State>FAILED</State>", sOut)
        Assert.Contains("Load: <Result><Result>FAILURE</Result>", sOut)
    End Sub

    <Fact>
    Public Sub InitializeKeepsAnEqualConfiguration()
        Dim h As New Host
        Dim xConfig As New dbPacket("Configuration", "Server=127.0.0.1,Device=200")
        ' With no Id in the configuration, Initialize gives the device a 36-character id of hex
        ' digits and hyphens, shaped like a GUID.
        h.Device.Initialize(xConfig)
        Dim sId As String = h.Device.Id
        Assert.Matches("^[0-9a-f-]{36}$", sId)
        ' Initializing again with a clone of the same configuration keeps that id.
        h.Device.Initialize(xConfig.Clone(""))
        Assert.Equal(sId, h.Device.Id)
        ' CONFIGURATION returns the stored configuration with the generated Id filled in.
        Dim xRead As dbPacket = h.Device.GetProperty("CONFIGURATION")
        Assert.Equal(sId, xRead.Value("Id"))
        Assert.Equal("200", xRead.Value("Device"))
    End Sub

    <Fact>
    Public Sub PropertiesAnswer()
        Dim h As New Host
        Dim d As devSip.Device = h.Device
        Dim xCaps As dbPacket = d.GetProperty("CAPABILITIES")
        Assert.Equal("Yes", xCaps.Value("FirstParty"))
        Assert.Equal("No", xCaps.Value("Video"))
        Assert.Equal("Extension", CType(d.GetProperty("PEERTYPES"), dbPacket).Value("PeerType1\Name"))
        Assert.Equal("devSIP.Device", d.GetProperty("SHORTNAME"))
        Assert.Equal("Device", d.GetProperty("TYPE"))
        Assert.Equal("Softphone", d.GetProperty("NAME"))
        Assert.Equal("Contacts", d.GetProperty("ABNAME"))
        ' Before Load the state is INITIALIZING.
        Assert.Equal("INITIALIZING", CType(d.GetProperty("DATA"), dbPacket).Value("State"))
        Assert.Equal("Log", CType(d.GetProperty("LOG"), dbPacket).Name)
        Assert.True(String.IsNullOrEmpty(d.GetProperty("ERROR")))
        Assert.Equal("Settings", CType(d.GetProperty("SETTINGS"), dbPacket).Name)
        Assert.Equal("LocalInformation", CType(d.GetProperty("LOCALINFORMATION"), dbPacket).Name)
        Assert.Equal("Features", CType(d.GetProperty("FEATURES"), dbPacket).Name)
        Assert.Equal(2, CType(d.GetProperty("AUDIODEVICES"), dbPacket).Count)
        Assert.Equal("Contact16", d.GetProperty("ACTIONPICTURE"))
        Assert.Null(d.GetProperty("USER"))
        Assert.Equal(0, CType(d.GetProperty("CONNECTIONS"), dbPacket).Count)
        ' An unknown name gives an empty string, whereas USER gives Nothing.
        Assert.Equal("", d.GetProperty("NoSuchValue"))
        Assert.Equal("HKEY_CURRENT_USER\Software\UCClient", d.RegistryKey())
        ' ICON16 and ICON give a 16-pixel picture; a name such as Other gives 32 pixels.
        Assert.Equal(16, d.GetPicture("ICON16").Width)
        Assert.Equal(16, d.GetPicture("ICON").Width)
        Assert.Equal(32, d.GetPicture("Other").Width)
    End Sub

    <Fact>
    Public Sub SetPropertyBrandingAndTranslation()
        Dim h As New Host(Host.Settings("PairedDeviceId=7"))
        Dim d As devSip.Device = h.Device
        d.SetProperty("BRANDING2", Nothing)
        Assert.Equal("HKEY_CURRENT_USER\Software\UCClient", d.RegistryKey())
        ' The key uses the display name with its space removed: Other App gives OtherApp.
        d.SetProperty("BRANDING2", New Branding(New dbPacket("Branding2", "Id=B2,ApplicationDisplayName=Other App")))
        Assert.Equal("HKEY_CURRENT_USER\Software\OtherApp", d.RegistryKey())
        d.SetProperty("BRANDING", New Branding(New dbPacket("Branding", "Id=B,ApplicationDisplayName=Third")))
        ' A BRANDING2 with Id brandnone does not override, so the key comes from BRANDING's Third.
        d.SetProperty("BRANDING2", New Branding(New dbPacket("Branding2", "Id=brandnone")))
        Assert.Equal("HKEY_CURRENT_USER\Software\Third", d.RegistryKey())
        Dim oTranslation As New Translation
        oTranslation.Texts("Softphone") = "Telefon"
        ' DISPLAYNAME is the NAME, Softphone, passed through the translation.
        d.SetProperty("TRANSLATION", oTranslation)
        Assert.Equal("Telefon", d.GetProperty("DISPLAYNAME"))
    End Sub

    <Fact>
    Public Sub PeersVideoAndUnsupportedCalls()
        Dim h As New Host
        Dim d As devSip.Device = h.Device
        ' An unknown number gets a name built from it, Extension 205, though GetPeers is empty
        ' without sample peers.
        Assert.Equal("Extension 205", d.GetPeer("205").Value("Name"))
        Assert.Equal(0, d.GetPeers().Count)
        ' Monitoring is left pending, while UnmonitorPeer below is not supported.
        Assert.True(d.MonitorPeer("205").Pending)
        ' Empty gives NOTHING, an address with @ gives MATCH, four digits an EXTENSION and 0123456
        ' a MATCH.
        Assert.Equal(ValidationResult.NOTHING, d.ValidateDestination("", True))
        Assert.Equal(ValidationResult.MATCH, d.ValidateDestination("ann@example.org", True))
        Assert.Equal(ValidationResult.EXTENSION, d.ValidateDestination("1234", False))
        Assert.Equal(ValidationResult.MATCH, d.ValidateDestination("0123456", False))
        ' Without a call id BeginVideo reports a missing parameter; with an unknown one, no
        ' entity.
        Assert.Equal("MISSINGPARAMETER", d.BeginVideo("").Value("ErrorCode"))
        Assert.Equal("NOENTITY", d.BeginVideo("x").Value("ErrorCode"))
        ' Each of these commands answers with the COMMANDNOTSUPPORTED error code.
        For Each r As dbResult In {d.EndVideo("x"), d.RecordStart("x", "f"), d.RecordStop("x"), d.RecordSuspend("x"), d.RecordResume("x"),
                                   d.AgentLogin("a", "g", "p"), d.AgentLogout("a", "g"), d.AgentChangeState("a", "s"), d.SendMessage("201", New dbPacket),
                                   d.GetThreads(Nothing, 10), d.GetMessages(Nothing, 10), d.SetRead("Message", "1", True), d.UnmonitorPeer("205"),
                                   d.AcceptPeer("205", True), d.RequestPeer("205", "hi"), d.CacheStart("Contact"), d.CacheStop(), d.CacheRecord(),
                                   d.TransferVM("x", "201"), d.ConferenceComplete("x", "y")}
            Assert.Equal("COMMANDNOTSUPPORTED", r.Value("ErrorCode"))
        Next
        ' The sample peers come with -beta on the command line.
        Assert.Contains("<Name>Andy</Name>", Host.RunExample("-beta", "GetPeers" & vbLf))
    End Sub

    <Fact>
    Public Sub LocalContacts()
        Dim h As New Host
        Dim d As devSip.Device = h.Device
        h.Load()
        ' Save checks the packet against the type: a Contact packet saved as Company gives
        ' WRONGTYPE.
        Assert.Equal("WRONGTYPE", d.Save("Company", "", New dbPacket("Contact", "Contact=X")).Value("ErrorCode"))
        Dim res As dbResult = d.Save("Contact", "", New dbPacket("Contact", "Contact=Ann Lee,Company=Acme Ltd,Telephone\Phone1=+44 20 7946-0000,Telephone\Phone2=201"))
        Assert.True(res.Success)
        Dim sId As String = res.Value("Id")
        ' TelSearch keeps only the digits of each phone, between commas: +44 20 7946-0000 and 201
        ' give ,442079460000,201,.
        Assert.Equal(",442079460000,201,", res.Value("TelSearch"))
        Assert.Contains("Acme", res.Value("WordSearch"))
        ' The save is also announced by a CONTACTUPDATE event with the contact's Id, which WaitFor
        ' waits for.
        Assert.NotNull(h.WaitFor(Function(p) p.Value("Event") = "CONTACTUPDATE" AndAlso p.Value("Id") = sId))
        Dim sFile As String = Path.Combine(Host.Home, "config", "Contacts.dat")
        ' Contacts.dat holds one sub-packet per contact, named Id followed by its id.
        Assert.Equal(sId, UCDatabase.StringToPacket(File.ReadAllText(sFile)).SubPacket("Id" & sId).Value("Id"))

        Assert.Equal("Ann Lee", d.Search("Contact", New dbFilter("Id", "x:" & sId)).FirstEntity.Value("Contact"))
        ' Who matches the company case-insensitively, and DisplayName joins name and company with
        ' a comma.
        Assert.Equal("Ann Lee, Acme Ltd", d.Search("Contact", New dbFilter("Who", "acme")).FirstEntity.Value("DisplayName"))
        Assert.True(d.Search("Contact", New dbFilter("Telephone", "201")).Success)
        ' A telephone search needs a whole number: 201 is found, but 20, which appears inside both
        ' stored numbers, is not.
        Assert.Equal("NODATA", d.Search("Contact", New dbFilter("Telephone", "20")).Value("ErrorCode"))
        Assert.Equal("Ann Lee", d.GetContactData("Contact", sId).Value("Contact"))
        Assert.Equal("NODATA", d.GetContactData("Contact", "nobody").Value("ErrorCode"))

        ' Deleting announces CONTACTREMOVE and drops the sub-packet from Contacts.dat.
        Assert.True(d.Delete("Contact", sId).Success)
        Assert.NotNull(h.WaitFor(Function(p) p.Value("Event") = "CONTACTREMOVE" AndAlso p.Value("Id") = sId))
        Assert.Equal("NODATA", d.GetContactData("Contact", sId).Value("ErrorCode"))
        Assert.False(UCDatabase.StringToPacket(File.ReadAllText(sFile)).HasSubPacket("Id" & sId))
    End Sub

    ''' <summary>
    ''' Pumps pending messages first, then takes the last contact form among the open forms, or
    ''' Nothing if none is open.
    ''' </summary>
    Private Shared Function OpenContactForm() As devSip.frmContact
        Application.DoEvents()
        Return Application.OpenForms.OfType(Of devSip.frmContact)().LastOrDefault()
    End Function

    <Fact>
    Public Sub ContactFormsCreateAndShow()
        Dim h As New Host
        Dim d As devSip.Device = h.Device
        h.Load()
        ' Tel and Location are given alongside DisplayTel; the form fills Phone1 from DisplayTel
        ' and Town from the area name.
        Dim xValues As New dbPacket("Contact", "DisplayTel=020 7946 0000,Tel=442079460000,Location\Area\Name=London,Location\Area\NonGeographic=0")
        Assert.True(d.DoAction("CreateContact", "", xValues).Success)
        Dim frm As devSip.frmContact = OpenContactForm()
        Assert.Equal("020 7946 0000", frm.Fields("Telephone\Phone1").Text)
        Assert.Equal("London", frm.Fields("Address\Main\Town").Text)
        frm.Fields("Contact").Text = "Bob Stone"
        ' Saving from the form stores the contact locally, so Search finds it by name with the
        ' town kept.
        frm.btnSave.PerformClick()
        Dim xFound As dbPacket = d.Search("Contact", New dbFilter("Who", "Bob Stone")).FirstEntity
        Assert.Equal("London", xFound.Value("Address\Main\Town"))

        ' ShowContact opens the saved contact's form, and saving it again updates the stored
        ' contact.
        Assert.True(d.DoAction("ShowContact", xFound.Id).Success)
        frm = OpenContactForm()
        Assert.Equal("Bob Stone", frm.Fields("Contact").Text)
        frm.Fields("Company").Text = "Stone Works"
        frm.btnSave.PerformClick()
        Assert.Equal("Stone Works", d.GetContactData("Contact", xFound.Id).Value("Company"))

        ' ShowContact with no id reports a missing parameter; an unknown action is not supported.
        Assert.Equal("MISSINGPARAMETER", d.DoAction("ShowContact", "").Value("ErrorCode"))
        Assert.Equal("COMMANDNOTSUPPORTED", d.DoAction("Dance", "").Value("ErrorCode"))
        ' Removes the contact so it does not stay in Contacts.dat.
        d.Delete("Contact", xFound.Id)
    End Sub

    <Fact>
    Public Sub SelectDevices()
        Dim h As New Host
        ' Saved devices come checked; Up moves the selected one; OK gives the checked ones in order.
        Host.WhenOpen("frmSelectDevice", Sub(frm)
                                             ' The list comes from the property name, A; B, both
                                             ' checked; selecting B and pressing Up puts it first,
                                             ' so OK gives B; A.
                                             CType(Host.Field(frm, "lstDevices"), CheckedListBox).SelectedIndex = 1
                                             CType(Host.Field(frm, "btnUp"), Button).PerformClick()
                                             CType(Host.Field(frm, "OK"), Button).PerformClick()
                                         End Sub)
        Assert.Equal("B; A", h.Device.GetProperty("DEVICESELECT:Microphone:A; B"))
        Host.WhenOpen("frmSelectDevice", Sub(frm) CType(Host.Field(frm, "Cancel"), Button).PerformClick())
        ' Cancel gives Nothing instead of a list.
        Assert.Null(h.Device.GetProperty("DEVICESELECT:Speaker:A"))
    End Sub

End Class
