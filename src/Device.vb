' Tracks the device's call connections and raises numbered events to whoever handles DeviceEvent.
' Every connection lookup scans the shared Connections array under its SyncRoot lock and skips
' empty slots (Nothing or an empty Id). A match is returned as a new Connection built from a clone
' that has had AddCallActions applied. The Post methods share one EventNo counter, fill in
' AccountId from m_Id when it is missing, and hand the packet to RaiseDeviceEvent. PostStateEvent
' also raises a CONNECTIONREMOVE for each connection and empties the array when a single-line
' device goes ONHOOK. Each method's error handler passes the message to DealError, then Resume
' Next carries on at the statement after the one that failed.
Option Explicit On
Imports UCClient
Imports UCClient.Interfaces
Imports devSip.PortSIP
Imports System.Web
Imports System.Management
Imports System.Collections.Generic
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Data.OleDb
Imports UCClient.Logging


Partial Public Class Device
    Implements Interfaces.IDevice
    Implements Interfaces.IDeviceTelephony
    Implements Interfaces.IDeviceMessaging
    Implements Interfaces.IDevicePeers
    Implements Interfaces.IDeviceContacts
    Implements Interfaces.IDeviceVideo
    Implements SIPCallbackEvents

    Private WithEvents m_DevUc As IDeviceAll
    Protected m_Error As String

#Region "State Variables"
    'State Variables

    ' IDevice

    'Capabilities

    'Call Management

    Public Event DeviceEvent As Interfaces.IDevice.DeviceEventEventHandler Implements Interfaces.IDevice.DeviceEvent
    Public Event PendingEvent As Interfaces.IDevice.PendingEventEventHandler Implements Interfaces.IDevice.PendingEvent
#End Region

    Private m_PopDDI As Boolean

    ' CALL Control

    Friend m_Branding As IBranding
    Friend m_Branding2 As IBranding
    Private m_ContactCache As OleDbConnection
    Private m_LocationId As Long
    Private m_Contacts As dbPacket
    Private m_OverlayCode As String
    Private m_RegistrationState As Integer
    Private Const LINE_BASE As Integer = 1
    Private Const MAX_LINES As Integer = 5
    Private m_sdkLib As PortSIPLib
    Private m_MicrophoneName As String
    Private m_SpeakerName As String
    Private m_CameraName As String
    Private m_RingerName As String

    Public Property Id As String Implements IDevice.Id
        Get
            Return m_Id
        End Get
        Set(ByVal Value As String)
            m_Id = Value
        End Set
    End Property

    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(ByVal Value As Boolean)
            m_Disabled = Value
        End Set
    End Property

#Region "Call Control"

    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Return m_ActiveConnectionId
        End Get
    End Property
    Public ReadOnly Property RingingConnectionId As String Implements IDevice.RingingConnectionId
        Get
            Return m_RingingConnectionId
        End Get
    End Property
    Public ReadOnly Property HeldConnectionId As String Implements IDevice.HeldConnectionId
        Get
            Return m_HeldConnectionId
        End Get
    End Property
    Public ReadOnly Property ConnectedConnectionId As String Implements IDevice.ConnectedConnectionId
        Get
            Return m_ConnectedConnectionId
        End Get
    End Property
    ''' <summary>
    ''' ConnectionId is passed ByVal here, so the id resolved by the ByRef overload does not reach
    ''' the caller. The empty State matches any State, so an empty ConnectionId returns the first
    ''' used slot.
    ''' </summary>
    Public Function GetConnection(ConnectionId As String) As Connection Implements IDevice.GetConnection
        Dim State As String = ""
        Return GetConnection(ConnectionId, State)
    End Function

#End Region

    ''' <summary>
    ''' Both arguments are ByRef. On a match they are overwritten with the found connection's Id and
    ''' State, so a caller that passed an empty id learns which connection was chosen.
    ''' </summary>
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDeviceTelephony.GetConnection
        '
        'Purpose : Returns the specified connection, i.e. with ConnectionId
        '          if no ConnectionId is specified, returns the "active connection", i.e. in a "CONNECTED" state, else the first Ringing connection
        '          if no active/ringing, any connection

        Dim m As dbPacket
        On Error GoTo ErrHandler

        ' "*" means any connection and is handled exactly like an empty id, which selects by
        ' State.
        If ConnectionId = "*" Then ConnectionId = ""

        ' A 32-character id that parses as a Guid is rewritten by Guid.ToString() into the
        ' 36-character hyphenated form. This lets an id sent without hyphens equal an Id kept with
        ' hyphens.
        If Len(ConnectionId) = 32 Then
            Dim g As Guid
            If Guid.TryParse(ConnectionId, g) Then
                ConnectionId = g.ToString()
            End If
        End If

        ' The lock keeps other code that locks the same object from changing slots during the
        ' scan. Returning from inside SyncLock still releases it.
        SyncLock Connections.SyncRoot

            For Each conn As Connection In Connections
                If Not conn Is Nothing AndAlso Len(conn.Id) > 0 Then
                    With conn
                        If .Id = ConnectionId Then
                            ConnectionId = .Id
                            State = .Value("State", Nothing)

                            m = .Clone("")
                            AddCallActions(m)

                            Return New Connection(m)
                        ElseIf Len(ConnectionId) = 0 Then
                            ' State is a comma-separated list matched ignoring case. For example,
                            ' "RINGING,HELD" becomes ",RINGING,HELD," and matches a HELD connection
                            ' because it contains ",HELD,". An empty State matches any connection,
                            ' so the first used slot in array order wins.
                            If (InStr("," & State & ",", "," & .Value("State", Nothing) & ",", CompareMethod.Text) Or Len(State) = 0) Then
                                ConnectionId = .Id
                                State = .Value("State", Nothing)

                                m = .Clone("")
                                AddCallActions(m)

                                Return New Connection(m)
                            End If
                        End If
                    End With
                End If
            Next

        End SyncLock

        ' Reached when no used slot matches, including when the array holds only empty slots.
        Return Nothing

ErrHandler:
        DealError(Err.Description & " @ GetConnection")
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the first used slot whose HostId value equals HostId, with call actions added, or
    ''' Nothing if there is none.
    ''' </summary>
    Public Function GetConnectionFromHostId(HostId As String) As Connection
        Dim m As dbPacket

        On Error GoTo ErrHandler

        SyncLock Connections.SyncRoot

            For Each conn As Connection In Connections
                If Not conn Is Nothing AndAlso Len(conn.Id) > 0 Then
                    With conn
                        If .Value("HostId", Nothing) = HostId Then
                            HostId = .Id

                            m = .Clone("")

                            AddCallActions(m)

                            Return New Connection(m.Clone(""))
                        End If
                    End With
                End If
            Next
        End SyncLock

        Return Nothing

ErrHandler:
        DealError(Err.Description & " @ GetConnectionFromHostId")
        Resume Next
    End Function

    Public Property State As String Implements IDevice.State
        Get
            Return m_State
        End Get
        Set(ByVal Value As String)
            m_State = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns SUCCESS at once when the new Config equals the stored one. In that case
    ''' m_ConfigChanged is left untouched and nothing is logged.
    ''' </summary>
    Friend Function InitializeBase(Config As dbPacket) As dbResult
        '
        'Purpose : Initialize Device
        '
        On Error GoTo ErrHandler

        If (Not m_Config Is Nothing) AndAlso m_Config.Equals(Config) Then Return New dbResult("SUCCESS")

        'Store Config
        m_Config = Config
        ' Set only on a real change, so code that reads the flag can tell that a new configuration
        ' arrived.
        m_ConfigChanged = True

        ' A missing or invalid packet is replaced by an empty "Configuration" packet. Later Value
        ' reads, such as the Id below, then fall back to their defaults.
        If m_Config Is Nothing OrElse Not m_Config.Valid Then m_Config = New dbPacket("Configuration")

        'Set Device Id
        m_Id = m_Config.Value("Id", GetGuid(False))

        AppendLog("Initializing", "")

        Return New dbResult("SUCCESS")

ErrHandler:
        DealError(Err.Description & " @ InitializeBase")
        Resume Next
    End Function

#Region "Call Control"
    ''' <summary>
    ''' The index is 1-based and counts only used slots. For example, with slots [Nothing, A, (empty
    ''' Id), B], index 1 gives A and index 2 gives B. Index 0, a negative index, or one above the
    ''' count returns Nothing.
    ''' </summary>
    Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDeviceTelephony.GetConnection
        '
        'Purpose : Returns the specified connection
        '          i.e. the 1st, 2nd connection etc

        Dim iCount As Integer
        On Error GoTo ErrHandler
        Dim m As dbPacket

        SyncLock Connections.SyncRoot
            For Each conn As Connection In Connections

                If Not conn Is Nothing AndAlso Len(conn.Id) > 0 Then
                    iCount = iCount + 1
                    If iCount = iIndex Then

                        m = conn.Clone("")

                        AddCallActions(m)

                        Return New Connection(m)
                    End If
                End If
            Next
        End SyncLock

        Return Nothing

ErrHandler:
        DealError(Err.Description & " @ GetConnection (Index)")
        Resume Next
    End Function

    ''' <summary>
    ''' Counts slots by the same rule as the index lookup, so indexes 1 through this count are valid
    ''' for GetConnection(iIndex).
    ''' </summary>
    Public ReadOnly Property ConnectionsCount As Integer Implements IDeviceTelephony.ConnectionsCount
        Get
            On Error GoTo ErrHandler

            Dim iCount As Integer = 0
            SyncLock Connections.SyncRoot

                For Each conn As Connection In Connections
                    If Not conn Is Nothing AndAlso Len(conn.Id) > 0 Then
                        iCount = iCount + 1
                    End If
                Next
            End SyncLock

            Return iCount

ErrHandler:
            DealError(Err.Description & " @ ConnectionsCount")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' The default property gives the 1-based position of sId among used slots, numbered as
    ''' GetConnection(iIndex) numbers them. In the example above, B gives 2. The result is 0 when
    ''' sId is not found.
    ''' </summary>
    Default Public ReadOnly Property ConnectionIndex(sId As String) As Integer
        Get
            On Error GoTo ErrHandler
            Dim iCount As Integer = 0
            SyncLock Connections.SyncRoot

                For Each conn As Connection In Connections
                    If Not conn Is Nothing AndAlso Len(conn.Id) > 0 Then
                        iCount = iCount + 1
                        If conn.Id = sId Then Return iCount
                    End If
                Next

            End SyncLock
            Return 0

ErrHandler:
            DealError(Err.Description & " @ ConnectionIndex")
            Resume Next
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Wraps sEvent as a private event. Event is set to "Private" and the real name goes under
    ''' "Private\Event", so listeners can tell these apart from public events.
    ''' </summary>
    Private Sub PostPrivateEvent(sEvent As String, Optional Vars As dbPacket = Nothing)

        '
        'Purpose : Posts a message to the queue
        '
        On Error GoTo ErrHandler

        If Vars Is Nothing Then Vars = New dbPacket("Packet")

        ' EventNo is shared by every Post method and runs 1 to 100000, then back to 1. For
        ' example, after 100000 the next event gets 1; after 41 it gets 42.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo

        Vars.Value("Event", Nothing) = "Private"
        Vars.Value("Private\Event", Nothing) = sEvent

        ' An AccountId already set by the caller is kept; only a blank one is filled with this
        ' device's id.
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

        RaiseDeviceEvent(Vars)

        Exit Sub

ErrHandler:
        DealError(Err.Description & " @ PostPrivateEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same as PostPrivateEvent, except the given name becomes the Event value itself and the
    ''' default packet is unnamed.
    ''' </summary>
    Friend Sub PostEvent(sEvent As String, Optional Vars As dbPacket = Nothing)

        '
        'Purpose : Posts a message to the queue
        '
        On Error GoTo ErrHandler

        If Vars Is Nothing Then Vars = New dbPacket

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo

        Vars.Value("Event", Nothing) = sEvent

        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

        RaiseDeviceEvent(Vars)

        Exit Sub

ErrHandler:
        DealError(Err.Description & " @ PostEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' The message goes through QT once, and the same result is both logged and sent as the event's
    ''' Text.
    ''' </summary>
    Friend Sub PostEventError(sError As String)

        '
        'Purpose : Posts an ERROR event to the queue
        '
        On Error GoTo ErrHandler

        Dim Vars As New dbPacket
        sError = QT(sError, False, ApplicationName(), "")
        AppendLog(QT("Error:", False, "", "") & " " & sError, "")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "ERROR"
        Vars.Value("Text", Nothing) = sError
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

        RaiseDeviceEvent(Vars)

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ PostEventError")
        Resume Next
    End Sub
    ''' <summary>
    ''' Unlike PostEventError, sInfo is used as given in the Text field; only the log prefix goes
    ''' through QT.
    ''' </summary>
    Friend Sub PostEventInfo(sInfo As String)

        '
        'Purpose : Posts an INFO event to the queue
        '
        On Error GoTo ErrHandler

        Dim Vars As New dbPacket
        AppendLog(QT("Information:", False, "", "") & " " & sInfo, "")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "INFO"
        Vars.Value("Text", Nothing) = sInfo
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

        RaiseDeviceEvent(Vars)

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ PostEventInfo")
        Resume Next
    End Sub

    ''' <summary>
    ''' Raises STATEUPDATE only when the upper-cased state differs from m_State. Because of that
    ''' early exit, a new availability alone raises nothing and is not stored.
    ''' </summary>
    Protected Sub PostStateEvent(sDeviceState As String, Optional sAvailability As String = "")


        On Error GoTo ErrHandler
        Dim Vars As dbPacket
        ' m_State is always stored upper-cased, so "onhook" and "ONHOOK" count as the same state
        ' here.
        If m_State = UCase(sDeviceState) Then Exit Sub

        Vars = New dbPacket("Packet")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "STATEUPDATE"
        m_State = UCase(sDeviceState)
        Vars.Value("State", Nothing) = m_State
        ' An empty sAvailability leaves both m_Availability and the event's Availability field
        ' unchanged.
        If Len(sAvailability) > 0 Then
            m_Availability = UCase(sAvailability)
            Vars.Value("Availability", Nothing) = m_Availability
        End If

        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

        ' This check uses the raw argument, not the upper-cased one. A lower-case "onhook" updates
        ' the state but keeps the connections. UBound > 0 means the array has slots beyond index
        ' 0.
        If sDeviceState = "ONHOOK" AndAlso Not m_MultiDev AndAlso UBound(Connections) > 0 Then

            SyncLock Connections.SyncRoot

                ' Each valid connection is sent as its own CONNECTIONREMOVE event with a fresh
                ' EventNo. Listeners therefore drop every call before the new state arrives.
                For Each conn As Connection In Connections
                    If Not conn Is Nothing AndAlso conn.Valid Then
                        Dim connectionPacket As dbPacket = conn.Clone("")
                        connectionPacket.Value("AccountId", Nothing) = m_Id
                        connectionPacket.Value("Event", Nothing) = "CONNECTIONREMOVE"

                        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
                        connectionPacket.Value("EventNo", Nothing) = EventNo

                        RaiseDeviceEvent(connectionPacket)
                    End If
                Next
                ' Shrinks the array to a single slot, so UBound becomes 0 and later scans find at
                ' most one entry.
                ReDim Preserve Connections(0)
            End SyncLock
        End If

        ' Raised last, after any CONNECTIONREMOVE events, so its EventNo is higher than theirs.
        RaiseDeviceEvent(Vars)

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ PostStateEvent")
        Resume Next
    End Sub


End Class
