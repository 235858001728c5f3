' Test helpers: the host's part (as the example does it), the events a device posts, the PBX
' stand-in (sipp) and the example run as a child process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Host
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Public Shared ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "devSipTests")

    Public ReadOnly Device As devSip.Device
    Public ReadOnly Events As New List(Of dbPacket)
    Private Shared ReadOnly m_Hosts As New List(Of Host)
    Private Shared m_Pbx As Pbx

    Shared Sub New()
        ' Contacts.dat and the call history go to a folder of the tests' own.
        Directory.CreateDirectory(Home)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Home, "data"))
        ' Each loaded device keeps pool threads waiting (its keep-alive timer, its registration
        ' check): without spare threads the later devices' work would queue behind them.
        ThreadPool.SetMinThreads(200, 200)
        ' Loaded devices keep reloading themselves on pool threads, which Mono's shutdown waits
        ' for: once the runner is done, the process ends with the runner's exit code.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                            m_Pbx.Dispose()
                                                            _exit(Environment.ExitCode)
                                                        End Sub
        ' One PBX stand-in for the whole run: every loaded device registers, and a registered
        ' device does not keep reloading itself.
        m_Pbx = New Pbx()
    End Sub

    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Sub _exit(iCode As Integer)
    End Sub

    ''' <summary>The settings of the example, with sConfig ("Key=Value,…") over its Configuration.</summary>
    Public Shared Function Settings(Optional sConfig As String = "", Optional sBranding2 As String = "Id=BRANDNONE") As dbPacket
        Dim x As dbPacket = UCDatabase.StringToPacket(File.ReadAllText(Path.Combine(Root, "example", "settings.xml")))
        x.SubPacket("Configuration").Merge(New dbPacket("Configuration", sConfig))
        x.SubPacket("Branding2") = New dbPacket("Branding2", sBranding2)
        Return x
    End Function

    ''' <summary>Creates, sets up and initialises devSip.Device as the host does.</summary>
    Public Sub New(Optional xSettings As dbPacket = Nothing)
        If xSettings Is Nothing Then xSettings = Settings()
        Device = AccountManagementGlobal.CreateDevice("devSip.dll", "devSip.Device")
        AddHandler Device.DeviceEvent, Sub(p)
                                           SyncLock Events
                                               Events.Add(p.Clone(""))
                                           End SyncLock
                                       End Sub
        Device.SetProperty("Branding", New Branding(xSettings.SubPacket("Branding")))
        Device.SetProperty("Branding2", New Branding(xSettings.SubPacket("Branding2")))
        Device.SetProperty("Translation", New Translation)
        Device.SetProperty("Session", New Session)
        Device.SetProperty("Audio", xSettings.SubPacket("Audio").Clone(""))
        Device.Initialize(xSettings.SubPacket("Configuration").Clone(""))
        m_Hosts.Add(Me)
    End Sub

    ''' <summary>Loads the device. A Load that failed only on a SIP port in use (Init: …) is tried
    ''' again, on another port, as the device's own KeepAliveTimer would do later.</summary>
    Public Function Load() As dbResult
        Dim res As dbResult = Device.Load()
        For i As Integer = 1 To 2
            If res.Success OrElse Not res.ErrorText Like "Init: *" Then Exit For
            res = Device.Load()
        Next
        Return res
    End Function

    ''' <summary>Unloads, in the background, the devices created so far, as the host does on exit.</summary>
    Public Shared Sub UnloadAll()
        For Each h As Host In m_Hosts
            ThreadPool.QueueUserWorkItem(Sub() h.Device.Unload())
        Next
        m_Hosts.Clear()
    End Sub

    ''' <summary>The first event (after iFrom) that fits, waiting up to iSeconds; Nothing if none.</summary>
    Public Function WaitFor(fFits As Func(Of dbPacket, Boolean), Optional iSeconds As Integer = 10, Optional iFrom As Integer = 0) As dbPacket
        Dim tEnd As Date = Now.AddSeconds(iSeconds)
        Do
            SyncLock Events
                For i As Integer = iFrom To Events.Count - 1
                    If fFits(Events(i)) Then Return Events(i)
                Next
            End SyncLock
            If Now > tEnd Then Return Nothing
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Function

    Public Function WaitForState(sState As String, Optional iSeconds As Integer = 10, Optional iFrom As Integer = 0) As dbPacket
        Return WaitFor(Function(p) p.Value("Event") = "STATEUPDATE" AndAlso p.Value("State") = sState, iSeconds, iFrom)
    End Function

    Public Function WaitForCall(sState As String, Optional iSeconds As Integer = 10, Optional iFrom As Integer = 0) As dbPacket
        Return WaitFor(Function(p) p.Value("Event") Like "CONNECTION*" AndAlso p.Value("State") = sState, iSeconds, iFrom)
    End Function

    ''' <summary>The CONNECTIONREMOVE event that a cleared call posts.</summary>
    Public Function WaitForCleared(Optional iSeconds As Integer = 10, Optional iFrom As Integer = 0) As dbPacket
        Return WaitFor(Function(p) p.Value("Event") = "CONNECTIONREMOVE" AndAlso p.HasValue("Id"), iSeconds, iFrom)
    End Function

    ''' <summary>Runs fAction on the UI thread once the dialog of class sClass opens, as its user would.</summary>
    Public Shared Sub WhenOpen(sClass As String, fAction As Action(Of Form))
        Dim tmr As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 Dim frm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = sClass AndAlso f.Visible)
                                 If frm Is Nothing Then Exit Sub
                                 tmr.Stop()
                                 fAction(frm)
                             End Sub
        tmr.Start()
    End Sub

    Public Shared Function Field(ctl As Control, sName As String) As Control
        Return ctl.Controls.Find(sName, True)(0)
    End Function

    ''' <summary>Runs the example (the program's start) with sArgs, feeding it sInput; what it prints.</summary>
    Public Shared Function RunExample(sArgs As String, sInput As String, Optional iSeconds As Integer = 60) As String
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UCExample.exe") & """ " & sArgs) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            p.StandardInput.Write(sInput)
            p.StandardInput.Close()
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(iSeconds * 1000) Then p.Kill()
            Return sOut
        End Using
    End Function
End Class

''' <summary>The base of the test classes: after each test its devices are unloaded.</summary>
Public MustInherit Class DeviceTest
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.UnloadAll()
    End Sub
End Class

''' <summary>The PBX stand-in: sipp playing stubs/pbx/pbx.xml, on 127.0.0.1:5070 for the whole run.</summary>
Public Class Pbx
    Implements IDisposable
    Public Const Port As Integer = 5070
    Public Const MediaPort As Integer = 17010
    Private ReadOnly m_Sipp As Process

    Public Sub New()
        Me.New(Port, "PBX")
    End Sub

    Friend Sub New(iPort As Integer, sServer As String)
        m_Sipp = Sipp("pbx.xml", "-p " & iPort & " -key pass secret -key mediaport " & MediaPort & " -key server """ & sServer & """")
        ' Ready once the port is taken. A bind of our own to test it would make sipp's bind fail.
        For i As Integer = 1 To 50
            If Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Any(Function(ep) ep.Port = iPort) Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>Starts sipp with a scenario of stubs/pbx on 127.0.0.1.</summary>
    Public Shared Function Sipp(sScenario As String, sArgs As String) As Process
        ' Its screen goes to /dev/null, not to a pipe of ours: on Mono, a pipe closed (as a Using
        ' block ends) while a reader waits on it passes that reader's next read to whatever then
        ' takes the same file number, such as a softphone's SIP socket, whose message it swallows.
        Return Process.Start(New ProcessStartInfo("sh", "-c 'exec sipp -sf """ & Path.Combine(Host.Root, "stubs", "pbx", sScenario) & """ -i 127.0.0.1 -nostdin " & sArgs & " >/dev/null 2>&1'") With {.UseShellExecute = False})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Sipp.HasExited Then m_Sipp.Kill()
    End Sub
End Class
