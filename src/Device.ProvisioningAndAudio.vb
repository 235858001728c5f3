' Part of a SIP softphone device class that provisions the account, watches that the SIP stack
' stays started, maps configured audio devices and codecs onto the SDK, tears the stack down and
' supplies icons. AutoProvision fills the shared registration fields (m_Server, m_Proxy,
' m_Extension, m_Display, m_User, m_Password) from a provisioning service chosen by branding.
' KeepAliveTimer watches the m_Started signal and, when it is not set, calls Unload and then Load.
' InitAudio relies on m_sdkLib being created and on the configured speaker, microphone and ringer
' names, and rebuilds the codec list on each call.
Imports System.Windows.Forms
Imports System.Threading
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports devSip.PortSIP
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Dsp
Imports Newtonsoft.Json
Imports System.Management
Imports System.Text

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceTelephony

    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements PortSIP.SIPCallbackEvents

    Implements UCClient.Interfaces.IDeviceVideo


    ''' <summary>
    ''' Returns SUCCESS and leaves every field untouched when there is no branding, or when the
    ''' provisioning method is neither TELENCY nor BROADSOFT.
    ''' </summary>
    Function AutoProvision() As UCClient.dbResult

        On Error GoTo EH

        If m_Branding2 Is Nothing Then
            Return New UCClient.dbResult("SUCCESS")
        End If

        ' Mid drops the first three characters of the upper-cased Equipment text, and any
        ' remainder starting with BROADSOFT is folded to that word, so "ABCBROADSOFT2" becomes
        ' "BROADSOFT".
        Dim sClientType As String = Mid(UCase(m_Branding2.GetText("Equipment")), 4)
        If Left(sClientType, 9) = "BROADSOFT" Then
            sClientType = "BROADSOFT"
        End If

        ' The client type is passed as the fallback, so Broadsoft equipment selects the BROADSOFT
        ' branch unless branding names another method.
        Dim sProvisioningMethod As String = m_Branding2.GetText("ProvisioningMethod", sClientType)
        Select Case sProvisioningMethod
            Case "TELENCY"
                If Len(m_Config.Value("User")) = 0 Then
                    Return New UCClient.dbResult("FAILURE", "INVALIDUSER")
                End If

                ' Without a branded URL, the service is reached over https at the configured Ip.
                Dim url = m_Branding2.GetText("ProvisioningUrl", "https://" & m_Config.Value("Ip", ""))
                AppendLog("Provisioning", "")
                ' JsonConvert.ToString quotes and escapes the values. The stored password is
                ' decoded before it is sent, and the returned token is then exchanged for the SIP
                ' credentials.
                Dim Packet = JsonRequest(url & "/gettoken", "POST", "{""username"":" & JsonConvert.ToString(m_Config.Value("User", "")) & ", ""password"":" & JsonConvert.ToString(UCClient.Common.DecodeText(m_Config.Value("Password", ""))) & "}")
                Dim token = Packet.Value("token")
                ' When no token comes back, Packet2 stays this freshly constructed packet, and its
                ' Valid check decides the outcome.
                Dim Packet2 As New UCClient.dbPacket
                If Len(token) > 0 Then
                    Packet2 = JsonRequest(url & "/getsipcredentials", "POST", "{""token"":""" & token & """}")
                End If

                If Not Packet2.Valid Then

                    AppendLog("Provisioning failure", "")
                    Return New UCClient.dbResult("FAILURE", "NOTAVAILABLE", "Provisioning failure")
                End If

                ' m_Device falls back to "SELF" when no extension number is returned. The proxy
                ' comes from branding, not from the service.
                m_Device = Packet2.Value("extension-number", "SELF")
                m_Server = Packet2.Value("registration-address")
                m_Proxy = m_Branding2.GetText("Proxy", "203.0.113.10:9771")
                m_Extension = Packet2.Value("registration-name")
                m_Display = Packet2.Value("extension-number")
                m_DisplayName = Packet2.Value("presentation-name")
                m_User = Packet2.Value("registration-name")
                m_Password = Packet2.Value("registration-password")


            Case "BROADSOFT"
                ' Branding
                Dim sProvisioningUrl As String = m_Branding2.GetText("ProvisioningUrl", "")
                Dim sProvisioningUsername As String = ""
                Dim sProvisioningPassword As String = ""

                ' User Configuration
                If Len(m_Config.Value("User")) = 0 Then
                    Return New UCClient.dbResult("FAILURE", "INVALIDUSER")
                End If

                ' XSI falls back to the IP setting. One trailing slash is trimmed so the URL
                ' template joins with a single slash, e.g. "host/" becomes "host".
                Dim sXSI As String = m_Config.Value("XSI", m_Config.Value("IP"))
                If Right("x" & sXSI, 1) = "/" Then sXSI = Left(sXSI, Len(sXSI) - 1)
                If Len(sProvisioningUrl) = 0 Then
                    ' An XSI base that already contains "actions" only gets the version path;
                    ' otherwise the full xsi-actions segment is added.
                    If InStr(sXSI, "actions") > 0 Then
                        sProvisioningUrl = "{XSI}/v2.0/user/{user}/profile/device"
                    Else
                        sProvisioningUrl = "{XSI}/com.broadsoft.xsi-actions/v2.0/user/{user}/profile/device"
                    End If

                End If
                ' Placeholders are matched case-insensitively; {user} is the configured user name.
                sProvisioningUrl = Replace(Replace(sProvisioningUrl, "{XSI}", sXSI, , , CompareMethod.Text), "{user}", m_Config.Value("User"), , , CompareMethod.Text)
                ' A URL with no scheme gets http, not https.
                If UCase(Left(sProvisioningUrl, 4)) <> "HTTP" Then
                    sProvisioningUrl = "http://" & sProvisioningUrl
                End If
                AppendLog("Provisioning", "")
                ' The device list is fetched with the user's own decoded credentials; the chosen
                ' device's own credentials are used for the profile afterwards.
                Dim Packet As UCClient.dbPacket = GetRequest(sProvisioningUrl, m_Config.Value("User"), UCClient.Common.DecodeText(m_Config.Value("Password")))
                If Not Packet.Valid Then
                    AppendLog("Provisioning failure", "")
                    Return New UCClient.dbResult("FAILURE", "NOTAVAILABLE", "Provisioning failure")
                End If

                ' Broadsoft Specific
                ' but find best device
                sProvisioningUrl = "" ' Overwrite with returned url if available
                ' Business Communicator and Go Integrator entries are taken only when nothing has
                ' been chosen yet, while each later Softphone or Galnotec entry overwrites the
                ' choice. Any other device type is ignored.
                For Each GP As UCClient.dbPacket In Packet.SubPackets("accessDevice")
                    Select Case GP.Value("deviceType")
                        Case "Business Communicator - PC", "Go Integrator Softphone"
                            If Len(sProvisioningUrl) = 0 Then
                            Else
                                Continue For
                            End If
                        Case "Softphone" ' Standard for 3CX, first in list should be 3CX and primary device
                        Case "Galnotec Communicator - PC" ' others too
                        Case Else
                            Continue For
                    End Select

                    ' Accepting an entry also sets the shared gUserAgent, so it always matches the
                    ' device whose URL is kept.
                    gUserAgent = GP.Value("deviceType")
                    sProvisioningUrl = GP.Value("deviceTypeUrl")
                    sProvisioningUsername = GP.Value("deviceUserNamePassword\userName")
                    sProvisioningPassword = GP.Value("deviceUserNamePassword\password")

                Next
                If Len(sProvisioningUrl) = 0 Then
                    Return New UCClient.dbResult("FAILURE", "NOTAVAILABLE", "No device found")
                End If

                ' And get the relevent profile file
                Packet = GetRequest(sProvisioningUrl & "config.xml", sProvisioningUsername, sProvisioningPassword)
                ' deviceTypeUrl is appended to directly, so it has to end with a separator.
                ' config.xml is tried first, then config-softphone.xml.
                If Not Packet.Valid Then
                    ' try second url
                    Packet = GetRequest(sProvisioningUrl & "config-softphone.xml", sProvisioningUsername, sProvisioningPassword)
                    If Not Packet.Valid Then
                        Return New UCClient.dbResult("FAILURE", "NOTAVAILABLE", "Could not get profile")
                    End If

                End If

                ' The profile layout is told apart by which path holds a SIP domain. The Broadsoft
                ' path is checked first, then the 3CX one, and anything else is read as Polycom.
                If Len(Packet.Value("\protocols\sip\domain")) > 0 Then
                    ' Broadsoft
                    m_Server = Packet.Value("\protocols\sip\domain")
                    m_Proxy = Packet.SubPacket("\protocols\sip\proxy").Attribute("address", m_Server)
                    m_Extension = Packet.Value("\protocols\sip\credentials\username")
                    m_Display = Packet.Value("\protocols\sip\credentials\phone-number")
                    m_DisplayName = ""
                    m_User = Packet.Value("\protocols\sip\auth\auth401\default\username")
                    m_Password = Packet.Value("\protocols\sip\auth\auth401\default\password")
                ElseIf Len(Packet.Value("sip\domain")) > 0 Then
                    ' 3CX
                    m_Server = Packet.Value("sip\domain")
                    ' The proxy address defaults to the domain and the port to 5060, so a profile
                    ' with neither gives "domain:5060".
                    m_Proxy = Packet.SubPacket("sip\proxy").Attribute("address", m_Server) & ":" & Packet.SubPacket("\config\sip\proxy").Attribute("port", "5060")
                    m_Extension = Packet.Value("sip\credentials\username")
                    m_Display = Packet.Value("sip\credentials\phone-number")
                    m_DisplayName = ""
                    m_User = Packet.Value("sip\auth\auth401\default\username")
                    m_Password = Packet.Value("sip\auth\auth401\default\password")
                Else
                    ' Polycom
                    m_Server = Packet.Value("device\sip\domain")
                    ' With no proxy or port in the profile, domain D yields "D:5060".
                    m_Proxy = Packet.Value("device\sip\proxy", m_Server) & ":" & Packet.Value("device\sip\proxy-port", "5060")
                    m_Extension = Packet.Value("device\sip\extension")
                    m_Display = Packet.Value("details\extensions")
                    m_DisplayName = ""
                    m_User = Packet.Value("device\sip\username")
                    m_Password = Packet.Value("device\sip\password")

                End If
        End Select
        Return New UCClient.dbResult("SUCCESS")
        Exit Function
' Any runtime error ends the function here, keeping its text in m_Error and returning it as the
' FAILURE reason.
EH:
        m_Error = Err.Description
        Return New UCClient.dbResult("FAILURE", Err.Description)
    End Function


    ''' <summary>
    ''' The latest invocation takes ownership by writing its thread id to m_TimerThread. An earlier
    ''' loop sees the id change and exits without reloading.
    ''' </summary>
    Sub KeepAliveTimer(state As Object)
        On Error GoTo EH

        Dim bTimeout As Boolean = False
        m_TimerThread = Thread.CurrentThread.ManagedThreadId

        ' Wait up to 20 seconds for first startup
        If Not m_Started.WaitOne(20000) Then
            m_TimerThread = 0
            bTimeout = True
        End If

        Do While (m_TimerThread = Thread.CurrentThread.ManagedThreadId)
            ' Every 30 seconds the started signal is polled with a 1 ms wait. Once it is no longer
            ' set, the loop ends and the stack is reloaded.
            If Not m_Started.WaitOne(1) Then
                bTimeout = True
                Exit Do
            End If
            Thread.Sleep(30000)
        Loop
        If bTimeout Then
            Unload()
            Load()
        End If
        Exit Sub

' Resume Next continues after the failing statement, so an error is reported but does not by
' itself end the watch.
EH:
        UCClient.Common.DealError(Err.Description & " @ KeepAliveTimer")
        Resume Next
    End Sub


    ''' <summary>
    ''' A device matches when its cleaned name occurs inside the configured name, and the earliest
    ''' occurrence wins. For "Speakers (USB Headset)", "Speakers" at position 1 beats "USB Headset"
    ''' at position 11. An index of -1 means no match.
    ''' </summary>
    Sub InitAudio()
        On Error GoTo EH
        Dim mic = -1
        Dim spk = -1
        Dim rng = -1
        Dim j As Integer
        Dim iPos As Integer
        Dim iBestPos As Integer
        ' Static, so the last announced headset survives between calls. The starting "x" differs
        ' from any real name.
        Static sHeadset As String = "x"
        Dim sNewHeadset = ""
        iBestPos = 0

        For j = 0 To m_sdkLib.getNumOfPlayoutDevices - 1
            Dim namestr As New System.Text.StringBuilder(256)
            If m_sdkLib.getPlayoutDeviceName(j, namestr, 256) <> 0 Then Continue For
            iPos = InStr(m_SpeakerName, NiceDevice(namestr.ToString), CompareMethod.Text)
            If iPos = 0 Then Continue For
            If iBestPos = 0 Or iPos < iBestPos Then
                spk = j
                iBestPos = iPos
            End If
        Next
        iBestPos = 0
        For j = 0 To m_sdkLib.getNumOfRecordingDevices - 1
            Dim namestr As New System.Text.StringBuilder(256)
            If m_sdkLib.getRecordingDeviceName(j, namestr, 256) <> 0 Then Continue For
            iPos = InStr(m_MicrophoneName, NiceDevice(namestr.ToString), CompareMethod.Text)
            If iPos = 0 Then Continue For
            If iBestPos = 0 Or iPos < iBestPos Then
                mic = j
                iBestPos = iPos
                sNewHeadset = namestr.ToString
            End If
        Next

        ' iBestPos here comes from the microphone loop, so the notice is shown only after the
        ' first call and only when a microphone matched and its name changed.
        If Not bFirstTimeAudio And iBestPos > 0 Then
            If sNewHeadset <> sHeadset Then
                PostEventInfo(QT("New headset selected:", False, "", "") & " " & vbNewLine & sNewHeadset)
            End If
            sHeadset = sNewHeadset
        End If


        ' The SDK receives its own device indexes; -1 is passed when no device matched.
        m_sdkLib.setAudioDeviceId(mic, spk)

        ' Default to system as specified 
        iBestPos = 0
        ' SDK and WaveOut device indexes are numbered separately, so spk is searched for again in
        ' WaveOut numbering; with no match it is -1, the default output device.
        spk = -1
        For j = 0 To NAudio.Wave.WaveOut.DeviceCount - 1
            Dim info As NAudio.Wave.WaveOutCapabilities = NAudio.Wave.WaveOut.GetCapabilities(j)
            iPos = InStr(m_SpeakerName, NiceDevice(info.ProductName.ToString), CompareMethod.Text)
            If iPos = 0 Then Continue For
            If iBestPos = 0 Or iPos < iBestPos Then
                spk = j
                iBestPos = iPos
            End If
        Next

        iBestPos = 0
        For j = 0 To NAudio.Wave.WaveOut.DeviceCount - 1
            Dim info As NAudio.Wave.WaveOutCapabilities = NAudio.Wave.WaveOut.GetCapabilities(j)
            ' Unlike the speaker and microphone, the ringer's product name is compared without
            ' NiceDevice cleaning.
            iPos = InStr(m_RingerName, info.ProductName.ToString, CompareMethod.Text)
            If iPos = 0 Then Continue For
            If iBestPos = 0 Or iPos < iBestPos Then
                rng = j
                iBestPos = iPos
            End If
        Next
        ' Incoming ringing plays on the ringer device and ringback on the speaker, both in WaveOut
        ' numbering.
        m_RingingOut.DeviceNumber = rng
        m_RingbackOut.DeviceNumber = spk

        ' The codec list is cleared and rebuilt from the audio settings in a fixed order. If no
        ' codec flag is true, it stays empty.
        m_sdkLib.clearAudioCodec()


        If UCClient.Common.IsTrue(m_AudioConfig.Value("CodecPCMU")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_PCMU)
        End If
        If UCClient.Common.IsTrue(m_AudioConfig.Value("CodecPCMA")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_PCMA)
        End If
        If UCClient.Common.IsTrue(m_AudioConfig.Value("CodecG729")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_G729)
        End If
        If UCClient.Common.IsTrue(m_AudioConfig.Value("CodecGSM")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_GSM)
        End If
        If UCClient.Common.IsTrue(m_AudioConfig.Value("CodecG722")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_G722)
        End If
        If UCClient.Common.IsTrue(m_AudioConfig.Value("CodecOpus")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_OPUS)
        End If

        bFirstTimeAudio = False


        Exit Sub
' Errors are logged and execution resumes, so later device and codec steps still run.
EH:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
    End Sub


    Private Function NiceDevice(sName As String) As String
        On Error Resume Next
        ' This strips numeric prefixes from "40- " down to "1- ", e.g. "3- USB Headset" becomes "USB
        ' Headset", and "11- USB Headset" too.
        For i As Integer = 40 To 1 Step -1
            ' Counting down matters. Counting up, "1- " would first be stripped from inside "11-
            ' ", leaving "1USB Headset". Every occurrence is removed, not just a leading one.
            If InStr(sName, i & "- ", CompareMethod.Binary) > 0 Then sName = Replace(sName, i & "- ", "", , , CompareMethod.Binary)
        Next
        Return sName
    End Function


    ''' <summary>
    ''' m_Ready is cleared first. The SDK is unregistered, uninitialized and then has its callbacks
    ''' released, in that order, before the watcher and m_DevUc are unloaded.
    ''' </summary>
    Function Unload() As UCClient.dbResult
        On Error GoTo EH
        AppendLog("Unloading", "")
        m_Ready = False
        UCClient.Common.DiagnosticsOutput("===Unload")
        If Not m_sdkLib Is Nothing Then

            m_sdkLib.unRegisterServer()
            m_sdkLib.unInitialize()
            m_sdkLib.releaseCallbackHandlers()

        End If


        If Not m_MediaConnectWatcher Is Nothing Then
            m_MediaConnectWatcher.Stop()
            m_MediaConnectWatcher.Dispose()
        End If


        If Not m_DevUc Is Nothing Then
            m_DevUc.Unload()
        End If

        AppendLog("Unloaded", "")
        ' The call waits two seconds before reporting SUCCESS, which also delays the Load that
        ' KeepAliveTimer runs right after it.
        Thread.Sleep(2000)
        Return New UCClient.dbResult("SUCCESS")
        Exit Function
' Each failing step is logged and skipped, so the rest of the teardown still runs.
EH:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
    End Function

    Function GetPicture(sPicture As String, sState As String) As System.Drawing.Image
        On Error GoTo EH

        ' The key is compared case-insensitively, and any key other than ICON16 or ICON gets the
        ' PNG image.
        Select Case UCase(sPicture)
            Case "ICON16"
                Return My.Resources.telephone16
            Case "ICON"
                Return My.Resources.telephone_ico.ToBitmap
            Case Else
                Return My.Resources.telephone_png
        End Select


        Exit Function
EH:
        UCClient.Common.DealError(Err.Description & " @ GetPicture")

        Resume Next
    End Function



End Class
