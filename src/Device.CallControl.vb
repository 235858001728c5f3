' Call control for a SIP device: dialling feature codes, pickup, answering, hang-up, hold and
' unhold, deflection, and blind, consult and attended transfers, driven through the PortSIP object
' m_sdkLib. Several entry points hand off to m_DevUc when it is set. Connections are found with
' GetConnection by id and a comma-separated state filter, and each state change is reported back
' with PostConnection. Transfers share m_TransferHeldId, m_TransferConsultId and m_TransferDest:
' SetupTransfer fills the first, TransferComplete the others, and TransferCancel reads them to
' undo a consult. ExternalNo rewrites a dial string into the digits to send to the trunk.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports UCClient


Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceVideo
    Implements PortSIP.SIPCallbackEvents

    ''' <summary>
    ''' Rewrites a destination into a trunk dial string, using the configured access prefixes,
    ''' country code, area code, overlay codes, local-area list and dialing rule. The result is
    ''' returned and the caller's string is not changed.
    ''' </summary>
    Public Function ExternalNo(sDest As String) As String
        ' If a statement raises, the handler passes it to DealError, and Resume Next carries on at
        ' the statement after the one that failed. The method keeps running instead of exiting.
        ' Every method in this class part opens with the same pattern.
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & "  @  ExternalNo")
        Resume Next
SkipErrorHandler:
        ' Only numbers with more digits than m_MaxExtLength are rewritten, and strings that begin
        ' with "*" or "#" are passed through. Internal extensions and feature codes are returned
        ' exactly as given.
        If Len(DigitsOnly(sDest)) > m_MaxExtLength Then
            If Left(sDest, 1) <> "*" Then
                If Left(sDest, 1) <> "#" Then
                    If Len(m_InternationalAccess) > 0 Then
                        ' Puts the number into "+" form so that Areas.FixInternational sees one
                        ' format. With m_InternationalAccess "011", "01144…" becomes "+44…".
                        If Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
                            sDest = "+" & Mid(sDest, Len(m_InternationalAccess) + 1)
                        End If
                    End If
                    If Left(sDest, 1) = "+" Then
                        sDest = Areas.FixInternational(sDest)
                    End If
                    ' A "+" still left after FixInternational is turned back into the configured
                    ' international prefix, so the steps below only deal with digits.
                    If Left(sDest, 1) = "+" Then
                        sDest = m_InternationalAccess & Mid(sDest, 2)
                    End If
                    ' Cuts the string at the first "x" (case-insensitive) and then at the first
                    ' ",". The appended sentinel makes InStr return Len+1 when there is none, so
                    ' Left keeps the whole string. For "5551234x22", InStr gives 8 and Left keeps
                    ' "5551234x", and DigitsOnly then drops the "x".
                    sDest = Left(sDest, InStr(sDest & "x", "x", CompareMethod.Text))
                    sDest = Left(sDest, InStr(sDest & ",", ",", CompareMethod.Binary))
                    sDest = DigitsOnly(sDest)
                    ' A call into the device's own country becomes a national number. With
                    ' international "00", country "44" and standard "0", "00441234567890" becomes
                    ' "1234567890" and then "01234567890".
                    If Left(sDest, Len(m_InternationalAccess & m_CountryCode)) = m_InternationalAccess & m_CountryCode Then
                        sDest = Mid(sDest, Len(m_InternationalAccess & m_CountryCode) + 1)
                        If Left(sDest, Len(m_StdAccess)) <> m_StdAccess Then
                            sDest = m_StdAccess & sDest
                        End If
                    End If
                    ' sAccess records which prefix the number now starts with. If
                    ' m_InternationalAccess is empty, Left(sDest, 0) equals it, so sAccess becomes
                    ' "" and the country-specific branches below run.
                    Dim sAccess As String = m_StdAccess
                    If Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
                        sAccess = m_InternationalAccess
                    End If
                    If Len(sAccess) = 0 Then
                        ' The "x" country code setting strips any trunk prefix and puts "1" in
                        ' front of a bare 10-digit number.
                        If m_CountryCode = "x" Then
                            If Len(m_TrunkAccess) > 0 Then
                                If Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                                    sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                                End If
                            End If
                            If Len(sDest) = 10 Then
                                sDest = "1" & sDest
                            End If
                        ElseIf m_CountryCode = "1" Then
                            ' The trunk prefix is removed only when at least 10 digits follow it,
                            ' so a short number that happens to start with the prefix is left
                            ' alone.
                            If Len(m_TrunkAccess) > 0 Then
                                If Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                                    If Len(sDest) >= Len(m_TrunkAccess) + 10 Then
                                        sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                                    End If
                                End If
                            End If
                            ' A 10-digit number follows one of three rules. If m_LocalAreas is
                            ' "*", it is dialled as is. If m_LocalAreas is a list, only the listed
                            ' prefixes are treated as local. Otherwise the number's area code is
                            ' compared with the home and overlay codes.
                            If Len(sDest) = 10 Then
                                sAccess = ""
                                If m_LocalAreas = "*" Then
                                    'dial directly
                                ElseIf Len(m_LocalAreas) > 0 Then
                                    ' The first listed prefix that matches marks the call as local
                                    ' ("L"). When the dialing rule begins with "7", the three area
                                    ' digits are dropped. A number that matches no prefix gets a
                                    ' leading "1".
                                    For Each sArea As String In m_LocalAreas.Split(CChar(","))
                                        If Len(sArea) > 0 Then
                                            If Left(sDest, Len(sArea)) = sArea Then
                                                sAccess = "L"
                                                If Left(m_DialingRule, 1) = "7" Then
                                                    sDest = Mid(sDest, 4)
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If Len(sAccess) = 0 Then
                                        sDest = "1" & sDest
                                    End If
                                Else
                                    ' The first character of m_DialingRule applies to the home
                                    ' area code and the second to overlay codes. The overlay test
                                    ' is a substring search in m_OverlayCode. With area "212" and
                                    ' rule "7D", "2125551234" becomes "5551234", an overlay number
                                    ' is dialled as ten digits, and "3105551234" becomes
                                    ' "13105551234".
                                    If Left(sDest, 3) = m_AreaCode Then
                                        sAccess = Left(m_DialingRule, 1)
                                    ElseIf InStr(m_OverlayCode, Left(sDest, 3)) > 0 Then
                                        sAccess = Mid(m_DialingRule, 2, 1)
                                    End If
                                    If sAccess = "7" Then
                                        sDest = Mid(sDest, 4)
                                    ElseIf sAccess = "D" Then
                                        'dial as is
                                    Else
                                        sDest = "1" & sDest
                                    End If
                                End If
                            End If
                        ElseIf m_CountryCode = "7" Then
                            If Len(m_TrunkAccess) > 0 Then
                                If Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                                    sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                                End If
                            End If
                            ' For country code "7" the steps run in order: strip the trunk prefix,
                            ' reduce a leading "88" to "8", and drop the home area code. Whatever
                            ' is still longer than 7 digits gets an "8" in front.
                            If Left(sDest, 2) = "88" Then
                                sDest = Mid(sDest, 2)
                            End If
                            If Left(sDest, Len(m_AreaCode)) = m_AreaCode Then
                                sDest = Mid(sDest, Len(m_AreaCode) + 1)
                            End If
                            If Len(sDest) > 7 Then
                                sDest = "8" & sDest
                            End If
                        End If
                        ' Every number handled in the empty-sAccess branch gets the trunk prefix
                        ' here, whichever country branch it went through.
                        sDest = m_TrunkAccess & sDest
                    ElseIf m_TrunkAccess = Left(sAccess, Len(m_TrunkAccess)) And Len(m_TrunkAccess) > 0 Then
                        ' This branch is reached when the access prefix itself begins with the
                        ' trunk prefix. The trunk prefix is added unless the number already starts
                        ' with trunk plus international access, which keeps the prefix from
                        ' doubling.
                        If Left(sDest, Len(m_TrunkAccess & m_InternationalAccess)) <> (m_TrunkAccess & m_InternationalAccess) Then
                            sDest = m_TrunkAccess & sDest
                        End If
                    ElseIf Left(sDest, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                        ' When m_TrunkAccess is empty, Left(sDest, 0) equals it, so neither this
                        ' branch nor the next one changes the number.
                        sDest = m_TrunkAccess & sDest
                    ElseIf m_TrunkAccess = "0" And m_CountryCode = "39" Then
                        sDest = m_TrunkAccess & sDest
                    End If
                End If
            End If
        End If
        Return sDest
    End Function

    ''' <summary>
    ''' Dials a feature code as an ordinary call unless m_DevUc is set, in which case m_DevUc
    ''' handles it. On success the packet's CallId is the SDK session id.
    ''' </summary>
    Public Function Feature(sCode As String, sState As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Feature
        Dim sErr As String = ""
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        sErr = Err.Description
        DealError(sErr & " @ devSIP.Feature(" & sCode & ")")
        Resume Next
SkipErrorHandler:
        If m_DevUc IsNot Nothing Then
            Return m_DevUc.Feature(sCode, sState)
        End If
        ' All non-digits are dropped before dialling. A code made only of symbols therefore ends
        ' up empty and is rejected as NODESTINATION.
        sCode = DigitsOnly(sCode)
        If Len(sCode) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If
        ' A positive return is the new session id. If the call raises, Resume Next leaves iRes at
        ' 0, and the method reports FAILURE UNDERLYING.
        Dim iRes As Integer = m_sdkLib.call(sCode, False, False)
        If iRes > 0 Then
            Dim p As New UCClient.dbPacket
            p.Value("CallId") = iRes
            ' The new call is announced as DIALING at once, with the device's own display values
            ' on one side and the dialled code on the other.
            PostConnection(iRes, "DIALING", m_Display, m_DisplayName, sCode)
            Return New UCClient.dbResult("SUCCESS", p)
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING")
        End If
    End Function

    ''' <summary>
    ''' Agent login is possible only through m_DevUc. Without it the method returns
    ''' COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.AgentLogin
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ AgentLogin(" & sAgent & ")")
        Resume Next
SkipErrorHandler:
        If m_DevUc IsNot Nothing Then
            Return m_DevUc.AgentLogin(sAgent, sGroup, sPassword)
        End If
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' Always returns COMMANDNOTSUPPORTED and never hands off to m_DevUc, unlike AgentLogin and
    ''' AgentLogout.
    ''' </summary>
    Public Function AgentChangeState(sAgent As String, sState As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.AgentChangeState
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ AgentChangeState(" & sAgent & ")")
        Resume Next
SkipErrorHandler:
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function AgentLogout(sAgent As String, sGroup As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.AgentLogout
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ AgentLogout(" & sAgent & ")")
        Resume Next
SkipErrorHandler:
        If m_DevUc IsNot Nothing Then
            Return m_DevUc.AgentLogout(sAgent, sGroup)
        End If
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' A configured pickup code takes priority over m_DevUc: the code and the target number are
    ''' dialled as one string.
    ''' </summary>
    Public Function Pickup(sNumber As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Pickup
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ Pickup(" & sNumber & ")")
        Resume Next
SkipErrorHandler:
        If Len(m_PickupCode) > 0 Then
            Dim iRes As Integer = m_sdkLib.call(m_PickupCode & sNumber, True, False)
            If iRes > 0 Then
                Dim p As New UCClient.dbPacket
                p.Value("CallId") = iRes
                ' The pickup target is posted as RINGING, with the number as one party and the
                ' device's own display as the other.
                PostConnection(iRes, "RINGING", sNumber, "", m_Display, m_DisplayName)
                Return New UCClient.dbResult("SUCCESS", p)
            Else
                Return New UCClient.dbResult("FAILURE", "UNDERLYING")
            End If
        Else
            If m_DevUc IsNot Nothing Then
                Return m_DevUc.Pickup(sNumber)
            End If
            Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End If
    End Function

    ''' <summary>
    ''' Answers a ringing call. Any connected call is put on hold first, so that only one call is
    ''' active afterwards.
    ''' </summary>
    Public Function Answer(ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Answer
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ Answer")
        Resume Next
SkipErrorHandler:
        AddSipLog("Answer: " & ConnectionId)
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        Dim oCon As Connection
        Dim iRes As Integer
        ' An empty id asks GetConnection for a connection in the given state, here a connected
        ' call to put on hold.
        oCon = GetConnection("", "Connected")
        If oCon IsNot Nothing Then
            If Val(oCon.HostId) > 0 Then
                If iRes >= 0 Then
                    AddSipLog("Hold: " & oCon.Id)
                    iRes = m_sdkLib.hold(CInt(Val(oCon.HostId)))
                    ' An already-held call counts as success, so the HELD state is posted whether
                    ' the hold went through now or before.
                    If iRes = 0 Or iRes = PortSIP.PortSIP_Errors.ECoreCallAlreadyHold Then
                        PostConnection(oCon.HostId, "HELD")
                    End If
                End If
            End If
        End If
        oCon = GetConnection(ConnectionId, "Ringing")
        ' If the requested ringing connection is not found or has no usable host id, the method
        ' falls back to any ringing connection. NOENTITY is returned only when there is none.
        If oCon Is Nothing OrElse Val(oCon.HostId) <= 0 Then
            ConnectionId = ""
            AddSipLog("FindRinging: " & ConnectionId)
            oCon = GetConnection(ConnectionId, "Ringing")
            If oCon Is Nothing Then
                Return New UCClient.dbResult("FAILURE", "NOENTITY")
            End If
            AddSipLog("FoundRinging: " & ConnectionId)
        End If
        ' A nonzero SDK code is put into the failure detail as "Error n".
        iRes = m_sdkLib.answerCall(CInt(Val(oCon.HostId)), True)
        If iRes = 0 Then
            Return New UCClient.dbResult("SUCCESS")
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", "Error " & iRes)
        End If
    End Function

    ''' <summary>
    ''' Hangs up the connection that GetConnection returns for this id with the "Ringing" filter.
    ''' </summary>
    Public Function Hangup(ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Hangup
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ Hangup")
        Resume Next
SkipErrorHandler:
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        Dim oCon As Connection
        Dim iRes As Integer
        oCon = GetConnection(ConnectionId, "Ringing")
        If oCon Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        iRes = m_sdkLib.hangUp(CInt(Val(oCon.HostId)))
        If iRes = 0 Then
            ' CLEARED is posted as soon as the SDK returns 0.
            PostConnection(oCon.HostId, "CLEARED")
            Return New UCClient.dbResult("SUCCESS")
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", iRes.ToString)
        End If
    End Function

    ''' <summary>
    ''' Puts a connected call on hold. An already-held result counts as success, so calling Hold
    ''' twice succeeds both times.
    ''' </summary>
    Public Function Hold(ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Hold
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ Hold")
        Resume Next
SkipErrorHandler:
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        Dim oCon As Connection
        Dim iRes As Integer
        oCon = GetConnection(ConnectionId, "Connected")
        If oCon Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        iRes = m_sdkLib.hold(CInt(Val(oCon.HostId)))
        If iRes = 0 Or iRes = PortSIP.PortSIP_Errors.ECoreCallAlreadyHold Then
            PostConnection(oCon.HostId, "HELD")
            Return New UCClient.dbResult("SUCCESS")
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", iRes.ToString)
        End If
    End Function

    ''' <summary>
    ''' Resumes a held call, or one held for transfer. Any other connected call is held first, so
    ''' the two calls do not both end up active.
    ''' </summary>
    Public Function Unhold(ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Unhold
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ Unhold")
        Resume Next
SkipErrorHandler:
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        Dim oCon As Connection
        Dim iRes As Integer
        oCon = GetConnection("", "Connected")
        If oCon IsNot Nothing Then
            iRes = m_sdkLib.hold(oCon.HostId)
            If iRes = 0 Or iRes = PortSIP.PortSIP_Errors.ECoreCallAlreadyHold Then
                PostConnection(oCon.HostId, "HELD")
            End If
        End If
        ' The filter takes both Held and HeldXfer, so a call held by SetupTransfer can be resumed
        ' here too.
        oCon = GetConnection(ConnectionId, "Held,HeldXfer")
        If oCon Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        iRes = m_sdkLib.unHold(oCon.HostId)
        ' A call that was not on hold still ends up posted as CONNECTED, and the method returns
        ' SUCCESS.
        If iRes = 0 Or iRes = PortSIP.PortSIP_Errors.ECoreCallNotHold Then
            PostConnection(oCon.HostId, "CONNECTED")
            Return New UCClient.dbResult("SUCCESS")
        ElseIf iRes = PortSIP.PortSIP_Errors.ECoreCallIdNotFound Then
            ' When the SDK no longer knows the call id, the connection is posted as CLEARED and
            ' SUCCESS is returned, because the call is already gone.
            PostConnection(oCon.HostId, "CLEARED")
            Return New UCClient.dbResult("SUCCESS")
        End If
        Return New UCClient.dbResult("FAILURE", "UNDERLYING", iRes.ToString)
    End Function

    ''' <summary>
    ''' Transfers a call without consulting, in one of three modes. In double-blind mode, a consult
    ''' is set up and the original call is referred to the destination at once. In managed mode, a
    ''' consult is set up and TransferComplete runs later on a pool thread. Otherwise the call is
    ''' held and referred directly.
    ''' </summary>
    Public Function TransferBlind(ConnectionId As String, sDest As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferBlind
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ TransferBlind(" & sDest & ")")
        Resume Next
SkipErrorHandler:
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        If Len(sDest) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If
        Dim oCon As Connection
        Dim iRes As Integer
        If m_ManagedBlind Or m_DoubleBlind Then
            Dim oRes As UCClient.dbResult = SetupTransfer(ConnectionId, sDest)
            If oRes.Success Then
                oCon = GetConnection(ConnectionId)
                If oCon IsNot Nothing Then
                    ' In double-blind mode only the refer result decides the outcome, because it
                    ' overwrites the hold result in iRes.
                    If m_DoubleBlind Then
                        iRes = m_sdkLib.hold(CInt(Val(oCon.HostId)))
                        iRes = m_sdkLib.refer(CInt(Val(oCon.HostId)), sDest)
                    Else
                        ' Managed blind transfer: the consult call is already dialing. After a
                        ' delay, TransferComplete runs off this thread with the held call's
                        ' connection id and the new call's.
                        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf DelayedTransfer), New Object() {oCon.Id, GetConnectionFromHostId(oRes.Value("CallId")).Id})
                    End If
                Else
                    Return New UCClient.dbResult("FAILURE", "NOENTITY")
                End If
            Else
                Return oRes
            End If
        Else
            ' Plain blind transfer needs a connected call. The refer result alone decides SUCCESS
            ' or FAILURE.
            oCon = GetConnection(ConnectionId, "Connected")
            If oCon Is Nothing Then
                Return New UCClient.dbResult("FAILURE", "NOENTITY")
            End If
            iRes = m_sdkLib.hold(CInt(Val(oCon.HostId)))
            iRes = m_sdkLib.refer(CInt(Val(oCon.HostId)), sDest)
        End If
        ' In managed mode iRes is never set, so SUCCESS is returned as soon as the work item is
        ' queued, before the transfer completes.
        If iRes = 0 Then
            Return New UCClient.dbResult("SUCCESS")
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", iRes.ToString)
        End If
    End Function

    ''' <summary>
    ''' Runs on a thread pool thread queued by TransferBlind. Whatever TransferComplete returns is
    ''' discarded, so failures show up only through DealError.
    ''' </summary>
    Private Sub DelayedTransfer(state As Object)

        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ DelayedTransfer")
        Resume Next
SkipErrorHandler:
        ' The pause gives the consult call time to progress before TransferComplete inspects its
        ' state. state holds {held connection id, consult connection id}, and & "" turns Nothing
        ' into "".
        Thread.Sleep(1000)
        TransferComplete(state(0) & "", state(1) & "")

    End Sub

    ''' <summary>
    ''' Sends a ringing call on to another number before it is answered.
    ''' </summary>
    Public Function Deflect(ConnectionId As String, Number As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Deflect
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ Deflect(" & Number & ")")
        Resume Next
SkipErrorHandler:
        ' When m_DevUc is set and the device cannot deflect itself, m_DevUc is asked to deflect
        ' with "*" as the connection id, and the given id is ignored. Because this check uses And,
        ' both sides are always evaluated.
        If m_DevUc IsNot Nothing And m_CanDeflect = False Then
            Return m_DevUc.Deflect("*", Number)
        End If
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        If Len(Number) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If
        Dim oCon As Connection
        Dim iRes As Integer
        oCon = GetConnection(ConnectionId, "Ringing")
        If oCon Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        ' The SDK session id is read from HostId with Val, so a non-numeric HostId becomes 0.
        iRes = m_sdkLib.forwardCall(CInt(Val(oCon.HostId)), Number)
        If iRes = 0 Then
            ' The connection is posted as CLEARED as soon as forwarding succeeds, because the call
            ' has left this device.
            PostConnection(oCon.HostId, "CLEARED")
            Return New UCClient.dbResult("SUCCESS")
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", iRes.ToString)
        End If
    End Function

    ''' <summary>
    ''' Starts a consult transfer: puts the connected call on hold as HELDXFER and dials the
    ''' destination with MakeCall. MakeCall's result, including the consult call's CallId, is
    ''' returned as is.
    ''' </summary>
    Public Function SetupTransfer(ConnectionId As String, sDest As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.SetupTransfer
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ SetupTransfer(" & sDest & ")")
        Resume Next
SkipErrorHandler:
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        If Len(sDest) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If
        Dim oCon As Connection, iRes As Integer
        oCon = GetConnection(ConnectionId, "Connected")
        If oCon Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        ' The held call's host id is saved before the hold is attempted. TransferCancel relies on
        ' it when the call can no longer be found by state.
        m_TransferHeldId = oCon.HostId
        iRes = m_sdkLib.hold(oCon.HostId)
        If iRes = 0 Or iRes = PortSIP.PortSIP_Errors.ECoreCallAlreadyHold Then
            ' HELDXFER, not HELD, marks the call as one side of a transfer. TransferComplete and
            ' TransferCancel search for it with "Held,HeldXfer". MakeCall runs whatever the hold
            ' returned.
            PostConnection(oCon.HostId, "HELDXFER")
        End If
        Return MakeCall(sDest)
    End Function

    ''' <summary>
    ''' Runs the same path as SetupTransfer, so the original call is also marked HELDXFER and the
    ''' second party is dialled the same way.
    ''' </summary>
    Public Function SetupConference(ConnectionId As String, sDest As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.SetupConference
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ SetupConference(" & sDest & ")")
        Resume Next
SkipErrorHandler:
        Return SetupTransfer(ConnectionId, sDest)
    End Function

    ''' <summary>
    ''' Ends a consult transfer and resumes the original call. It always returns Nothing.
    ''' </summary>
    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferCancel
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ TransferCancel")
        Resume Next
SkipErrorHandler:
        Dim oCon As Connection
        If Len(ConsultId) > 0 Then
            ' If the consult id equals the held id, the method hangs up any other connected,
            ' dialing or ringback call. It never hangs up the held call itself.
            If ConsultId = ConnectionId Then
                ConsultId = ""
                oCon = GetConnection(ConsultId, "Connected,Dialing,Ringback")
                If oCon IsNot Nothing AndAlso oCon.Id <> ConnectionId Then
                    Hangup(oCon.Id)
                End If
            Else
                Hangup(ConsultId)
            End If
        Else
            ' With no consult id, the consult left behind by a deferred TransferComplete is hung
            ' up directly through the SDK. TransferComplete has already posted it as CLEARED, so
            ' no state is posted here. The stored id is then reset.
            If Len(m_TransferConsultId) > 0 Then
                m_sdkLib.hangUp(CInt(Val(m_TransferConsultId)))
                m_TransferConsultId = ""
            End If
        End If
        ' The held call is looked up by state first. If that fails, the method falls back to the
        ' host id saved by SetupTransfer, then resumes the call through Unhold.
        oCon = GetConnection(ConnectionId, "Held,HeldXfer")
        If oCon Is Nothing Then
            oCon = GetConnectionFromHostId(m_TransferHeldId)
        End If
        If oCon IsNot Nothing Then
            Unhold(oCon.Id)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Joins the held call to the consult call. The SDK method used depends on the consult call's
    ''' current state.
    ''' </summary>
    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferComplete
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ TransferComplete")
        Resume Next
SkipErrorHandler:
        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        If Len(ConsultId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If
        Dim oHeld As Connection, oConsult As Connection
        Dim iRes As Integer
        oHeld = GetConnection(ConnectionId, "Held,HeldXfer")
        If oHeld Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        ' Both ids are required, and both connections must be in the listed states, or NOENTITY is
        ' returned.
        oConsult = GetConnection(ConsultId, "Connected,Dialing,Ringback")
        If oConsult Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If
        ' The number to refer to is taken from the consult connection's called contact and may be
        ' empty.
        Dim sNum As String = oConsult.Value("Call\CalledContact\Tel", Nothing)
        Select Case oConsult.Value("State")
            Case "CONNECTED"
                ' A connected consult gets an attended refer, which ties the held call and the
                ' consult call together.
                iRes = m_sdkLib.attendedRefer(CInt(Val(oHeld.HostId)), CInt(Val(oConsult.HostId)), sNum)
            Case "DIALING", "RINGBACK"
                ' While the consult is still dialing, double-blind mode hangs it up and refers the
                ' held call straight to the number. This path needs a non-empty number.
                If m_DoubleBlind AndAlso Len(sNum) > 0 Then
                    Hangup(oConsult.Id)
                    iRes = m_sdkLib.refer(CInt(Val(oHeld.HostId)), sNum)
                Else
                    ' Otherwise no SDK call is made. The destination and consult host id are
                    ' stored, the consult is posted CLEARED and the held call TRANSFERING. iRes
                    ' stays 0, so SUCCESS is returned.
                    m_TransferDest = sNum
                    m_TransferConsultId = oConsult.HostId
                    PostConnection(oConsult.HostId, "CLEARED")
                    PostConnection(oHeld.HostId, "TRANSFERING")
                End If
            Case Else
                iRes = m_sdkLib.attendedRefer(CInt(Val(oHeld.HostId)), CInt(Val(oConsult.HostId)), sNum)
        End Select
        ' For the attended and blind refers, the SDK code decides the outcome. In the deferred
        ' case SUCCESS is returned because no SDK call was made.
        If iRes = 0 Then
            Return New UCClient.dbResult("SUCCESS")
        Else
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", iRes.ToString)
        End If
    End Function

#Region "Props"

#End Region

End Class
