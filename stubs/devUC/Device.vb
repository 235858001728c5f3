' Stand-in for the partner plug-ins devUC.Device and devEquipment.Device (the maker's other
' products), built from this one source as devUC.dll and devEquipment.dll. It lets devSip's
' partner mode run: it keeps the configuration and properties it is given, answers the
' Equipment.* values from that configuration, lists the peers, contacts and call history that
' the configuration holds (Peers\Peer…, CallHistory\Call…), keeps what it is sent, and grants no
' licence.
Imports System.Drawing
Imports System.Threading
Imports UCClient
Imports UCClient.Interfaces

Public Class Device
    Implements IDeviceAll

    Public Event DeviceEvent(Packet As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(Result As dbResult) Implements IDevice.PendingEvent
    Public Event PeerEvent(Packet As dbPacket) Implements IDevicePeers.PeerEvent
    Public Event VideoEvent(Packet As dbPacket) Implements IDeviceVideo.VideoEvent

    Private m_Config As New dbPacket("Configuration")
    Private ReadOnly m_Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Contacts As New dbPacket("Contacts")
    Private ReadOnly m_Messages As New dbPacket("Messages")
    Private ReadOnly m_Agents As New dbPacket("Agents")

    Public Property Id As String = "" Implements IDevice.Id
    Public Property Disabled As Boolean Implements IDevice.Disabled
    Public Property State As String = "INITIALIZING" Implements IDevice.State

    Private Shared Function Success(Optional xPacket As dbPacket = Nothing) As dbResult
        Return If(xPacket Is Nothing, New dbResult("SUCCESS"), New dbResult("SUCCESS", xPacket))
    End Function

    Private Shared Function NotSupported() As dbResult
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Private Sub Raise(sEvent As String, Optional sValues As String = "")
        Dim p As New dbPacket("Packet", sValues)
        p.Value("Event") = sEvent
        p.Value("AccountId") = Id
        RaiseEvent DeviceEvent(p)
    End Sub

#Region "IComponent"

    ''' <summary>Equipment.* from the configuration; the fixed packets; else what was set.</summary>
    Public Function GetProperty(sProperty As String) As Object Implements IComponent.GetProperty
        Select Case UCase(sProperty)
            Case "EQUIPMENT.DOMAIN", "EQUIPMENT.IP" : Return m_Config.Value("Server")
            Case "EQUIPMENT.PUBLICIP" : Return m_Config.Value("Proxy")
            Case "EQUIPMENT.REGISTERTIMER" : Return m_Config.Value("RegisterTimer")
            Case "EQUIPMENT.LOCATIONID" : Return m_Config.Value("LocationAreaId", "0")
            Case "EQUIPMENT.TRUNKACCESS" : Return m_Config.Value("TrunkAccess")
            Case "EQUIPMENT.PICKUPCODE" : Return m_Config.Value("PickupCode")
            Case "EQUIPMENT.SHORTNAME" : Return m_Config.Value("Device")
            Case "EQUIPMENT.NAME" : Return m_Config.Value("DisplayName")
            Case "LOCATION"
                Areas.AddLocation(CLng(Val(m_Config.Value("LocationAreaId"))))
                Return Areas.gLocations.SubPacket("Loc" & Val(m_Config.Value("LocationAreaId"))).Clone("Location")
            Case "SOFTPHONELICENSE" : Return New dbResult("FAILURE", "NOPERMISSION", "No license")
            Case "LOCALINFORMATION" : Return New dbPacket("LocalInformation", "Device=" & m_Config.Value("Device"))
            Case "FEATURES" : Return New dbPacket("Features", "CallHistory=Yes,Pickup=Yes")
            Case "CAPABILITIES" : Return New dbPacket("Capabilities", "Agents=Yes,Messages=Yes,Pickup=Yes,Conference=Yes,Video=Yes")
            Case "PEERTYPES" : Return New dbPacket("PeerTypes", "PeerType1\ShortName=Device,PeerType1\Name=Extension")
            Case "DISPLAYNAME" : Return m_Config.Value("DisplayName", m_Config.Value("Device"))
            Case "DATA" : Return New dbPacket("Data", "State=" & State & ",ShortName=" & m_Config.Value("Device"))
        End Select
        Dim oValue As Object = Nothing
        Return If(m_Properties.TryGetValue(sProperty, oValue), oValue, "")
    End Function

    ''' <summary>Keeps the value; "State" also posts it as the device's new state.</summary>
    Public Sub SetProperty(sProperty As String, value As Object) Implements IComponent.SetProperty
        m_Properties(sProperty) = value
        If UCase(sProperty) = "STATE" Then
            State = CStr(value)
            Raise("STATEUPDATE", "State=" & State)
        End If
    End Sub

#End Region

#Region "IDevice"

    Public ReadOnly Property ActiveConnectionId As String = "" Implements IDevice.ActiveConnectionId
    Public ReadOnly Property RingingConnectionId As String = "" Implements IDevice.RingingConnectionId
    Public ReadOnly Property HeldConnectionId As String = "" Implements IDevice.HeldConnectionId
    Public ReadOnly Property ConnectedConnectionId As String = "" Implements IDevice.ConnectedConnectionId

    Public Function GetConnection(ConnectionId As String) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function

    Public Function Initialize(Config As dbPacket) As dbResult Implements IDevice.Initialize
        m_Config = Config.Clone("Configuration")
        Id = m_Config.Value("Id")
        Return Success()
    End Function

    ''' <summary>Answers at once, and posts READY a moment later, as a device that comes up.</summary>
    Public Function Load() As dbResult Implements IDevice.Load
        State = "ONLINE"
        ThreadPool.QueueUserWorkItem(Sub()
                                         Thread.Sleep(200)
                                         Raise("LOG", "Values\Text=Partner loaded")
                                         Raise("READY")
                                     End Sub)
        Return Success()
    End Function

    Public Function Unload() As dbResult Implements IDeviceAll.Unload
        State = "OFFLINE"
        Return Success()
    End Function

    Public Function Configure(Config As dbPacket) As dbResult Implements IDevice.Configure
        Return Success(Config)
    End Function

    ''' <summary>Contacts whose name or telephones hold the filter's words or number.</summary>
    Public Function Search(sType As String, Filter As dbPacket) As dbResult Implements IDevice.Search
        Dim xResult As New dbPacket("Result")
        Dim xEntities As dbPacket = xResult.SubPacket("Entities", True)
        Dim sWho As String = Filter.Value("Who"), sTel As String = Filter.Value("Telephone"), sId As String = Filter.Value("Id")
        For Each xContact As dbPacket In m_Contacts.SubPackets()
            If (Len(sId) > 0 AndAlso xContact.Id <> sId) OrElse (Len(sWho) > 0 AndAlso InStr(xContact.Value("Contact"), sWho, CompareMethod.Text) = 0) OrElse
               (Len(sTel) > 0 AndAlso Not xContact.SubPacket("Telephone").SubPackets().Any(Function(t) t.InnerText = sTel)) Then Continue For
            xEntities.Append(xContact)
        Next
        Return If(xEntities.Count = 0, New dbResult("FAILURE", "NODATA"), Success(xResult))
    End Function

    Public Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements IDevice.Save
        If Len(sEntityId) = 0 Then sEntityId = "P" & (m_Contacts.Count + 1)
        xValues.Value("Id") = sEntityId
        m_Contacts.SubPacket("Id" & sEntityId) = xValues
        Dim p As dbPacket = xValues.Clone("Packet")
        p.Value("Event") = "CONTACTUPDATE"
        RaiseEvent DeviceEvent(p)
        Return Success(xValues)
    End Function

    Public Function Delete(sType As String, sEntityId As String) As dbResult Implements IDevice.Delete
        If Not m_Contacts.HasSubPacket("Id" & sEntityId) Then Return New dbResult("FAILURE", "NODATA")
        m_Contacts.Remove("Id" & sEntityId)
        Return Success()
    End Function

    Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements IDevice.GetActions
        Return New dbPacket("Actions", "Action1\Text=Call,Action1\Action=MakeCall(" & oEntity.Value("Tel") & ")")
    End Function

    ''' <summary>A peer's short name is an extension; anything else a number.</summary>
    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        If Len(sDestination) = 0 Then Return ValidationResult.NOTHING
        Return If(GetPeer(sDestination).Valid, ValidationResult.EXTENSION, ValidationResult.MATCH)
    End Function

    Public Function GetPicture(sPicture As String) As Image Implements IDevice.GetPicture
        Return New Bitmap(16, 16)
    End Function

    Public Function RegistryKey() As String Implements IDevice.RegistryKey
        Return "HKEY_CURRENT_USER\Software\Partner"
    End Function

#End Region

#Region "IDeviceTelephony: the calls are the softphone's"

    Public ReadOnly Property ConnectionsCount As Integer Implements IDeviceTelephony.ConnectionsCount

    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDeviceTelephony.GetConnection
        Return Nothing
    End Function

    Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDeviceTelephony.GetConnection
        Return Nothing
    End Function

    Public Function GetConnectionId(sState As String) As String Implements IDeviceTelephony.GetConnectionId
        Return ""
    End Function

    ''' <summary>The PBX's call history: the configuration's CallHistory, iMaxRows at most.</summary>
    Public Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        Dim xResult As New dbPacket("Result")
        Dim xEntities As dbPacket = xResult.SubPacket("Entities", True)
        For Each xCall As dbPacket In m_Config.SubPacket("CallHistory").SubPackets().Take(If(iMaxRows > 0, iMaxRows, 50))
            xEntities.Append(xCall)
        Next
        Return Success(xResult)
    End Function

    ''' <summary>"CallHistory" lists the calls (the filter's Rows and Page); any other code is done.</summary>
    Public Function Feature(sCode As String, sState As String) As dbResult Implements IDeviceTelephony.Feature
        If sCode <> "CallHistory" Then Return Success(New dbPacket("Feature", "Code=" & sCode))
        Dim xFilter As dbPacket = UCDatabase.StringToPacket(sState)
        Return GetCalls(xFilter, CInt(Val(xFilter.Value("Rows"))), CInt(Val(xFilter.Value("Page"))))
    End Function

    Public Function Pickup(sNumber As String) As dbResult Implements IDeviceTelephony.Pickup
        Return Success(New dbPacket("Pickup", "Number=" & sNumber))
    End Function

    Public Function Deflect(ConnectionId As String, Number As String) As dbResult Implements IDeviceTelephony.Deflect
        Return Success(New dbPacket("Deflect", "Number=" & Number))
    End Function

    Public Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As dbResult Implements IDeviceTelephony.AgentLogin
        m_Agents.Value(sAgent & "\" & sGroup) = "LOGGEDIN"
        Return Success()
    End Function

    Public Function AgentLogout(sAgent As String, sGroup As String) As dbResult Implements IDeviceTelephony.AgentLogout
        If Not m_Agents.HasValue(sAgent & "\" & sGroup) Then Return New dbResult("FAILURE", "NOENTITY")
        m_Agents.Remove(sAgent & "\" & sGroup)
        Return Success()
    End Function

    Public Function AgentChangeState(sAgent As String, sState As String) As dbResult Implements IDeviceTelephony.AgentChangeState
        Return NotSupported()
    End Function

    Public Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult Implements IDeviceTelephony.ConnectionCommand
        Return NotSupported()
    End Function

    Public Function Answer(ConnectionId As String) As dbResult Implements IDeviceTelephony.Answer
        Return NotSupported()
    End Function

    Public Function Hangup(ConnectionId As String) As dbResult Implements IDeviceTelephony.Hangup
        Return NotSupported()
    End Function

    Public Function Hold(ConnectionId As String) As dbResult Implements IDeviceTelephony.Hold
        Return NotSupported()
    End Function

    Public Function Unhold(ConnectionId As String) As dbResult Implements IDeviceTelephony.Unhold
        Return NotSupported()
    End Function

    Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDeviceTelephony.SendDTMF
        Return NotSupported()
    End Function

    Public Function TransferBlind(ConnectionId As String, sDest As String) As dbResult Implements IDeviceTelephony.TransferBlind
        Return NotSupported()
    End Function

    Public Function TransferVM(ConnectionId As String, Number As String) As dbResult Implements IDeviceTelephony.TransferVM
        Return NotSupported()
    End Function

    Public Function SetupTransfer(ConnectionId As String, sDest As String) As dbResult Implements IDeviceTelephony.SetupTransfer
        Return NotSupported()
    End Function

    Public Function SetupConference(ConnectionId As String, sDest As String) As dbResult Implements IDeviceTelephony.SetupConference
        Return NotSupported()
    End Function

    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.TransferComplete
        Return NotSupported()
    End Function

    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.TransferCancel
        Return NotSupported()
    End Function

    Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.ConferenceComplete
        Return NotSupported()
    End Function

    Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDeviceTelephony.RecordStart
        Return NotSupported()
    End Function

    Public Function RecordStop(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordStop
        Return NotSupported()
    End Function

    Public Function RecordSuspend(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordSuspend
        Return NotSupported()
    End Function

    Public Function RecordResume(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordResume
        Return NotSupported()
    End Function

#End Region

#Region "IDeviceMessaging: messages are kept, threads are the destinations"

    Public Function SendMessage(Destination As String, Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        Dim xMessage As dbPacket = Packet.Clone("Message")
        xMessage.Value("Id") = "M" & (m_Messages.Count + 1)
        xMessage.Value("Destination") = Destination
        xMessage.Value("Read") = "0"
        m_Messages.Append(xMessage)
        Return Success(xMessage)
    End Function

    Private Function List(sName As String, fPick As Func(Of dbPacket, Boolean)) As dbResult
        Dim xResult As New dbPacket("Result")
        Dim xEntities As dbPacket = xResult.SubPacket("Entities", True)
        For Each xMessage As dbPacket In m_Messages.SubPackets().Where(fPick)
            xEntities.Append(xMessage.Clone(sName))
        Next
        Return Success(xResult)
    End Function

    Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetThreads
        Dim sSeen As New HashSet(Of String)
        Return List("Thread", Function(m) sSeen.Add(m.Value("Destination")))
    End Function

    Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetThreads
        Return GetThreads(Filter, iMaxRows, 1)
    End Function

    Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetMessages
        Dim sDestination As String = If(Filter Is Nothing, "", Filter.Value("Destination"))
        Return List("Message", Function(m) Len(sDestination) = 0 OrElse m.Value("Destination") = sDestination)
    End Function

    Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetMessages
        Return GetMessages(Filter, iMaxRows, 1)
    End Function

    Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult Implements IDeviceMessaging.SetRead
        Dim xMessage As dbPacket = m_Messages.SubPackets().FirstOrDefault(Function(m) m.Id = sMessageId)
        If xMessage Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        xMessage.Value("Read") = If(bRead, "1", "0")
        Return Success()
    End Function

#End Region

#Region "IDevicePeers: the configuration's Peers"

    Public Function GetPeer(sId As String) As dbPacket Implements IDevicePeers.GetPeer
        Dim xPeer As dbPacket = m_Config.SubPacket("Peers").SubPackets().FirstOrDefault(Function(p) p.Id = sId OrElse p.Value("ShortName") = sId)
        Return If(xPeer Is Nothing, New dbPacket(CType(Nothing, Xml.XmlElement)), xPeer.Clone(""))
    End Function

    Public Function GetPeers() As dbPacket Implements IDevicePeers.GetPeers
        Return GetPeers(Nothing)
    End Function

    Public Function GetPeers(Filter As dbPacket) As dbPacket Implements IDevicePeers.GetPeers
        Return m_Config.SubPacket("Peers", True).Clone("Peers")
    End Function

    ''' <summary>Posts the peer as it is now.</summary>
    Public Function MonitorPeer(sId As String) As dbResult Implements IDevicePeers.MonitorPeer
        Dim xPeer As dbPacket = GetPeer(sId)
        If Not xPeer.Valid Then Return New dbResult("FAILURE", "NOENTITY")
        RaiseEvent PeerEvent(xPeer)
        Return Success()
    End Function

    Public Function UnmonitorPeer(sId As String) As dbResult Implements IDevicePeers.UnmonitorPeer
        Return If(GetPeer(sId).Valid, Success(), New dbResult("FAILURE", "NOENTITY"))
    End Function

    Public Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult Implements IDevicePeers.AcceptPeer
        Return If(GetPeer(sShortName).Valid, Success(), New dbResult("FAILURE", "NOENTITY"))
    End Function

    Public Function RequestPeer(sShortName As String, sMessage As String) As dbResult Implements IDevicePeers.RequestPeer
        Return New dbResult("PENDING")
    End Function

#End Region

#Region "IDeviceContacts and IDeviceVideo"

    Public Function GetContactData(sType As String, sContactId As String) As dbResult Implements IDeviceContacts.GetContactData
        If Not m_Contacts.HasSubPacket("Id" & sContactId) Then Return New dbResult("FAILURE", "NODATA")
        Return Success(m_Contacts.SubPacket("Id" & sContactId))
    End Function

    Public Function DoAction(sAction As String, sContactId As String) As dbResult Implements IDeviceContacts.DoAction
        Return DoAction(sAction, sContactId, Nothing)
    End Function

    Public Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult Implements IDeviceContacts.DoAction
        Return Success(New dbPacket("Action", "Action=" & sAction & ",ContactId=" & sContactId))
    End Function

    Public Function CacheStart(sType As String) As dbResult Implements IDeviceContacts.CacheStart
        Return Success()
    End Function

    Public Function CacheStop() As dbResult Implements IDeviceContacts.CacheStop
        Return Success()
    End Function

    Public Function CacheRecord() As dbResult Implements IDeviceContacts.CacheRecord
        Return NotSupported()
    End Function

    Public Function BeginVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
        Return NotSupported()
    End Function

    Public Function EndVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
        Return NotSupported()
    End Function

#End Region

End Class
