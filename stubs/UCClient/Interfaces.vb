' Stand-in for the host's device interfaces (UCClient.dll), derived from the Implements clauses of
' devSip.Device and from what devSip calls on a partner device (IDeviceAll).
Imports System.Drawing

Namespace UCClient.Interfaces

    Public Enum ValidationResult
        [NOTHING] = 0
        MATCH = 1
        EXTENSION = 2
    End Enum

    Public Interface IBranding
        ReadOnly Property Id As String
        Function GetText(sName As String, Optional sDefault As String = "") As String
        Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer
    End Interface

    Public Interface IComponent
        Function GetProperty(sProperty As String) As Object
        Sub SetProperty(sProperty As String, value As Object)
    End Interface

    Public Interface IDevice
        Inherits IComponent
        Event DeviceEvent(Packet As dbPacket)
        Event PendingEvent(Result As dbResult)
        Property Id As String
        Property Disabled As Boolean
        Property State As String
        ReadOnly Property ActiveConnectionId As String
        ReadOnly Property RingingConnectionId As String
        ReadOnly Property HeldConnectionId As String
        ReadOnly Property ConnectedConnectionId As String
        Function GetConnection(ConnectionId As String) As Connection
        Function Initialize(Config As dbPacket) As dbResult
        Function Load() As dbResult
        Function Configure(Config As dbPacket) As dbResult
        Function Search(sType As String, Filter As dbPacket) As dbResult
        Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult
        Function Delete(sType As String, sEntityId As String) As dbResult
        Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
        Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult
        Function GetPicture(sPicture As String) As Image
        Function RegistryKey() As String
    End Interface

    Public Interface IDeviceTelephony
        ReadOnly Property ConnectionsCount As Integer
        Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
        Function GetConnection(ByRef iIndex As Integer) As Connection
        Function GetConnectionId(sState As String) As String
        Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult
        Function Answer(ConnectionId As String) As dbResult
        Function Hangup(ConnectionId As String) As dbResult
        Function Hold(ConnectionId As String) As dbResult
        Function Unhold(ConnectionId As String) As dbResult
        Function Deflect(ConnectionId As String, Number As String) As dbResult
        Function Pickup(sNumber As String) As dbResult
        Function Feature(sCode As String, sState As String) As dbResult
        Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult
        Function TransferBlind(ConnectionId As String, sDest As String) As dbResult
        Function TransferVM(ConnectionId As String, Number As String) As dbResult
        Function SetupTransfer(ConnectionId As String, sDest As String) As dbResult
        Function SetupConference(ConnectionId As String, sDest As String) As dbResult
        Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult
        Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult
        Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult
        Function RecordStart(ConnectionId As String, Filename As String) As dbResult
        Function RecordStop(ConnectionId As String) As dbResult
        Function RecordSuspend(ConnectionId As String) As dbResult
        Function RecordResume(ConnectionId As String) As dbResult
        Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As dbResult
        Function AgentLogout(sAgent As String, sGroup As String) As dbResult
        Function AgentChangeState(sAgent As String, sState As String) As dbResult
    End Interface

    Public Interface IDeviceMessaging
        Function SendMessage(Destination As String, Packet As dbPacket) As dbResult
        Function GetThreads(Filter As dbPacket, iMaxRows As Integer) As dbResult
        Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function GetMessages(Filter As dbPacket, iMaxRows As Integer) As dbResult
        Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult
    End Interface

    Public Interface IDevicePeers
        Event PeerEvent(Packet As dbPacket)
        Function GetPeer(sId As String) As dbPacket
        Function GetPeers() As dbPacket
        Function GetPeers(Filter As dbPacket) As dbPacket
        Function MonitorPeer(sId As String) As dbResult
        Function UnmonitorPeer(sId As String) As dbResult
        Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult
        Function RequestPeer(sShortName As String, sMessage As String) As dbResult
    End Interface

    Public Interface IDeviceContacts
        Function GetContactData(sType As String, sContactId As String) As dbResult
        Function DoAction(sAction As String, sContactId As String) As dbResult
        Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult
        Function CacheStart(sType As String) As dbResult
        Function CacheStop() As dbResult
        Function CacheRecord() As dbResult
    End Interface

    Public Interface IDeviceVideo
        Event VideoEvent(Packet As dbPacket)
        Function BeginVideo(ConnectionId As String) As dbResult
        Function EndVideo(ConnectionId As String) As dbResult
    End Interface

    ''' <summary>A partner device as devSip drives it: every device interface, and Unload.</summary>
    Public Interface IDeviceAll
        Inherits IDevice, IDeviceTelephony, IDeviceMessaging, IDevicePeers, IDeviceContacts, IDeviceVideo
        Function Unload() As dbResult
    End Interface

End Namespace
