' Implements the device interfaces for a SIP softphone, where most calls go to the m_DevUc object
' when it is set and are otherwise answered locally, either by a Local... routine such as
' LocalSearch or by a FAILURE/COMMANDNOTSUPPORTED dbResult. Nearly every method opens with the
' same On Error block: normal flow jumps over the handler to cont, while a runtime error goes to
' eh, is reported through DealError with the method name, and Resume Next continues at the
' statement after the one that failed. SendDTMF is the only command here that reaches the SIP
' library, through m_sdkLib and a connection found by GetConnection. The field block holds shared
' device state: configuration, dialing-plan values filled from the location on READY, call
' identifiers and tone players. Events raised by m_DevUc are filtered, partly consumed and
' re-raised as this device's own events.
Imports System.Web
Imports UCClient
Imports UCClient.Audio
Imports UCClient.Interfaces
Imports System.Net.Sockets
Imports System.Threading

Imports devSip.PortSIP
Imports System.Management
Imports NAudio.Wave

Partial Public Class Device

  Implements PortSIP.SIPCallbackEvents
  Implements IDevice, IDeviceTelephony, IDeviceContacts, IDevicePeers, IDeviceMessaging, IDeviceVideo

  ''' <summary>
  ''' Conference completion is not offered by this device, so the result is always FAILURE with
  ''' COMMANDNOTSUPPORTED, whatever the arguments.
  ''' </summary>
  Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.ConferenceComplete
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ ConferenceComplete")
    Resume Next
cont:
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function SendMessage(Destination As String, Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ SendMessage")
    Resume Next
cont:

    ' If m_DevUc throws, Resume Next continues past the End If, so the caller gets
    ' COMMANDNOTSUPPORTED instead of an exception; the other delegating methods with this error
    ' block behave the same way.
    If Not m_DevUc Is Nothing Then
      Return m_DevUc.SendMessage(Destination, Packet)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDeviceTelephony.SendDTMF
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ SendDTMF")
    Resume Next
cont:

    Dim ret As Integer

    ' Both parameters are required; an empty ConnectionId or DTMF string fails before any
    ' connection lookup.
    If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(DTMF) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

    ' The lookup asks for a connection in the Connected state; when GetConnection returns Nothing
    ' the result is NOENTITY and no tone is sent.
    Dim c = GetConnection(ConnectionId, "Connected")
    If c Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

    ' This event is local and never signalled, so each WaitOne(160) below always runs to its
    ' timeout and acts as a plain delay; a string like "12#" therefore takes about 480 ms.
    Dim mr As New ManualResetEvent(False)

    ' The loop sends a digit, drops it from the front of the string, then pauses 160 ms to match
    ' the 160 ms tone length. The first failing sendDtmf return code reaches the result.
    While Len(DTMF) > 0
      ' The tone code is the character's 1-based position in "123456789*#": "5" sends 5, "*" sends
      ' 10 and "#" sends 11, while any character not in that string, "0" included, sends 0 because
      ' InStr returns 0. Val turns the connection's HostId text into the numeric session value.
      Dim iSent As Integer = m_sdkLib.sendDtmf(Val(c.HostId), PortSIP.DTMF_METHOD.DTMF_RFC2833, InStr("123456789*#", Left(DTMF, 1)), 160, True)
      If ret = 0 Then ret = iSent
      DTMF = Mid(DTMF, 2)
      mr.WaitOne(160)
    End While

    Dim res As dbResult
    If ret = 0 Then
      res = New dbResult("SUCCESS")
    Else
      ' The non-zero library code is passed as the third value, so callers can see which
      ' underlying failure occurred.
      res = New dbResult("FAILURE", "UNDERLYING", ret.ToString)
    End If

    Return res

  End Function
  Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDeviceTelephony.RecordStart
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function
  Public Function RecordStop(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordStop
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function Configure(Config As dbPacket) As dbResult Implements IDevice.Configure
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ Configure")
    Resume Next
cont:
    Dim frm As New frmConfig

    ' ConfigTemp is the shared slot the dialog works on: it is set before the modal dialog opens
    ' and read back after it closes, so whatever it holds then becomes the returned configuration.
    ConfigTemp = Config
    frm.ConfigControl1.m_Device = Me
    ' ShowDialog blocks until the user closes the form; a form shown modally is not disposed on
    ' close, hence the explicit Dispose.
    frm.ShowDialog()
    frm.Dispose()

    Return New dbResult("SUCCESS", ConfigTemp)


  End Function

  Public Function MonitorPeer(sId As String) As dbResult Implements IDevicePeers.MonitorPeer
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  MonitorPeer")
    Resume Next
cont:


    If Not m_DevUc Is Nothing Then
      Return m_DevUc.MonitorPeer(sId)
    End If

    ' Without m_DevUc, monitoring is reported as PENDING rather than failed, unlike the other peer
    ' methods here.
    Return New dbResult("PENDING")
  End Function


  Public Function UnmonitorPeer(sId As String) As dbResult Implements IDevicePeers.UnmonitorPeer
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  UnmonitorPeer")
    Resume Next
cont:


    If Not m_DevUc Is Nothing Then
      Return m_DevUc.UnmonitorPeer(sId)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetThreads
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  GetThreads")
    Resume Next
cont:


    If Not m_DevUc Is Nothing Then
      Return m_DevUc.GetThreads(Filter, iMaxRows, iPageNo)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetMessages
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  GetMessages")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.GetMessages(Filter, iMaxRows, iPageNo)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

  End Function

  Public Function Search(sType As String, Filter As dbPacket) As dbResult Implements IDevice.Search
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  Search")
    Resume Next
cont:
    If Not m_DevUc Is Nothing Then
      ' The NotUc flag (default "0") only matters when m_DevUc exists: it stops the search with
      ' ABORTED instead of forwarding it. Without m_DevUc the flag is ignored and LocalSearch
      ' runs.
      If IsTrue(Filter.Value("NotUc", "0")) Then Return New dbResult("FAILURE", "ABORTED")
      Return m_DevUc.Search(sType, Filter)
    End If

    Return LocalSearch(sType, Filter)

  End Function

  Public Function Delete(sType As String, sEntityId As String) As dbResult Implements IDevice.Delete
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ DeleteMessage")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.Delete(sType, sEntityId)
    End If

    ' Delete, Save, DoAction and GetContactData share this split: m_DevUc when present, otherwise
    ' the local routine of the same name.
    Return LocalDelete(sType, sEntityId)
  End Function


  Public Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements IDevice.Save
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ Save")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.Save(sType, sEntityId, xValues)
    End If

    Return LocalSave(sType, sEntityId, xValues)
  End Function


  Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult Implements IDeviceMessaging.SetRead
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ SetRead")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.SetRead(sEntityType, sMessageId, bRead)
    End If
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

  End Function


  Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements IDevice.GetActions
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  basDevice.GetActions")
    Resume Next
cont:

    ' With no m_DevUc the function reaches End Function without a Return, so it yields Nothing;
    ' callers must accept a null action packet.
    If Not m_DevUc Is Nothing Then
      Return m_DevUc.GetActions(oEntity, sEntityType)
    End If

  End Function


  Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  basDevice.ValidateDestination")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.ValidateDestination(sDestination, bStyleOnly)
    End If

    ' Local fallback rules, checked in order: empty gives NOTHING, any "@" gives MATCH, a string
    ' that DigitsOnly leaves unchanged gives EXTENSION when 3 to 5 characters long, and everything
    ' else gives MATCH. Examples: "1234" is EXTENSION, "12" and "5551234" are MATCH, "bob@host" is
    ' MATCH.
    If Len(sDestination) = 0 Then Return ValidationResult.NOTHING
    If InStr(sDestination, "@") > 0 Then Return ValidationResult.MATCH
    If DigitsOnly(sDestination, False) = sDestination Then
      ' Both bounds are strict, so lengths 2 and 6 fall through to MATCH.
      If Len(sDestination) > 2 And Len(sDestination) < 6 Then Return ValidationResult.EXTENSION
      Return ValidationResult.MATCH

    End If
    Return ValidationResult.MATCH

  End Function


  Public Function CacheRecord() As dbResult Implements IDeviceContacts.CacheRecord
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function
  ''' <summary>
  ''' The cache methods have no error block, so an exception from m_DevUc reaches the caller
  ''' directly.
  ''' </summary>
  Public Function CacheStart(sType As String) As dbResult Implements IDeviceContacts.CacheStart
    If Not m_DevUc Is Nothing Then
      Return m_DevUc.CacheStart(sType)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function CacheStop() As dbResult Implements IDeviceContacts.CacheStop
    If Not m_DevUc Is Nothing Then
      Return m_DevUc.CacheStop()
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function


  Public Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult Implements IDeviceContacts.DoAction
    If Not m_DevUc Is Nothing Then
      Return m_DevUc.DoAction(sAction, sContactId, xValues)
    End If

    Return LocalDoAction(sAction, sContactId, xValues)
  End Function


  Public Function GetContactData(sType As String, sContactId As String) As dbResult Implements IDeviceContacts.GetContactData
    If Not m_DevUc Is Nothing Then
      Return m_DevUc.GetContactData(sType, sContactId)
    End If

    Return LocalGetContactData(sType, sContactId)
  End Function


  ''' <summary>
  ''' These overloads fill in the omitted argument: no values here, page 1 for GetMessages and
  ''' GetThreads, no filter for GetPeers and an empty second argument for GetPicture.
  ''' </summary>
  Public Function DoAction(sAction As String, sContactId As String) As dbResult Implements IDeviceContacts.DoAction
    Return DoAction(sAction, sContactId, Nothing)
  End Function


  Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetMessages
    Return GetMessages(Filter, iMaxRows, 1)
  End Function

  Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetThreads
    Return GetThreads(Filter, iMaxRows, 1)
  End Function


  Public Function GetPeers() As dbPacket Implements IDevicePeers.GetPeers
    Return GetPeers(Nothing)
  End Function

  Public Function GetPicture(sPicture As String) As Image Implements IDevice.GetPicture
    Return GetPicture(sPicture, "")
  End Function

  Public Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult Implements IDevicePeers.AcceptPeer
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  basSip.AcceptPeer")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.AcceptPeer(sShortName, bAccept)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

  End Function

  Public Function RequestPeer(sShortName As String, sMessage As String) As dbResult Implements IDevicePeers.RequestPeer
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  basSip.RequestPeer")
    Resume Next
cont:

    If Not m_DevUc Is Nothing Then
      Return m_DevUc.RequestPeer(sShortName, sMessage)
    End If

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

  End Function
  Private m_Id As String = ""
  Private m_State As String = "INITIALIZING"
  Private m_UserState As String = "ONLINE"
  Private m_Availability As String = "UNKNOWN"
  Private m_AvailabilityUntil As DateTime = DateTime.MinValue
  Friend m_Config As dbPacket = New dbPacket("Configuration")
  Friend ConfigTemp As dbPacket
  Private m_Ready As Boolean = False
  Private m_ConfigChanged As Boolean = False
  Private m_Log As dbPacket = New dbPacket("Log")
  Private m_Capabilities As dbPacket = New dbPacket("Capabilities")
  Private m_Location As dbPacket = New dbPacket("Location")
  Private m_Intersite As String = ""
  Private EventNo As Integer = 0
  Private m_Disabled As Boolean = False
  Private m_MultiDev As Boolean = False
  Private m_ActiveConnectionId As String = ""
  Private m_RingingConnectionId As String = ""
  Private m_HeldConnectionId As String = ""
  Private m_ConnectedConnectionId As String = ""
  Private m_LastMeetingId As String = ""
  Private m_Meeting As New dbPacket
  ''' <summary>
  ''' Connections(0) declares a one-element array holding index 0, not an empty array.
  ''' </summary>
  Private Connections(0) As Connection
  Private m_MinSearchLen As Integer = 6
  Private m_DevTelephony As IDeviceTelephony = Nothing
  Private syncDeviceEvent As Object = New Object

  ''' <summary>
  ''' The contact file sits in the user's roaming application data folder, so each Windows user has
  ''' a separate file.
  ''' </summary>
  Private m_ContactFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) _
                            & "\Contacts.dat"

  Private m_Device As String = ""

  Private m_Cloud As Boolean = False
  Private m_CloudKey As String = ""
  Private m_CloudUrl As String = "https://apps.cloudcontacts.example/cloudcontacts/api/v1/"

  Private m_Translate As UCClient.Translation = Nothing

  Private m_LocalData As dbPacket = New dbPacket
  Private m_AudioConfig As dbPacket = New dbPacket

  Private m_Server As String = ""
  Private m_SourceIP As String = ""
  Private m_Proxy As String = ""
  ''' <summary>
  ''' Both proxy ports default to 5060, the standard SIP port.
  ''' </summary>
  Private m_ProxyPort As Integer = 5060
  Private m_Proxy2 As String = ""
  Private m_ProxyPort2 As Integer = 5060
  Private m_Extension As String = ""

  Private m_User As String = ""
  Private m_Password As String = ""
  Private m_Display As String = ""
  Private m_DisplayName As String = ""
  Private m_ClientAddr As String = ""
  ''' <summary>
  ''' These dialing defaults are replaced from the location packet when m_DevUc reports READY.
  ''' </summary>
  Private m_InternationalAccess As String = "00"
  Private m_StdAccess As String = "0"
  Private m_CountryCode As String = ""
  Private m_AreaCode As String = ""
  Private m_MyNumber As String = ""
  Private m_TrunkAccess As String = ""
  Private m_LocalAreas As String = ""
  Private m_DialingRule As String = ""

  Private m_Directory As dbPacket = New dbPacket
  ''' <summary>
  ''' Created unsignalled, so any wait on m_Started blocks until some code sets it.
  ''' </summary>
  Private m_Started As ManualResetEvent = New ManualResetEvent(False)

  Private m_MaxExtLength As Integer = 6


  Private m_PbxSip As String = ""
  Private m_TransferHeldId As String = ""
  Private m_TransferConsultId As String = ""
  Private m_PickupCode As String = ""
  Private m_TransferDest As String = ""
  Private m_ManagedBlind As Boolean = False
  Private m_DoubleBlind As Boolean = False
  Private m_CanDeflect As Boolean = True

  Private m_ErrorShown As Boolean = False

  Private m_License As String = "SOFTPHONE"

  Private m_CurrentCall As Integer = 1
  Private m_HoldCallID As Long
  Private m_AudioCallId As String = ""
  Private m_RingingCallId As String = ""

  ''' <summary>
  ''' Two output players and four tone streams built from embedded resources when the Device is
  ''' constructed.
  ''' </summary>
  Private m_RingbackOut As New WaveOutEvent
  Private m_RingingOut As New WaveOutEvent
  Private m_BusyStream As New Audio.LoopStream(My.Resources.busy)
  Private m_RingbackStream As New Audio.LoopStream(My.Resources.ringback)
  Private m_RingingStream As New Audio.LoopStream(My.Resources.ringing)
  Private m_WaitingStream As New Audio.LoopStream(My.Resources.waiting)

  Private m_RingbackId As String = ""
  Private m_RingingId As String = ""
  Private m_Names As dbPacket = New dbPacket
  Private m_TimerThread As Integer = 0
  Private m_IPSel As Integer = 0
  Private m_LastSignalling As String = ""
  Private m_mrLoad As New ManualResetEvent(False)

  Private bFirstTimeAudio As Boolean = True

  Private bFromEvent As Boolean
  Private syncConnection As New Object

  Public Function RecordResume(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordResume
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function RecordSuspend(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordSuspend
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function TransferVM(ConnectionId As String, Number As String) As dbResult Implements IDeviceTelephony.TransferVM
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  ''' <summary>
  ''' Unlike the other methods, errors here are stored in m_Error and written with AppendLog under
  ''' the action name instead of going to DealError; the result is always COMMANDNOTSUPPORTED.
  ''' </summary>
  Public Function DoActionCustom(sAction As String, sContactId As String, xValues As dbPacket) As dbResult
    On Error GoTo eh
    GoTo cont
eh:
    m_Error = Err.Description
    AppendLog("Error: " & sAction & "-" & m_Error, "")
    Resume Next
cont:


    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

  End Function

  Private Sub m_MediaConnectWatcher_EventArrived(sender As Object, e As System.Management.EventArrivedEventArgs) Handles m_MediaConnectWatcher.EventArrived
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & " @ devSIP.m_MediaConnectWatcher_EventArrived")
    Resume Next
cont:
    ' tLast is Static, so it keeps its value across events. DateDiff counts whole-second
    ' boundaries, so audio is re-initialised only when at least two have passed since the previous
    ' event; because tLast is updated on every event, a run of events each within a second of the
    ' last triggers only the first.
    Static tLast As DateTime = DateTime.MinValue
    If DateDiff(DateInterval.Second, tLast, Now) > 1 Then
      ' InitAudio runs now and again about one second later on a pool thread through
      ' InitAudioDelay.
      InitAudio()
      ThreadPool.QueueUserWorkItem(AddressOf InitAudioDelay)
    End If


    tLast = Now

  End Sub

  Public Sub InitAudioDelay(ByVal state As Object)
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  devSip.InitAudioDelay")
    Resume Next
cont:
    ' Runs on a thread-pool thread, so this sleep does not hold up the watcher's event handler.
    Thread.Sleep(1000)
    InitAudio()
  End Sub

  Private Sub m_DevUc_DeviceEvent(Packet As dbPacket) Handles m_DevUc.DeviceEvent
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  devSip.m_DevUc_DeviceEvent")
    Resume Next
cont:


    ' Event and State names are compared upper-cased, so the case sent by m_DevUc does not matter.
    Select Case UCase(Packet.Value("Event"))
      Case "STATEUPDATE"
        ' Only NOLICENSE is acted on, by unloading and reporting FAILED; any other STATEUPDATE is
        ' consumed without being re-raised.
        Select Case UCase(Packet.Value("State"))
          Case "NOLICENSE"
            Unload()
            PostStateEvent("FAILED", "")
        End Select


      Case "READY"
        m_Display = m_DevUc.GetProperty("Equipment.ShortName")
        m_DisplayName = m_DevUc.GetProperty("Equipment.Name")
        ' The extension stands in when no short name is set.
        If Len(m_Display) = 0 Then m_Display = m_Extension

        ' If the property cannot convert to Integer, the error handler resumes past this line and
        ' iId stays 0, which is then stored as the location.
        Dim iId As Integer = m_DevUc.GetProperty("Equipment.LocationId")

        m_LocationId = iId
        Areas.AddLocation(m_LocationId)
        m_Config.Value("LocationAreaId") = m_LocationId

        Dim Loc As dbPacket = m_DevUc.GetProperty("Location")
        ' Dialing-plan fields are refreshed only when a Location packet is present; otherwise
        ' earlier values such as "00" and "0" remain. The access codes, dialing rule, overlay code
        ' and local areas become empty strings when their keys are missing.
        If Not Loc Is Nothing Then

          m_Location = Loc.Clone("Location")
          m_InternationalAccess = Loc.Value("Country\InternationalAccess", "")
          m_StdAccess = Loc.Value("Country\StdAccess", "")
          m_DialingRule = Loc.Value("Area\DialingRule", "")
          m_OverlayCode = Loc.Value("Area\OverlayCode", "")
          m_LocalAreas = Loc.Value("Area\LocalAreas", "")

          m_CountryCode = Loc.Value("Country\Code")
          m_AreaCode = Loc.Value("Area\Code")

          AppendLog(QT("Country:", False, "", "") & " " & Loc.Value("Country\Code") & " - " & QT("Location:" & Loc.Value("Country\Name"), False, "", ""), "")

          If Len(Loc.Value("LocationArea")) > 0 Then
            AppendLog(QT("Area code:", False, "", "") & "  " & Loc.Value("LocationArea") & " - " & QT("Location:" & Loc.Value("Area\Name"), False, "", ""), "")
          End If
        End If

        ' READY is re-posted only after display names and location values are loaded, so listeners
        ' see the dialing plan already in place.
        PostEvent("READY", Nothing)
      Case "CONTACTUPDATE"
        PostEvent("CONTACTUPDATE", Packet)
      ' Connection events from m_DevUc are swallowed here and never re-raised to this device's
      ' listeners.
      Case "CONNECTIONUPDATE", "CONNECTIONREMOVE"
        Exit Sub

      Case "CONNECTIONCOMPLETE"
        Exit Sub
      Case "LOG"
        ' Log text is appended under the Telephony category instead of being forwarded.
        AppendLog(Packet.Value("Values\Text"), "Telephony")
      Case Else
        ' Every other event is re-raised unchanged.
        RaiseEvent DeviceEvent(Packet)
    End Select

  End Sub


  Private Sub m_DevUc_PeerEvent(Packet As dbPacket) Handles m_DevUc.PeerEvent
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  devSip.m_DevUc_PeerEvent")
    Resume Next
cont:

    ' Peer events, like pending events below, are forwarded unchanged inside the same error block.
    RaiseEvent PeerEvent(Packet)

  End Sub


  Private Sub m_DevUc_PendingEvent(Result As dbResult) Handles m_DevUc.PendingEvent
    On Error GoTo eh
    GoTo cont
eh:
    DealError(Err.Description & "  @  devSip.m_DevUc_PendingEvent")
    Resume Next
cont:

    RaiseEvent PendingEvent(Result)
  End Sub

End Class
