' Turns call-state changes into device events. PostConnectionEvent finds or allocates a slot in
' the shared Connections array while holding its SyncRoot lock, merges the incoming packet into
' that slot and works out an overall device state from every slot. After releasing the lock it
' calls SetActiveConnection and then AddCallActions, so the action list sees the refreshed active,
' held and ringing ids. Device and pending events are both raised while holding syncDeviceEvent,
' so their handlers never run at the same time. Each procedure reports errors through DealError
' and then resumes at the next statement.
Imports System
Imports Microsoft
Imports UCClient
Imports System.Globalization.CultureInfo

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceVideo
    Implements PortSIP.SIPCallbackEvents

    ''' <summary>
    ''' sState selects the event kind. CLEARED becomes CONNECTIONREMOVE. REFRESH takes its state
    ''' from Vars. UPDATE only updates a connection that already exists. A leading underscore marks
    ''' a private event, and any other value is stored as the new State.
    ''' </summary>
    Private Sub PostConnectionEvent(ByVal HostId As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo EH
        Dim n As Integer, i As Integer, sNumber As String
        Dim sDevicestate As String = "ONHOOK"

        ' An empty HostId returns at once, so no slot is created and no event is raised.
        If Len(HostId) = 0 Then Exit Sub
        If Vars Is Nothing Then Vars = New dbPacket
        sState = UCase(sState)
        If sState = "CLEARED" Then
            Vars.value("Event") = "CONNECTIONREMOVE"
        ElseIf sState = "REFRESH" Then
            ' The REFRESH value is not upper-cased, and Event keeps whatever value the caller put
            ' in Vars.
            sState = Vars("State")
        ElseIf sState = "UPDATE" Then
            Vars.value("Event") = "CONNECTIONUPDATE"
        ElseIf Left(sState, 1) = "_" Then
            Vars.value("Event") = "Private"
            Vars.value("Private\State") = sState
            ' Emptying sState means the stored State is left alone further down and copied into
            ' the event instead.
            sState = ""
        Else
            Vars.value("Event") = "CONNECTIONUPDATE"
            Vars.value("State") = sState
        End If

        sNumber = Vars("Number")
        If Len(sNumber) > 0 Then
            ' The commas around the list make this a whole-word match, and it ignores case. A
            ' RINGING or QUEUED state files the number as the caller's; DIALING, for example,
            ' files it as the called number.
            If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.value("Call\CallerTel") = sNumber
            Else
                Vars.value("Call\CalledTel") = sNumber
            End If
            ' The raw Number is blanked so the merge does not store it alongside the Tel value it
            ' was copied to.
            Vars.value("Number") = ""
        End If

        SyncLock Connections.SyncRoot
            If Len(HostId) > 0 Then
                n = 0
                ' Slots are scanned from index 1. The first slot with an empty HostId is
                ' remembered in n for reuse. A matching slot has its DurationTotal refreshed from
                ' _LocalStart, which falls back to Now, giving 0, when it is missing.
                For i = 1 To UBound(Connections)
                    If Connections(i).HostId = HostId Then
                        If sState = "UPDATE" Then sState = Connections(i).State
                        Connections(i).Value("Call\DurationTotal") = DateDiff(DateInterval.Second, CType(Connections(i).Value("_LocalStart", Now), Date), Now)
                        Exit For
                    ElseIf n = 0 AndAlso Len(Connections(i).HostId) = 0 Then
                        n = i
                    End If
                Next

                ' If sState is still UPDATE here, no slot matched, so an update for an unknown
                ' HostId raises nothing. Exit Sub inside SyncLock still releases the lock.
                If sState = "UPDATE" Then Exit Sub
                ' i only passes UBound when nothing matched. With UBound 3 and all slots in use, i
                ' is 4, so the array grows to index 4 and gets a new Connection.
                If i > UBound(Connections) Then
                    If n > 0 Then
                        i = n
                    Else
                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                        Connections(i).Value("Start") = Now.ToUniversalTime
                    End If
                    ' A reused slot keeps any Id it already has; only an empty Id gets a fresh
                    ' GUID.
                    If Len(Connections(i).Value("Id")) = 0 Then Connections(i).Value("Id") = GetGuid(False)
                    Connections(i).HostId = HostId
                    Connections(i).Value("_LocalStart") = Now
                    ' Direction is inferred only from the state that created the slot. Dial states
                    ' mean outbound, RINGING means inbound, and any other state leaves Direction
                    ' unset.
                    If Not Connections(i).HasValue("Direction") Then
                        Select Case sState
                            Case "DIALTONE", "DIALING", "RINGBACK"
                                Connections(i).Value("Direction") = "O"
                            Case "RINGING"
                                Connections(i).Value("Direction") = "I"
                        End Select
                    End If
                End If
            End If


            If Vars("Event") = "CONNECTIONUPDATE" Then
                If Vars.HasSubPacket("Call\CallerContact") Then
                    Dim sCallerTel As String = Vars("Call\CallerContact\Tel")
                    ' AndAlso binds tighter than OrElse, so the non-empty Tel test guards only the
                    ' Tel comparison. The "@@@" defaults make a ForeignId that is missing on both
                    ' sides compare equal. An absent incoming Name defaults to the stored one, so
                    ' it never counts as a change.
                    If Len(sCallerTel) > 0 AndAlso
                        Connections(i).Value("Call\CallerContact\Tel", "#") <> sCallerTel OrElse
                        Vars.value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).value("Call\CallerContact\ForeignId", "@@@") OrElse
                        Vars.value("Call\CallerContact\Name", Connections(i).value("Call\CallerContact\Name", "@@@")) <> Connections(i).value("Call\CallerContact\Name", "@@@") OrElse
                        IsTrue(Vars("Refresh")) Then
                        ' The stored CallerContact is discarded so the contact merged in below
                        ' replaces it rather than mixing with it.
                        Connections(i).SubPacket("Call", False).Remove("CallerContact")


                        Select Case Vars.value("Call\CallerContact\ClassType").ToString
                            Case "CI", "CU"
                                If m_MinSearchLen > 0 Then
                                End If

                            Case Else
                                'Do Nothing
                        End Select
                    End If

                End If
                If Vars.HasSubPacket("Call\CalledContact") Then
                    Dim sCalledTel As String = Vars("Call\CalledContact\Tel")
                    ' Unlike the caller branch, an empty called Tel skips all four change tests
                    ' here.
                    If Len(sCalledTel) > 0 Then
                        If Connections(i).Value("Call\CalledContact\Tel", "#") <> sCalledTel OrElse
                            Vars.value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).value("Call\CalledContact\ForeignId", "@@@") OrElse
                            Vars.value("Call\CalledContact\Name", Connections(i).value("Call\CalledContact\Name", "@@@")) <> Connections(i).value("Call\CalledContact\Name", "@@@") OrElse
                            IsTrue(Vars("Refresh")) Then
                            Connections(i).SubPacket("Call", False).Remove("CalledContact")

                            Select Case Vars.value("Call\CalledContact\ClassType").ToString
                                Case "CI", "CU"
                                    If m_MinSearchLen > 0 Then
                                    End If

                                Case Else
                                    'Do Nothing
                            End Select

                        End If
                    End If
                End If
            End If

            ' When the stored contact already has an Icon, the incoming DisplayName is blanked
            ' before the merge.
            If Connections(i).HasValue("Call\CallerContact\Icon") Then Vars.value("Call\CallerContact\DisplayName") = ""
            If Connections(i).HasValue("Call\CalledContact\Icon") Then Vars.value("Call\CalledContact\DisplayName") = ""
            ' DisplayTel falls back to Tel only when the caller did not supply one.
            If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then Vars.value("Call\CallerContact\DisplayTel") = Vars("Call\CallerContact\Tel")
            If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then Vars.value("Call\CalledContact\DisplayTel") = Vars("Call\CalledContact\Tel")
            Connections(i).Merge(Vars, False)

            ' From here on, Vars is a copy of the whole accumulated connection, not just the
            ' incoming changes, so the event carries the full call record.
            Vars = Connections(i).Clone("")
            ' Len is used as a Boolean here, so any non-empty state is stored. A private event
            ' leaves State as it was.
            If Len(sState) Then
                Connections(i).Value("State") = sState
                Vars.value("State") = sState
            Else
                Vars.value("State") = Connections(i).value("State")
            End If

            Vars.value("ConnectionId") = HostId
            ' A cleared call's final snapshot goes to FirstWriteCall before its slot is replaced
            ' with a fresh Connection.
            If UCase(sState) = "CLEARED" Then
                FirstWriteCall(Vars)
                Connections(i) = New Connection
            End If

            ' Example: slots CONNECTED then HELD give HELD; HELD then CONNECTED also give HELD,
            ' because OFFHOOK never overwrites HELD. With no live slots, the result is OFFLINE or
            ' ONHOOK. This loop reuses i, so i no longer points at the updated slot.
            If m_State = "OFFLINE" Then sDevicestate = m_State
            ' A ringing connection in any slot decides the device state; else a held one,
            ' else any other one.
            For i = 1 To UBound(Connections)
                If Not Connections(i) Is Nothing AndAlso
                    Len(Connections(i).Id) Then
                    Select Case Connections(i).State
                        Case "RINGING"
                            sDevicestate = "RINGING"
                            Exit For
                        Case "HELD", "HELDXFER"
                            sDevicestate = "HELD"
                        Case Else '"CONNECTED", "CONFERENCED", "DIALING", "DIALTONE"
                            If sDevicestate <> "HELD" Then sDevicestate = "OFFHOOK"
                    End Select
                End If
            Next
        End SyncLock
        ' Runs outside the lock; AddCallActions relies on the connection ids this refreshes.
        SetActiveConnection()

        AddCallActions(Vars) 'had to move below items are state is changed above

        ' A Reset flag is added when clearing this call leaves no active connection.
        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then
            Vars.value("Reset") = "1"
        End If

        ' EventNo counts 1 to 100000 and then wraps back to 1.
        EventNo = CInt(IIf(EventNo = 100000, 1, EventNo + 1))
        Vars.value("EventNo") = EventNo

        If Len(Vars("AccountId")) = 0 Then Vars.value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)
        ' The overall device state is posted after the connection event, so listeners see the call
        ' change first.
        PostStateEvent(sDevicestate, "")

        Exit Sub
' Resume Next continues after the failing statement, so an event may still be raised from a partly
' built packet.
EH:         DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
    End Sub

    Public Sub RaiseDeviceEvent(Vars As dbPacket)
        On Error GoTo EH
        ' The lock serializes DeviceEvent handlers across threads, and PostPendingEvent shares it.
        SyncLock syncDeviceEvent
            RaiseEvent DeviceEvent(Vars)
        End SyncLock

        Exit Sub
EH:         DealError(Err.Description & " @ RaiseDeviceEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Each ';'-separated entry in sActions is either display text, or text followed by a comma and
    ''' a call template. Capability checks then strip entries by exact substring, so an entry must
    ''' match its listed spelling, including the trailing ';', for it to be removed.
    ''' </summary>
    Private Sub AddCallActions(ByRef xPacket As dbPacket)
        On Error GoTo EH
        Dim aActions() As String
        Dim NewAction As dbPacket
        Dim Actions As New dbPacket("Actions")
        Dim sActions As String, sAction As String, ConnectionId As String, CallData As String, sState As String, xMore As String = ""
        ' Every action targets the packet's own Id, not the HostId.
        ConnectionId = xPacket.Id
        sState = UCase(xPacket("State"))
        ' Direction is inferred again because the copied record lacks it when the call's first
        ' state was neither a dial state nor RINGING.
        If Not xPacket.HasValue("Direction") Then
            Select Case sState
                Case "DIALTONE", "DIALING", "RINGBACK"
                    xPacket.Value("Direction") = "O"
                Case "RINGING"
                    xPacket.Value("Direction") = "I"
            End Select
        End If

        Select Case sState
            Case "DIALBACK"
                sActions = "Answer;Hangup;"

            Case "TRANSFERING"
                sActions = "Cancel"
            Case "COMPLETED"
                sActions = "Edit call"

            Case "CONFERENCED", "CONNECTED"
                sActions = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Conference,MakeCall(Conference);Feature,MakeCall(Feature);Send digits,SendDigits()"
            Case "DIALTONE"
                sActions = "Make call;Hangup;"
            Case "DISCONNECTED"
                sActions = "Hangup"
            Case "HELD"
                sActions = "Unhold;Make call;"
            Case "RINGING"
                sActions = "Answer;Deflect,MakeCall(Deflect);"
            Case "HELDXFER"
                sActions = "Make call;Cancel;"
            Case Else
                sActions = "Hangup"
        End Select

        ' While another call is held, consult actions replace the normal list. CONNECTED gets
        ' Complete, Conference and Cancel, except an inbound call with no HELDXFER connection,
        ' which keeps its normal list. Both GoTo paths land inside this If, so every action still
        ' carries HeldConnectionId.
        If Len(m_HeldConnectionId) > 0 Then
            Select Case sState
                Case "CONNECTED"
                    If xPacket("Direction") = "I" Then
                        If GetConnection("", "HELDXFER") Is Nothing Then GoTo SkipConferenceIfOutboundXfer
                    End If
                    sActions = "Complete;Conference;Cancel;Send digits,SendDigits()"
                Case "DIALING", "RINGBACK"
                    sActions = "Complete;Cancel;"
                Case Else
                    GoTo SkipConferenceIfOutboundXfer 'no action
            End Select

SkipConferenceIfOutboundXfer:

            xMore = ",HeldConnectionId=" & m_HeldConnectionId
        End If

        ' NoAnswer is written back so the packet records that answering was withheld.
        If IsFalse(m_Capabilities("Answer", "Yes")) Or IsTrue(xPacket("NoAnswer")) Then
            sActions = Replace(sActions, "Answer;", "")
            xPacket("NoAnswer") = "1"
        End If

        'get rid of features not available
        If IsFalse(m_Capabilities("CallFeature", "No")) Then
            ' Unlike the other capabilities, CallFeature is looked up with a default of No.
            sActions = Replace(sActions, "Feature,MakeCall(Feature);", "")
        End If

        If IsFalse(m_Capabilities("BlindTransfer", "Yes")) Then
            sActions = Replace(sActions, "Transfer,MakeCall(Transfer);", "")
        End If

        If IsFalse(m_Capabilities("Consult", "Yes")) Then
            sActions = Replace(sActions, "Consult,MakeCall(Consult);", "")
        End If

        If IsFalse(m_Capabilities("Consult", "Yes")) Then
            ' Without Consult, Complete is also dropped, Cancel; becomes Hangup; and Make call; is
            ' removed.
            sActions = Replace(sActions, "Complete;", "")
        End If

        If IsFalse(m_Capabilities("Consult", "Yes")) Then
            ' A bare Cancel with no trailing ';', as in TRANSFERING, is not matched and stays.
            sActions = Replace(sActions, "Cancel;", "Hangup;")
        End If

        If IsFalse(m_Capabilities("Consult", "Yes")) Then
            sActions = Replace(sActions, "Make call;", "")
        End If

        ' Video appears only with a -beta command-line switch, the Video capability and a
        ' CONNECTED call. It is inserted right after Hangup;.
        If InStr(Command(), "-beta", CompareMethod.Text) > 0 And IsTrue(m_Capabilities("Video", "Yes")) And sState = "CONNECTED" Then
            sActions = Replace(sActions, "Hangup;", "Hangup;Video;")
        End If

        If IsFalse(m_Capabilities("Conference", "Yes")) Then
            sActions = Replace(sActions, "Conference,MakeCall(Conference);", "")
            sActions = Replace(sActions, "Conference;", "")
        End If

        If IsFalse(m_Capabilities("Hangup", "Yes")) Then
            ' A DIALBACK call keeps Hangup unless HangupDialback is also off.
            If sState <> "DIALBACK" Then
                sActions = Replace(sActions, "Hangup;", "")
            ElseIf IsFalse(m_Capabilities("HangupDialback", "Yes")) Then
                sActions = Replace(sActions, "Hangup;", "")
            End If
            sActions = Replace(sActions, "Conference;", "")
        End If
        If IsFalse(m_Capabilities("DTMF", "Yes")) Then
            sActions = Replace(sActions, "Send digits,SendDigits()", "")
        End If

        If IsFalse(m_Capabilities("Deflect", "Yes")) Then
            sActions = Replace(sActions, "Deflect,MakeCall(Deflect);", "")
        End If

        If IsFalse(m_Capabilities("Hold", "Yes")) Then
            sActions = Replace(Replace(sActions, "Hold;", ""), "Unhold;", "")
        End If

        ' Guards against sActions being Nothing before Split.
        sActions = If(sActions, "")
        aActions = sActions.Split(";"c)

        For Each sAction In aActions
            ' The trailing ';' leaves empty entries, which are skipped here.
            If Len(sAction) = 0 Then Continue For
            NewAction = New dbPacket("Action")
            ' With ConnectionId c1 and nothing held, "Transfer,MakeCall(Transfer)" gives the text
            ' Transfer and the action MakeCall(Transfer,ConnectionId=c1). A bare "Make call" gives
            ' Makecall(,ConnectionId=c1).
            If InStr(sAction, ",") > 0 Then
                CallData = Mid(sAction, InStr(sAction, ",") + 1)
                sAction = Left(sAction, InStr(sAction, ",") - 1)
                CallData = Replace(CallData, ")", ",ConnectionId=" & ConnectionId & xMore & ")")
            Else
                CallData = Replace(sAction, " ", "") & "(,ConnectionId=" & ConnectionId & xMore & ")"
            End If
            NewAction.Value("Text") = sAction
            ' The icon name is built from the action text plus the suffix 16.
            NewAction.Value("Picture") = Proper(sAction, False) & "16"
            NewAction.Value("Action") = CallData
            Actions.Append(NewAction)
        Next

        ' Hangup targets the connected call if there is one. Otherwise it targets the active call,
        ' unless the active call is the ringing one, in which case it is empty.
        Actions.value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
        Actions.value("HoldConnectionId") = m_ConnectedConnectionId
        Actions.value("UnholdConnectionId") = m_HeldConnectionId
        Actions.value("AnswerConnectionId") = m_RingingConnectionId
        ' The built list replaces any Actions sub-packet already on the packet.
        xPacket.SubPacket("Actions", False) = Actions
        Exit Sub
EH:         DealError(Err.Description & " @ Device.AddCallActions")
        Resume Next
    End Sub
    ''' <summary>
    ''' Always raises an event, creating an empty result when none is given. RequestId is blanked
    ''' and AccountId defaults to this device's Id.
    ''' </summary>
    Private Sub PostPendingEvent(ByVal sPendingId As String, Optional ByVal Result As dbResult = Nothing)
        On Error GoTo EH

        If Result Is Nothing Then Result = New dbResult
        Result.packet.value("PendingId") = sPendingId
        Result.packet.value("RequestId") = ""
        If Len(Result.packet("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock

        Exit Sub
EH:         DealError(Err.Description & " @ PostPendingEvent")
        Resume Next
    End Sub
End Class
