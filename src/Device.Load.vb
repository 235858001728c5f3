' Brings the softphone up: it picks the back-end mode from branding, checks licensing, loads an
' optional sub-device that supplies server settings, and then sets up the PortSIP stack and
' registers with the SIP server. Load runs in a fixed order. Configuration values are resolved
' first, then the SIP library is initialized, the user is set, media options are applied and
' registration is started, and last the dialing location is loaded. RegisterCheck runs on a pool
' thread after registration and reports a failure if no registration result arrived in time.
' RegistryKey gives the per-user registry root, named after the branded application name.
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports UCClient
Imports UCClientUi
Imports UCClient.Interfaces

Partial Public Class Device
    Implements IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts
    Implements IDeviceVideo
    Implements PortSIP.SIPCallbackEvents
    ''' <summary>
    ''' Returns SUCCESS only after every step has passed; each failure path returns its own dbResult
    ''' and leaves m_Ready unchanged.
    ''' </summary>
    Public Function Load() As dbResult Implements IDevice.Load
        ' Any runtime error stores and logs its description, then Resume Next carries on with the
        ' statement after the one that failed, so Load does not abort on an exception.
        On Error GoTo DoneError
        GoTo DoneNormal
DoneError:
        m_Error = Err.Description
        AppendLog(m_Error)
        Resume Next
DoneNormal:

        Common.DiagnosticsOutput("===Load")


        bFirstTimeAudio = True
        ' The DEVEQUIPMENT branding selects EQUIPMENT mode, and a PbxSip entry in the second
        ' branding, upper-cased, then overrides it.
        If UCase(m_Branding.GetText("Device")) = "DEVEQUIPMENT" Then
            m_PbxSip = "EQUIPMENT"
        End If
        If m_Branding2 IsNot Nothing Then
            m_PbxSip = UCase(m_Branding2.GetText("PbxSip", m_PbxSip))

        End If
        m_Log = New dbPacket("Log")

        ' The service license check runs only when no PBX mode is set. The -licove command-line
        ' switch lets Load go on past its failure, and a missing LicenseAllocated value counts as
        ' "NONE", meaning no license.
        If Len(m_PbxSip) = 0 Then
            Dim loRet1 As dbResult = ServiceCheck()
            If InStr(Command(), "-licove", CompareMethod.Text) > 0 Then
                ' Skip error
            ElseIf loRet1.Success = False Then
                PostEventError(loRet1.ErrorText)
                PostStateEvent("FAILED")
                Return loRet1
            ElseIf loRet1.Value("LicenseAllocated", "NONE") = "NONE" Then
                PostEventError(QT("No license"))
                PostStateEvent("FAILED")
                Return New dbResult("FAILURE", "NOPERMISSION", QT("No license"))
            End If
        End If
        ' The license check above runs even on this early return, so an unchanged, ready device is
        ' rechecked on every Load.
        If Not m_ConfigChanged And m_Ready Then
            Return New dbResult("SUCCESS")
        End If
        ' A device that is already running is unloaded before it is rebuilt with the changed
        ' configuration.
        If m_Ready Then
            Unload()
        End If
        gUserAgent = ""
        m_Error = ""
        m_ConfigChanged = False
        m_Started.Reset()
        ThreadPool.QueueUserWorkItem(AddressOf KeepAliveTimer)
        If Len(m_PbxSip) > 0 Then
            If m_PbxSip = "EQUIPMENT" Then
                ' The sub-device is created by DLL and type name. Only EQUIPMENT mode passes both
                ' brandings, and PbxSip is written into m_Config before Initialize so the
                ' sub-device can read it.
                m_DevUc = AccountManagementGlobal.CreateDevice("devEquipment.dll", "devEquipment.Device")
                m_DevUc.SetProperty("Branding", m_Branding)
                m_DevUc.SetProperty("Branding2", m_Branding2)
            Else
                m_DevUc = AccountManagementGlobal.CreateDevice("devUC.dll", "devUC.Device")
            End If
            m_Config.Value("PbxSip") = m_PbxSip
            m_DevUc.Initialize(m_Config)
            m_DevUc.SetProperty("Translation", m_Translate)
        End If
        If m_DevUc IsNot Nothing Then
            m_DevUc.SetProperty("Session", gSession)
            m_DevUc.SetProperty("TelephonyDevice", Me)
            ' A Pending result is not treated as failure here. Peer names are collected only on
            ' success.
            Dim loRet1 As dbResult = m_DevUc.Load
            If loRet1.Success Then
                Dim loPeers As dbPacket = m_DevUc.GetPeers(New dbFilter("PeerType=Device"))
                For Each loPeer As dbPacket In loPeers.SubPackets
                    ' Names are stored under "n" plus the short name and Ids under "i" plus the
                    ' short name, with "Device:" removed regardless of case, so the Id "Device:42"
                    ' becomes "42".
                    m_Names.Value("n" & loPeer.Value("ShortName")) = loPeer.Value("Name")
                    m_Names.Value("i" & loPeer.Value("ShortName")) = Replace(loPeer.Value("Id"), "Device:", "", , , CompareMethod.Text)
                Next
            ElseIf Not loRet1.Pending Then
                PostEventError(loRet1.ErrorText)
                PostStateEvent("FAILED")
                Return loRet1
            End If
            ' These properties are copied into m_Config whether the sub-device loaded or is
            ' pending. Server falls back to Equipment.IP when Equipment.Domain is empty, and
            ' Proxy2 keeps its configured value unless that value is empty.
            m_Config.Value("RegisterTimer") = m_DevUc.GetProperty("Equipment.RegisterTimer")
            m_Config.Value("Server") = m_DevUc.GetProperty("Equipment.Domain")
            If Len(m_Config.Value("Server")) = 0 Then
                m_Config.Value("Server") = m_DevUc.GetProperty("Equipment.IP")
            End If
            m_Config.Value("Proxy") = m_DevUc.GetProperty("Equipment.PublicIP")
            If Len(m_Config.Value("Proxy2")) = 0 Then
                m_Config.Value("Proxy2") = m_Config.Value("Proxy")
            End If
            m_Config.Value("LocationAreaId") = m_DevUc.GetProperty("Equipment.LocationId")
            m_Config.Value("TrunkAccess") = m_DevUc.GetProperty("Equipment.TrunkAccess")
            m_PickupCode = m_DevUc.GetProperty("Equipment.PickupCode")
            ' When the load succeeded, the result becomes the outcome of a SOFTPHONE resource
            ' request, but only if the branding asks for one. When it is pending in EQUIPMENT
            ' mode, the sub-device's SoftphoneLicense result decides instead.
            If loRet1.Success Then
                If m_Branding2 IsNot Nothing AndAlso m_Branding2.GetText("SoftphoneLicense", "") = "SOFTPHONE" Then
                    loRet1 = gSession.RequestResource("SOFTPHONE")
                End If
            ElseIf loRet1.Pending And m_PbxSip = "EQUIPMENT" Then
                loRet1 = CType(m_DevUc.GetProperty("SoftphoneLicense"), dbResult)
            End If
            If Not (loRet1.Success Or loRet1.Pending) And InStr(Command(), "-licove", CompareMethod.Text) = 0 Then
                PostEventError(loRet1.ErrorText)
                PostStateEvent("FAILED")
                Return loRet1
            End If
        End If
        FirstLoad()

        m_Server = m_Config.Value("Server", "")
        m_Proxy = m_Config.Value("Proxy")
        m_Proxy2 = m_Config.Value("Proxy2")
        m_Extension = m_Config.Value("Device")
        m_User = m_Config.Value("Username")
        ' When Username is empty the extension (the Device value) is used as the SIP user.
        If Len(m_User) = 0 Then
            m_User = m_Extension
        End If
        m_Password = DecodeText(m_Config.Value("Password"))
        AppendLog("Loading")
        ' AutoProvision can end Load before the server and user checks below.
        Dim loRet As dbResult = AutoProvision()
        If Not loRet.Success Then Return loRet


        If Len(m_Server) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        If Len(m_User) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        AppendLog("Server: " & m_Server)
        AppendLog("User: " & m_User)

        ' Display keeps its current value unless it is configured, and falls back to the extension
        ' when empty.
        m_Display = m_Config.Value("Display", m_Display)
        If Len(m_Display) = 0 Then m_Display = m_Extension
        m_DisplayName = m_Config.Value("DisplayName")
        m_LocalData.Value("ShortName") = m_Extension
        m_TrunkAccess = m_Config.Value("TrunkAccess", m_Config.Value("Server2"))
        ' Values in the audio configuration override the general configuration for each media
        ' device name.
        m_MicrophoneName = m_AudioConfig.Value("Microphone", m_Config.Value("Microphone"))
        m_SpeakerName = m_AudioConfig.Value("Speaker", m_Config.Value("Speaker"))
        m_CameraName = m_AudioConfig.Value("Camera", m_Config.Value("Camera"))
        m_RingerName = m_AudioConfig.Value("Ringer", m_Config.Value("Ringer"))
        m_MaxExtLength = m_Config.Value("MaxExtLength", m_MaxExtLength)

        Dim oQuery As New System.Management.ManagementObjectSearcher("SELECT * FROM __InstanceOperationEvent")
        oQuery.Get()
        m_MediaConnectWatcher = New ManagementEventWatcher()
        ' WITHIN 1 makes WMI poll once a second for audio endpoint devices being added, removed or
        ' changed.
        m_MediaConnectWatcher.Query = New System.Management.WqlEventQuery("SELECT * FROM __InstanceOperationEvent WITHIN 1  WHERE TargetInstance ISA 'Win32_PnPEntity' and TargetInstance.PNPClass = 'AudioEndpoint'")
        m_MediaConnectWatcher.Start()
        Dim lsIP As String = UCase(m_AudioConfig.Value("NetworkCard"))

        m_SourceIP = m_Config.Value("SourceIP")
        ' The named network card is matched without regard to case. The last IPv4 address on the
        ' first matching card wins, and a card with no IPv4 address leaves the configured SourceIP
        ' in place.
        If Len(lsIP) > 0 Then
            Dim loNics() As NetworkInterface = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            For Each loNic As NetworkInterface In loNics
                If UCase(loNic.Name) = lsIP Then
                    For Each loAddr As UnicastIPAddressInformation In loNic.GetIPProperties.UnicastAddresses
                        If loAddr.Address.AddressFamily = AddressFamily.InterNetwork Then
                            m_SourceIP = loAddr.Address.ToString
                        End If
                    Next
                    Exit For
                End If
            Next
        End If
        If Len(m_SourceIP) = 0 Then m_SourceIP = "0.0.0.0"
        AppendLog("NIC: " & m_SourceIP)

        ' Start at 5000
        Common.DiagnosticsOutput("===CreatePhone")


        m_CurrentCall = 1

        Dim liLocalPort As Integer

        Randomize()
        ' Rnd() is in [0, 1), so the port falls between 5000 and 5999.
        liLocalPort = Int(Rnd() * 1000) + 5000

        ' Me is passed as the callback target, which is why the class implements
        ' SIPCallbackEvents.
        m_sdkLib = New PortSIP.PortSIPLib(0, 0, Me)
        m_sdkLib.createCallbackHandlers()
        ' The -debug command-line switch raises the SDK log level from errors only to debug.
        Dim liLogLevel As Integer = IIf(InStr(Command(), "-debug", CompareMethod.Text) > 0, PortSip.PORTSIP_LOG_LEVEL.PORTSIP_LOG_DEBUG, PortSip.PORTSIP_LOG_LEVEL.PORTSIP_LOG_ERROR)
        Dim rc As Integer
        Dim i As Integer
        ' Only a transport-creation failure is retried, each time on another random port, at most
        ' three times; any other result ends the loop at once.
        For i = 1 To 3
            rc = m_sdkLib.initialize(PortSip.TRANSPORT_TYPE.TRANSPORT_UDP, m_SourceIP, liLocalPort, liLogLevel, My.Computer.FileSystem.SpecialDirectories.Temp, 5, "SIP Softphone " & modVersion.GetVersionFull, 0, 0, "", "", False)
            If rc <> PortSip.PortSip_Errors.ECoreCreateTransportFailure Then Exit For
            liLocalPort = Int(Rnd() * 1000) + 5000
        Next
        ' At this point only the callback handlers exist, so only they are released. Later
        ' failures also call unInitialize because the stack was initialized by then.
        If rc <> PortSip.PortSip_Errors.ECoreErrorNone Then
            m_sdkLib.releaseCallbackHandlers()
            Return New dbResult("FAILURE", "UNDERLYING", "Init: " & rc.ToString)
        End If
        InitAudio()
        ' In NTA mode the user name replaces the extension as the SIP user part.
        If m_PbxSip = "NTA" Then
            m_Extension = m_User
        End If
        ' The fallbacks run before the port split so that an inherited "host:port" value is split
        ' too. Without a colon, the existing port field is left untouched.
        If Len(m_Proxy) = 0 Then m_Proxy = m_Server
        If Len(m_Proxy2) = 0 Then m_Proxy2 = m_Proxy
        If InStr(m_Proxy, ":") > 0 Then
            ' For "host:5080" the colon is at position 5, so Val of "5080" gives port 5080 and
            ' Left keeps "host". Appending ":" makes InStr safe when no colon is present.
            m_ProxyPort = Val(Mid(m_Proxy, InStr(m_Proxy & ":", ":") + 1))
            m_Proxy = Left(m_Proxy, InStr(m_Proxy & ":", ":") - 1)
        End If

        If InStr(m_Proxy2, ":") > 0 Then
            m_ProxyPort2 = Val(Mid(m_Proxy2, InStr(m_Proxy2 & ":", ":") + 1))
            m_Proxy2 = Left(m_Proxy2, InStr(m_Proxy2 & ":", ":") - 1)
        End If
        ' The port is dropped from the server, so "host:5060" becomes "host".
        m_Server = Left(m_Server, InStr(m_Server & ":", ":") - 1)

        ' m_IPSel cycles 0, 1, 0 across successive Loads, so each Load registers through the other
        ' of Proxy2 (at 0) and Proxy (at 1).
        m_IPSel += 1
        If m_IPSel >= 2 Then
            m_IPSel = 0
        End If
        If m_IPSel = 0 Then
            rc = m_sdkLib.setUser(m_Extension, m_Display, m_User, m_Password, m_Server, m_Proxy2, m_ProxyPort2, "", 0, "", 0)
        Else
            rc = m_sdkLib.setUser(m_Extension, m_Display, m_User, m_Password, m_Server, m_Proxy, m_ProxyPort, "", 0, "", 0)
        End If
        If rc <> PortSip.PortSip_Errors.ECoreErrorNone Then
            m_sdkLib.unInitialize()
            m_sdkLib.releaseCallbackHandlers()
            Return New dbResult("FAILURE", "UNDERLYING", "User: " & rc.ToString)
        End If

        rc = m_sdkLib.setSrtpPolicy(PortSip.SRTP_POLICY.SRTP_POLICY_NONE, True)

        Dim s As String = "YOUR_PORTSIP_LICENSE_KEY"
        rc = m_sdkLib.setLicenseKey(s)

        ' Echo cancellation is on unless Echo is configured as zero or less (default 250). AGC
        ' follows the same rule with a default of 30.
        If m_AudioConfig.Value("Echo", 250) > 0 Then
            m_sdkLib.enableAEC(PortSip.EC_MODES.EC_DEFAULT)
        Else
            m_sdkLib.enableAEC(PortSip.EC_MODES.EC_NONE)
        End If
        m_sdkLib.enableVAD(False)
        m_sdkLib.enableCNG(False)

        If m_AudioConfig.Value("AGC", 30) > 0 Then
            m_sdkLib.enableAGC(PortSip.AGC_MODES.AGC_DEFAULT)
        Else
            m_sdkLib.enableAGC(PortSip.AGC_MODES.AGC_NONE)
        End If
        m_sdkLib.enableReliableProvisional(False)
        m_sdkLib.enableCallbackSendingSignaling(True)
        ' RegisterTimer comes from the sub-device when one is loaded. An empty or non-numeric
        ' value gives Val 0, so 300 is used.
        Dim registerTimer As Integer = Val(m_Config.Value("RegisterTimer"))
        If registerTimer = 0 Then registerTimer = 300
        ' RegisterCheck raises a registration failure if this state is still 0 after 7.5 seconds,
        ' so it must be cleared before the server can answer the registration.
        m_RegistrationState = 0
        rc = m_sdkLib.registerServer(registerTimer, 0)
        If rc <> PortSip.PortSip_Errors.ECoreErrorNone Then
            m_sdkLib.unInitialize()
            m_sdkLib.releaseCallbackHandlers()
            Return New dbResult("FAILURE", "UNDERLYING", "Register: " & rc.ToString)
        End If
        ThreadPool.QueueUserWorkItem(AddressOf RegisterCheck)

        AppendLog("Loading areas")
        ' LocationAreaId falls back to Area. AddLocation must run before the lookup, which uses
        ' the key "Loc" plus the id, for example "Loc12" for id 12.
        m_LocationId = Val(m_Config.Value("LocationAreaId", m_Config.Value("Area")))
        Areas.AddLocation(m_LocationId)
        m_TrunkAccess = m_Config.Value("TrunkAccess", m_Config.Value("Server2"))

        Dim loArea As dbPacket = Areas.gLocations.SubPacket("Loc" & m_LocationId)
        m_Location = loArea.Clone("Location")

        m_InternationalAccess = loArea.Value("Country\InternationalAccess", "")
        m_StdAccess = loArea.Value("Country\StdAccess", "")
        m_DialingRule = loArea.Value("Area\DialingRule", "")
        m_OverlayCode = loArea.Value("Area\OverlayCode", "")
        m_LocalAreas = loArea.Value("Area\LocalAreas", "")

        ' Configured country and area codes override the ones taken from the location data.
        m_CountryCode = m_Config.Value("LocationCountry", loArea.Value("Country\Code"))
        m_AreaCode = m_Config.Value("LocationArea", loArea.Value("Area\Code"))
        ' m_Ready is set only on full success, so a failed Load is neither skipped nor unloaded by
        ' the next call.
        m_Ready = True
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Runs on a pool thread, waits 7.5 seconds, then raises the failure callback with only a
    ''' message when m_RegistrationState is still 0. Errors are reported through DealError and
    ''' execution continues.
    ''' </summary>
    Public Sub RegisterCheck(ByVal state As Object)
        On Error GoTo DoneError
        GoTo DoneNormal
DoneError:
        Call DealError(Err.Description & " @ devEquipment.RegisterCheck")
        Resume Next
DoneNormal:
        Thread.Sleep(7500)
        If m_RegistrationState = 0 Then
            onRegisterFailure(Nothing, Nothing, "Could not connect to the server", Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Builds a per-user registry root from the application display name, which the second branding
    ''' can override, with spaces removed. "My Phone" gives HKEY_CURRENT_USER\Software\MyPhone.
    ''' </summary>
    Public Function RegistryKey() As String Implements IDevice.RegistryKey
        On Error GoTo DoneError
        GoTo DoneNormal
DoneError:
        Call DealError(Err.Description & " @ devEquipment.RegistryKey")
        Resume Next
DoneNormal:
        Dim lsDisplayName As String = gAppDisplayName
        If m_Branding2 IsNot Nothing Then
            lsDisplayName = m_Branding2.GetText("ApplicationDisplayName", lsDisplayName)
        End If
        Return "HKEY_CURRENT_USER\Software\" & Replace(lsDisplayName, " ", "")
    End Function
End Class
