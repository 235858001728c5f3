' Call history, countries and areas, dialling rules and the configuration controls (the OLE DB
' stand-in over SQLite).
Imports Mono.Data.Sqlite

Public Class DataTests
    Inherits DeviceTest

    <Fact>
    Public Sub CallHistoryIsListedNewestFirstByPage()
        ' Deleting the folder first means the database found afterwards can only have been made by
        ' Load.
        Dim sFolder As String = Path.Combine(Host.Home, "config", "Device-History1")
        If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
        Dim h As New Host(Host.Settings("Id=History1"))
        Assert.Equal("NOSESSION", h.Device.GetCalls(Nothing, 10, 1).Value("ErrorCode"))
        h.Load()
        Dim sFile As String = Path.Combine(sFolder, "DeviceData.mdb")
        Assert.True(File.Exists(sFile))
        ' A contact with Phone1 201 lets the newest call, to 201, be given a CalledContact name.
        h.Device.Save("Contact", "", New dbPacket("Contact", "Contact=Ann Lee,Telephone\Phone1=201"))
        ' The insert gives its values by position, so it relies on the column order of the Calls
        ' table that Load created.
        Using conn As New SqliteConnection("Data Source=" & sFile)
            conn.Open()
            ' Call i starts i minutes in and goes to 300 + i, except call 60, which goes to 201,
            ' so newest first the list runs 201, 359, 358 and on.
            For i As Integer = 1 To 60
                Using cmd As New SqliteCommand("insert into Calls values (@Start, 10, '200', @Called, 'O', 0, 0)", conn)
                    cmd.Parameters.AddWithValue("@Start", New Date(2026, 1, 1).AddMinutes(i))
                    cmd.Parameters.AddWithValue("@Called", If(i = 60, "201", CStr(300 + i)))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim res As dbResult = h.Device.GetCalls(Nothing, 5, 1)
        Assert.Equal(5, res.Entities.Count)
        Assert.Equal("201", res.FirstEntity.Value("CallHistory\CalledTel"))
        Assert.Equal("Ann Lee", res.FirstEntity.Value("CalledContact\Name"))
        Assert.Equal("359", res.Entities.Packet.SubPacket(2).Value("CallHistory\CalledTel"))
        ' Page 2 skips one page of the page size.
        res = h.Device.GetCalls(Nothing, 5, 2)
        Assert.Equal(5, res.Entities.Count)
        ' With five to a page, page 1 holds calls 60 to 56 and page 2 starts at call 55, hence
        ' 355.
        Assert.Equal("355", res.FirstEntity.Value("CallHistory\CalledTel"))
    End Sub

    <Fact>
    Public Sub CallHistoryFileFromTheCommandLine()
        ' Deleting first means the file can only come from the -callhistory switch; -licove is
        ' given because LoadWithoutLicenceFails shows the example fails to load without it.
        Dim sFile As String = Path.Combine(Host.Home, "history-switch.mdb")
        File.Delete(sFile)
        Host.RunExample("-licove -callhistory=" & sFile, "")
        Assert.True(File.Exists(sFile))
    End Sub

    ''' <summary>How many files of this process are open on Areas.lib.</summary>
    Private Shared Function AreasOpen() As Integer
        ' ls -l of /proc/<pid>/fd prints one line per open descriptor with its target path, so the
        ' matches count this process's descriptors on Areas.lib; this needs a /proc file system.
        Dim psi As New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Return Text.RegularExpressions.Regex.Matches(p.StandardOutput.ReadToEnd(), "Areas\.lib").Count
        End Using
    End Function

    <Fact>
    Public Sub CountriesAreasAndLocation()
        Dim h As New Host
        h.Load()
        ' Each list closes the file it read.
        Dim iOpen As Integer = AreasOpen()
        Dim xCountries As dbPacket = h.Device.GetProperty("COUNTRIES")
        Assert.Equal({"39 - Italy", "7 - Russia", "44 - United Kingdom", "1 - United States"}, xCountries.SubPackets().Select(Function(p) CStr(p.Value("Name"))))
        ' AREAS: takes an id, not a dialling code: 1 gives the United Kingdom's areas, and x gives
        ' an empty packet rather than an error.
        Dim xAreas As dbPacket = h.Device.GetProperty("AREAS:1")
        Assert.Equal({"4420 - London", "44161 - Manchester"}, xAreas.SubPackets().Select(Function(p) CStr(p.Value("Name"))))
        Assert.Equal(0, CType(h.Device.GetProperty("AREAS:x"), dbPacket).Count)
        Assert.True(AreasOpen() <= iOpen)
        ' A national number is matched on its 0161 area code, and DisplayTel keeps it as given.
        Dim xArea As dbPacket = h.Device.GetProperty("AREA:01617654321")
        Assert.Equal("Manchester", xArea.Value("Area\Name"))
        Assert.Equal("01617654321", xArea.Value("DisplayTel"))
        ' DisplayTel drops the spaces but keeps the plus: +1 212 555 0100 becomes +12125550100.
        xArea = h.Device.GetProperty("AREA:+1 212 555 0100")
        Assert.Equal("New York, United States", xArea.Value("DisplayName"))
        Assert.Equal("+12125550100", xArea.Value("DisplayTel"))
        Dim xLocation As dbPacket = h.Device.GetProperty("LOCATION")
        Assert.Equal("London", xLocation.Value("Area\Name"))
        Assert.Equal("00", xLocation.Value("Country\InternationalAccess"))
    End Sub

    ''' <summary>Loads a device at a location and dials through ExternalNo.</summary>
    Private Shared Function Dialled(sLocation As String, ParamArray sNumbers() As String) As String()
        Dim h As New Host(Host.Settings(sLocation))
        h.Load()
        Return sNumbers.Select(Function(s) h.Device.ExternalNo(s)).ToArray()
    End Function

    <Fact>
    Public Sub ExternalNoFollowsTheLocation()
        ' From London with trunk 9: 201 stays bare, +44 (0)20 7946 0000 becomes the national
        ' 02079460000 after 9, a number already starting 00 just gets 9, and *72123456 passes
        ' unchanged.
        Assert.Equal({"201", "902079460000", "90033123456789", "*72123456"},
                     Dialled("LocationAreaId=1,LocationCountry=44,LocationArea=020,TrunkAccess=9", "201", "+44 (0)20 7946 0000", "0033 1 23 45 67 89", "*72123456"))
        ' Albany's local areas: 518 and 838, dialled in seven digits.
        Assert.Equal({"95550100", "95550100", "912125550100", "9011442079460000"},
                     Dialled("LocationAreaId=5,LocationCountry=1,LocationArea=518,TrunkAccess=9", "518-555-0100", "838-555-0100", "(212) 555-0100", "+44 20 7946 0000"))
        Assert.Equal({"96465550100", "915185550100"},
                     Dialled("LocationAreaId=4,LocationCountry=1,LocationArea=212,TrunkAccess=9", "646 555 0100", "518 555 0100"))
        Assert.Equal({"91234567", "988121234567"},
                     Dialled("LocationAreaId=7,LocationCountry=7,LocationArea=495,TrunkAccess=9", "495 123 4567", "812 123 4567"))
        ' With trunk 0, the local number keeps its own leading 0 behind the trunk 0: 0 +
        ' 0612345678.
        Assert.Equal({"00612345678"}, Dialled("LocationAreaId=6,LocationCountry=39,LocationArea=06,TrunkAccess=0", "06 1234 5678"))
        ' With no TrunkAccess, Server2 gives the trunk prefix.
        Dim x As dbPacket = Host.Settings("LocationAreaId=1,LocationCountry=44,LocationArea=020,Server2=9")
        x.SubPacket("Configuration").Value("TrunkAccess") = ""
        Dim h As New Host(x)
        h.Load()
        Assert.Equal("902079460000", h.Device.ExternalNo("+44 (0)20 7946 0000"))
    End Sub

    <Fact>
    Public Sub ConfigControlShowsAndReturnsTheConfiguration()
        Dim h As New Host
        Dim ctl As devSip.ConfigControl = h.Device.GetProperty("CONFIGURATIONCONTROL")
        Using frm As New Form
            frm.Controls.Add(ctl)
            frm.Show()
            ' The password goes in encoded; country id 1 and area id 2 pick the United Kingdom and
            ' Manchester, not dialling codes 1 and 2.
            ctl.SetValues(New dbPacket("Configuration", "Id=C1,Server=pbx.example,Device=200,Username=u200,Password=" & Common.EncodeText("pw") &
                                       ",Proxy=127.0.0.1:5070,TrunkAccess=9,LocationCountryId=1,LocationAreaId=2"))
            Dim cmbArea As ComboBox = Host.Field(ctl, "locArea")
            ' The area list fills later, so this polls up to 40 times 50 ms apart, about two
            ' seconds, pumping messages each time.
            For i As Integer = 1 To 40
                Application.DoEvents()
                If cmbArea.Items.Count > 0 Then Exit For
                Thread.Sleep(50)
            Next
            Assert.Equal("pbx.example", Host.Field(ctl, "setDomain").Text)
            Assert.Equal("44 - United Kingdom", Host.Field(ctl, "locCountry").Text)
            Assert.Equal("0161 - Manchester", cmbArea.Text)
            Dim x As dbPacket = ctl.GetValues()
            ' The password comes back encoded, along with values derived from the two ids: 44,
            ' 0161, international access 00 and national access 0.
            Assert.Equal("C1|pbx.example|200|u200|pw|127.0.0.1:5070|9|44|2|0161|1|00|0",
                         String.Join("|", x("Id"), x("Server"), x("Device"), x("Username"), Common.DecodeText(x("Password")), x("Proxy"), x("TrunkAccess"),
                                     x("LocationCountry"), x("LocationAreaId"), x("LocationArea"), x("LocationCountryId"), x("InternationalAccess"), x("StdAccess")))
            ' The serial's eighth character checks the other seven.
            Dim lblValid As Label = Host.Field(ctl, "picSerialValid")
            ' 1111111E passes the check, giving the indicator a pixel with green 160; 1111111F
            ' fails, giving red 200.
            Host.Field(ctl, "licSerial").Text = "1111111E"
            Assert.Equal(160, CType(lblValid.Image, Drawing.Bitmap).GetPixel(8, 8).G)
            Host.Field(ctl, "licSerial").Text = "1111111F"
            Assert.Equal(200, CType(lblValid.Image, Drawing.Bitmap).GetPixel(8, 8).R)
            ' Set asks the licence server, which cannot be reached: the error is shown and the
            ' stored serial cleared.
            Dim sCaption As String = ""
            ' Closing the box once its caption is recorded keeps the click below from waiting on
            ' it.
            Host.WhenOpen("MessageBoxForm", Sub(f)
                                                sCaption = f.Text
                                                f.Close()
                                            End Sub)
            CType(Host.Field(ctl, "licSetRelease"), Button).PerformClick()
            Assert.Equal("Error", sCaption)
            ' GetValue returns the default x only when Serial is absent, so an empty string means
            ' the value exists but was cleared.
            Assert.Equal("", My.Computer.Registry.GetValue(h.Device.RegistryKey(), "Serial", "x"))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureDialogOkAndCancel()
        Dim h As New Host
        Dim xConfig As New dbPacket("Configuration", "Id=C2,Server=old.example,Device=200,LocationCountryId=1,LocationAreaId=2")
        Dim sHidden As String = "?", sSerial As String = "?"
        ' Registered first, because Configure shows frmConfig and returns only once the handler
        ' has pressed OK or Cancel.
        Host.WhenOpen("frmConfig", Sub(frm)
                                       ' No field lies outside the dialog or behind its button row.
                                       Dim ctl As devSip.ConfigControl = CType(frm, devSip.frmConfig).ConfigControl1
                                       ' Names every visible non-label control whose bounds are
                                       ' not wholly inside the control's client area.
                                       sHidden = String.Join(",", ctl.Controls.Cast(Of Control)().Where(Function(c) c.Visible AndAlso Not TypeOf c Is Label AndAlso Not ctl.ClientRectangle.Contains(c.Bounds)).Select(Function(c) c.Name))
                                       ' With no serial stored, a serial can be typed and Set.
                                       sSerial = Host.Field(frm, "licSerial").Enabled & "|" & Host.Field(frm, "licSetRelease").Text
                                       Host.Field(frm, "setDomain").Text = "new.example"
                                       CType(frm, devSip.frmConfig).OK.PerformClick()
                                   End Sub)
        Assert.Equal("new.example", h.Device.Configure(xConfig).Value("Server"))
        Assert.Equal("", sHidden)
        Assert.Equal("True|&Set", sSerial)
        Host.WhenOpen("frmConfig", Sub(frm) CType(frm, devSip.frmConfig).Cancel.PerformClick())
        Assert.Equal("old.example", h.Device.Configure(xConfig).Value("Server"))
    End Sub

    <Fact>
    Public Sub PartnerConfigControl()
        Dim h As New Host
        Assert.Equal("Configuration1", CType(h.Device.GetProperty("CONFIGURATIONCONTROLS"), dbPacket).Value("Page1\Id"))
        Dim ctl As devSip.ConfigControl2 = h.Device.GetProperty("CONFIGURATION1")
        ctl.SetValues(New dbPacket("Configuration", "Id=C3,Device=300,Password=pw"))
        Assert.Equal("300", Host.Field(ctl, "setDevice").Text)
        Dim x As dbPacket = ctl.GetValues()
        ' Unlike ConfigControl, this control takes pw in clear and returns it unchanged.
        Assert.Equal("C3|300|pw", String.Join("|", x("Id"), x("Device"), x("Password")))
    End Sub

End Class
