' Cloud contacts and provisioning against the web stand-in (stubs/web) and the PBX stand-in.
Public Class Web
    Implements IDisposable
    Public Const Url As String = "http://127.0.0.1:8091/"
    Private ReadOnly m_Server As Process

    ''' <summary>Starts stubs/web on a copy of its data file.</summary>
    Public Sub New()
        ' The server gets a copy of the data file, overwritten on each start, because the tests
        ' save and delete contacts and would otherwise change the stub's own data.
        Dim sData As String = Path.Combine(Host.Home, "web-data.json")
        File.Copy(Path.Combine(Host.Root, "stubs", "web", "data.json"), sData, True)
        ' Runs WebServer.exe under mono with the port and data path as quoted arguments; standard
        ' output is redirected so the constructor can read it.
        m_Server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServer.exe") & """ 8091 """ & sData & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server writes its first line of output, so no test reaches the port
        ' before then.
        m_Server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Process.Kill throws on a process that has already exited, hence the check.
        If Not m_Server.HasExited Then m_Server.Kill()
    End Sub
End Class

''' <summary>
''' Through IClassFixture, xUnit creates one Web server for all tests in this class and disposes it
''' after the last one.
''' </summary>
Public Class WebTests
    Inherits DeviceTest
    Implements IClassFixture(Of Web)

    ''' <summary>
    ''' The second settings string always gets Id=B2 in front, and the host is loaded before it is
    ''' returned.
    ''' </summary>
    Private Shared Function Loaded(sConfig As String, sBranding2 As String) As Host
        Dim h As New Host(Host.Settings(sConfig, "Id=B2," & sBranding2))
        h.Load()
        Return h
    End Function

    <Fact>
    Public Sub CloudContacts()
        Dim d As devSip.Device = Loaded("User=cloud1", "CloudContacts=P1,CloudContactsUrl=" & Web.Url & "cloud/").Device
        Assert.Equal("Ann Lee", d.Search("Contact", New dbFilter("Id", "1")).FirstEntity.Value("Contact"))
        Assert.Equal("1", d.Search("Contact", New dbFilter("Telephone", "+44 20 7946-0000")).FirstEntity.Id)
        Assert.Equal("EC1A 1AA", d.Search("Contact", New dbFilter("Who", "acme")).FirstEntity.Value("Address\Main\PostalCode"))
        Assert.Equal("NODATA", d.Search("Contact", New dbFilter("Who", "nobody")).Value("ErrorCode"))
        ' Saving with an empty id creates a contact; its new id is then found by searching on the
        ' telephone number.
        Assert.True(d.Save("Contact", "", New dbPacket("Contact", "Contact=Bob Stone,Telephone\Phone1=202")).Success)
        Dim sId As String = d.Search("Contact", New dbFilter("Telephone", "202")).FirstEntity.Id
        Assert.True(d.Save("Contact", sId, New dbPacket("Contact", "Contact=Bob Stone,Company=Stone Works")).Success)
        Assert.Equal("Stone Works", d.GetContactData("Contact", sId).Value("Company"))
        Dim res As dbResult = d.Save("Contact", "", New dbPacket("Contact", "Company=No Name"))
        Assert.Equal("FAILURE|The name field is required.", res("Result") & "|" & res.ErrorText)
        Assert.True(d.Delete("Contact", sId).Success)
        ' Deleting the same id a second time yields NOROWS rather than success.
        Assert.Equal("NOROWS", d.Delete("Contact", sId).Value("ErrorCode"))
        ' A failed login leaves no key: the service refuses what follows.
        d = Loaded("User=cloud1,Password=" & Common.EncodeText("wrong"), "CloudContacts=P1,CloudContactsUrl=" & Web.Url & "cloud/").Device
        Assert.Equal("NODATA", d.Search("Contact", New dbFilter("Id", "1")).Value("ErrorCode"))
        Assert.False(d.Save("Contact", "", New dbPacket("Contact", "Contact=Eve")).Success)
    End Sub

    Private Const Telency As String = "ProvisioningMethod=TELENCY,ProvisioningUrl=" & Web.Url & "telency,Proxy=127.0.0.1:5070"

    <Fact>
    Public Sub TelencyProvisioning()
        ' Server, Device and Username are blanked, so the account used by the call below can only
        ' come from the provisioning server.
        Dim h As Host = Loaded("Server=,Device=,Username=,User=tel200", Telency)
        Assert.NotNull(h.WaitForState("ONHOOK"))
        ' The account from the server: extension 200 in the domain 127.0.0.1.
        Assert.True(h.Device.MakeCall("201").Success)
        Assert.Contains("From: ""200"" <sip:200@127.0.0.1>", devSip.devSIPGlobal.gSipLog)
        Assert.Equal("INVALIDUSER", New Host(Host.Settings("", "Id=B2," & Telency)).Device.Load().Value("ErrorCode"))
        Dim res As dbResult = New Host(Host.Settings("User=tel200,Password=" & Common.EncodeText("wrong"), "Id=B2," & Telency)).Device.Load()
        ' The error code and error text are joined with "|" so one assertion checks both.
        Assert.Equal("NOTAVAILABLE|Provisioning failure", res("ErrorCode") & "|" & res.ErrorText)
    End Sub

    <Fact>
    Public Sub BroadSoftProvisioning()
        ' bs200 has a Business Communicator, a Softphone (chosen) and a Polycom phone.
        Dim h As Host = Loaded("Server=,Device=,Username=,User=bs200,XSI=" & Web.Url & "xsi/", "Equipment=devBroadSoft")
        Assert.NotNull(h.WaitForState("ONHOOK"))
        Assert.Equal("No device found", Loaded("User=bs201,XSI=" & Web.Url & "xsi", "Equipment=devBroadSoft").Device.Load().ErrorText)
        Assert.Equal("Could not get profile", Loaded("User=bs202,XSI=" & Web.Url & "xsi", "Equipment=devBroadSoft").Device.Load().ErrorText)
    End Sub

End Class
