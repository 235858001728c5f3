' Shows a modal checklist in which the user picks and orders devices of one kind (microphone,
' headset, ringer or camera), starting from a semicolon-separated list of saved names.
' SelectDevices records the kind in m_Type, adds the saved names as checked items and then calls
' ShowDialog. ShowDialog raises Load, which starts a short-lived PortSIP instance only to list the
' devices of that kind, appends the ones not already shown unchecked, and shuts the instance down.
' The up and down buttons move the selected item while keeping its check state, and the selection
' handler enables them by position. OK returns the checked names in on-screen order, Cancel
' returns Nothing, and every handler sends errors to DealError and resumes at the next statement.
Option Strict Off
Option Explicit On

Imports System.Text
Imports devSip.PortSIP


''' <summary>
''' Implements SIPCallbackEvents only through the empty handlers in the last region; none of them
''' reads or changes the form.
''' </summary>
Friend Class frmSelectDevice
    Implements SIPCallbackEvents

    ''' <summary>
    ''' Upper-cased kind from SelectDevices; Load compares it with "MICROPHONE", "SPEAKER", "RINGER"
    ''' and "CAMERA", so any other value leaves just the saved entries in the list.
    ''' </summary>
    Dim m_Type As String

    ''' <summary>
    ''' Returns the checked names joined by "; " in list order, an empty string when nothing is
    ''' checked, or Nothing on Cancel. Example: sDevice " A ; ;B" adds "A" and "B" checked; if the
    ''' user unchecks A and leaves the order, the result is "B".
    ''' </summary>
    Public Function SelectDevices(ByVal sType As String, ByVal sDevice As String) As String

        On Error GoTo Err

        ' UCase lets a caller pass the kind in any case, e.g. "Camera" or "camera".
        m_Type = UCase(sType)

        'Translate the component
        If Not gTranslate Is Nothing Then
            gTranslate.TranslateComponent(Me)

            ' The title is set only inside this block, so without gTranslate the form keeps its
            ' designer caption.
            Select Case m_Type
                Case "MICROPHONE" : Me.Text = QT("Microphone", False, "", "")
                Case "SPEAKER" : Me.Text = QT("Headset", False, "", "")
                Case "RINGER" : Me.Text = QT("Ringer", False, "", "")
                Case "CAMERA" : Me.Text = QT("Camera", False, "", "")
            End Select

            Me.RightToLeft = gTranslate.RightToLeft
            ' Layout is mirrored whenever RightToLeft holds any value other than zero.
            Me.RightToLeftLayout = (gTranslate.RightToLeft <> 0)
        End If

        ' Splits on ";" alone; Trim removes the space that the "; " joins below add, so a string
        ' returned earlier can be passed back in unchanged. Empty pieces, e.g. from "A;;B" or a
        ' trailing ";", are skipped.
        Dim sDevs() As String = sDevice.Split(CChar(";"))
        For Each sDev As String In sDevs
            If Len(Trim(sDev)) = 0 Then
                Continue For
            End If
            ' Items.Add returns the new item's index, which is used at once to check that item.
            lstDevices.SetItemChecked(lstDevices.Items.Add(Trim(sDev)), True)
        Next

        ' Blocks until OK, Cancel or the window's close box ends the dialog; closing a modal form
        ' from its close box also leaves DialogResult as Cancel.
        Me.ShowDialog()

        If Me.DialogResult = Windows.Forms.DialogResult.Cancel Then Return Nothing

        sDevice = ""
        For i As Integer = 0 To lstDevices.Items.Count - 1
            ' Each checked item is prefixed with "; ", so checked "B" then "A" builds "; B; A".
            If lstDevices.GetItemChecked(i) Then sDevice &= "; " & lstDevices.Items(i)
        Next

        ' Mid from position 3 drops the leading "; ", turning "; B; A" into "B; A"; with nothing
        ' checked sDevice is "" and Mid returns "".
        Return Mid(sDevice, 3)
Err:
        ' Resume Next continues at the statement after the failing one, so an error in one step
        ' does not stop the rest of the method from running.
        DealError(Err.Description & " @ devSIP.frmConfig.SelectDevices") : Resume Next
    End Function

    ''' <summary>
    ''' Runs inside ShowDialog, after SelectDevices has set m_Type and added the saved entries. If
    ''' the form is shown any other way, m_Type matches no branch and no devices are listed.
    ''' </summary>
    Private Sub frmSelectDevice_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo Err

        ' The instance lives only for this method and is torn down at its end.
        Dim phone As New PortSIP.PortSIPLib(1, 1, Nothing)

        ' When the handlers cannot be created, the method leaves before initialize and before
        ' teardown, and only the saved entries remain listed.
        If Not phone.createCallbackHandlers() Then Exit Sub
        ' Binds UDP on all local addresses at a port from Int(Rnd() * 100) + 6000; Rnd returns at
        ' least 0 and less than 1, so the port is 6000 to 6099. Logging is off and the temp folder
        ' is passed as the working directory.
        phone.initialize(TRANSPORT_TYPE.TRANSPORT_UDP, "0.0.0.0", Int(Rnd() * 100) + 6000, PORTSIP_LOG_LEVEL.PORTSIP_LOG_NONE, My.Computer.FileSystem.SpecialDirectories.Temp, 4, "SIP Softphone " & GetVersionFull(), 0, 0, "", "", False)

        Dim Audio As StringBuilder
        Dim Video As StringBuilder
        Dim Name As String
        Dim n As Integer

        If m_Type = "MICROPHONE" Then
            ' Devices are indexed 0 to n - 1; a count of zero or less skips the loop.
            n = phone.getNumOfRecordingDevices()
            For i As Integer = 0 To n - 1
                Audio = New StringBuilder(256)
                ' A nonzero return from the name call drops that index and moves on to the next
                ' one.
                If phone.getRecordingDeviceName(i, Audio, 256) <> 0 Then Continue For
                Name = NiceDevice(Audio.ToString)
                ' A device is skipped when its cleaned name is a listed entry, ignoring case. The
                ' saved entries were already added checked before ShowDialog raised Load, so this
                ' keeps them from showing twice and keeps the chosen devices at the top.
                If lstDevices.FindStringExact(Name) >= 0 Then Continue For
                lstDevices.Items.Add(Name)
            Next
        End If

        ' Headset and ringer both draw on the playout devices, so both dialogs list the same
        ' names.
        If m_Type = "SPEAKER" Or m_Type = "RINGER" Then
            n = phone.getNumOfPlayoutDevices()
            For i As Integer = 0 To n - 1
                Audio = New StringBuilder(256)
                If phone.getPlayoutDeviceName(i, Audio, 256) <> 0 Then Continue For
                Name = NiceDevice(Audio.ToString)
                If lstDevices.FindStringExact(Name) >= 0 Then Continue For
                lstDevices.Items.Add(Name)
            Next
        End If

        If m_Type = "CAMERA" Then
            n = phone.getNumOfVideoCaptureDevices()
            For i As Integer = 0 To n - 1
                Video = New StringBuilder(256)
                Audio = New StringBuilder(256)
                ' The call fills two 256-character buffers, and the listed name is taken from the
                ' second one, Audio.
                If phone.getVideoCaptureDeviceName(i, Video, 256, Audio, 256) <> 0 Then Continue For
                Name = NiceDevice(Audio.ToString)
                If lstDevices.FindStringExact(Name) >= 0 Then Continue For
                lstDevices.Items.Add(Name)
            Next
        End If

        ' Teardown reverses setup: uninitialize first, then release the handlers. Because errors
        ' resume at the next statement, a failure during the listing still reaches these calls.
        phone.unInitialize()
        phone.releaseCallbackHandlers()

        Exit Sub
Err:
        DealError(Err.Description & " @ devSIP.frmConfig.Form_Load") : Resume Next
    End Sub

    ''' <summary>
    ''' Strips "40- " down to "1- " wherever they occur, so "2- Headset" and "12- Headset" become
    ''' "Headset". Saved names are compared against this output, so any change here stops earlier
    ''' choices from matching the enumerated devices.
    ''' </summary>
    Private Function NiceDevice(ByVal sName As String) As String
        On Error Resume Next

        ' Counting down matters: "12- Headset" loses "12- " at i = 12, before i = 2 is tried.
        ' Counting up, i = 2 would remove the "2- " inside "12- " first and leave "1Headset".
        For i As Integer = 40 To 1 Step -1
            ' InStr returns 0 when the text is absent, and Replace removes every occurrence, so a
            ' name with the same prefix twice loses both.
            If InStr(sName, i & "- ") > 0 Then
                sName = Replace(sName, i & "- ", "")
            End If
        Next

        Return sName
    End Function

    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo Err

        ' ShowDialog returns once the form closes, and SelectDevices then reads this OK result to
        ' collect the checked items.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

        Exit Sub
Err:
        DealError(Err.Description & " @ devSIP.frmConfig.OK_Click") : Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo Err

        ' Cancel makes SelectDevices return Nothing, so the caller can tell an abandoned choice
        ' from an empty one.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

        Exit Sub
Err:
        DealError(Err.Description & " @ devSIP.frmConfig.Cancel_Click") : Resume Next
    End Sub

    ''' <summary>
    ''' Moves the selected item one place up and keeps its check state; the selection handler
    ''' disables the button on the first item, where index - 1 would be -1.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUp.Click
        Dim nIndex As Integer
        Dim nChk As Integer

        On Error GoTo Err

        With lstDevices
            nIndex = .SelectedIndex
            ' CInt(True) is -1 and CInt(False) is 0; Math.Abs below turns these into 1 and 0, the
            ' CheckState values Checked and Unchecked.
            nChk = CInt(.GetItemChecked(nIndex))
            Dim sVal As String = .SelectedItem
            ' Example: with A, B, C and B selected at 1, removing gives A, C, and inserting at 0
            ' gives B, A, C.
            .Items.Remove(.SelectedItem)
            nIndex = nIndex - 1
            .Items.Insert(nIndex, sVal)
            ' With Option Strict Off, the Integer from Math.Abs is accepted as a CheckState
            ' without a cast.
            .SetItemCheckState(nIndex, Math.Abs(nChk))
            ' Selecting the moved item raises SelectedIndexChanged, which resets both buttons for
            ' the new position.
            .SelectedIndex = nIndex
        End With

        Exit Sub
Err:
        DealError(Err.Description & "  @  frmSelectDevice.btnUp_Click") : Resume Next
    End Sub

    ''' <summary>
    ''' Moves the selected item one place down and keeps its check state; the selection handler
    ''' disables the button on the last item.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDown.Click
        Dim nIndex As Integer
        Dim nChk As Integer

        On Error GoTo Err

        With lstDevices
            nIndex = .SelectedIndex
            nChk = CInt(.GetItemChecked(nIndex))
            Dim sVal As String = .SelectedItem
            ' The index is raised before removal but used after it: with A, B, C and B at 1,
            ' removing gives A, C, and inserting at 2 gives A, C, B.
            nIndex = nIndex + 1
            .Items.Remove(.SelectedItem)
            .Items.Insert(nIndex, sVal)
            .SetItemCheckState(nIndex, Math.Abs(nChk))
            .SelectedIndex = nIndex
        End With

        Exit Sub
Err:
        DealError(Err.Description & "  @  frmSelectDevice.btnDown_Click") : Resume Next
    End Sub

    Private Sub lstDevices_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstDevices.SelectedIndexChanged
        On Error GoTo Err

        ' With three items, index 0 disables Up, index 2 disables Down, and index 1 enables both.
        btnUp.Enabled = lstDevices.SelectedIndex > 0
        btnDown.Enabled = lstDevices.SelectedIndex < lstDevices.Items.Count - 1

        Exit Sub
Err:
        DealError(Err.Description & "  @  frmConfig.lstDevices_SelectedIndexChanged") : Resume Next
    End Sub

#Region "Required but not needed"
    ''' <summary>
    ''' Each handler in this region has an empty body, so it returns 0, the Integer default, and
    ''' changes no state of the form.
    ''' </summary>
    Function onACTVTransferFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer) As Integer Implements SIPCallbackEvents.onACTVTransferFailure

    End Function

    Function onACTVTransferSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onACTVTransferSuccess

    End Function

    ''' <summary>
    ''' This handler and the other raw-media and RTP handlers take callbackObject as IntPtr, while
    ''' the signalling handlers take an Integer.
    ''' </summary>
    Function onAudioRawCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal callbackType As Integer, ByVal data() As Byte, ByVal dataLength As Integer, ByVal samplingFreqHz As Integer) As Integer Implements SIPCallbackEvents.onAudioRawCallback

    End Function

    Function onInviteAnswered(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal callerDisplayName As String, ByVal caller As String, ByVal calleeDisplayName As String, ByVal callee As String, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onInviteAnswered

    End Function

    Function onInviteBeginingForward(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal forwardTo As String) As Integer Implements SIPCallbackEvents.onInviteBeginingForward

    End Function

    Function onInviteClosed(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onInviteClosed

    End Function

    Function onInviteConnected(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onInviteConnected

    End Function

    Function onInviteFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onInviteFailure

    End Function

    Function onInviteIncoming(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal callerDisplayName As String, ByVal caller As String, ByVal calleeDisplayName As String, ByVal callee As String, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onInviteIncoming

    End Function

    Function onInviteRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onInviteRinging

    End Function

    Function onInviteSessionProgress(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsEarlyMedia As Boolean, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onInviteSessionProgress

    End Function

    Function onInviteTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onInviteTrying

    End Function

    Function onInviteUpdated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onInviteUpdated

    End Function

    Function onPlayAudioFileFinished(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal fileName As String) As Integer Implements SIPCallbackEvents.onPlayAudioFileFinished

    End Function

    Function onPlayVideoFileFinished(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onPlayVideoFileFinished

    End Function

    Function onPresenceOffline(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String) As Integer Implements SIPCallbackEvents.onPresenceOffline

    End Function

    Function onPresenceOnline(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal stateText As String) As Integer Implements SIPCallbackEvents.onPresenceOnline

    End Function

    Function onPresenceRecvSubscribe(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal subject As String) As Integer Implements SIPCallbackEvents.onPresenceRecvSubscribe

    End Function

    ''' <summary>
    ''' Gets the RTP packet as a byte array plus packetSize; like the rest of the region, it ignores
    ''' both.
    ''' </summary>
    Function onReceivedRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer Implements SIPCallbackEvents.onReceivedRtpPacket

    End Function

    Function onReceivedSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As StringBuilder) As Integer Implements SIPCallbackEvents.onReceivedSignaling

    End Function

    Function onRecvDtmfTone(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal tone As Integer) As Integer Implements SIPCallbackEvents.onRecvDtmfTone

    End Function

    Function onRecvInfo(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal infoMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onRecvInfo

    End Function

    Function onRecvMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal mimeType As String, ByVal subMimeType As String, ByVal messageData() As Byte, ByVal messageDataLength As Integer) As Integer Implements SIPCallbackEvents.onRecvMessage

    End Function

    Function onRecvOptions(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal optionsMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onRecvOptions

    End Function

    Function onRecvOutOfDialogMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal mimeType As String, ByVal subMimeType As String, ByVal messageData() As Byte, ByVal messageDataLength As Integer) As Integer Implements SIPCallbackEvents.onRecvOutOfDialogMessage

    End Function

    Function onReferAccepted(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onReferAccepted

    End Function

    Function onReferRejected(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal reason As String, ByVal code As Integer) As Integer Implements SIPCallbackEvents.onReferRejected

    End Function

    Function onRegisterFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onRegisterFailure

    End Function

    Function onRegisterSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer, ByVal sipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onRegisterSuccess

    End Function

    Function onRemoteHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onRemoteHold

    End Function

    Function onRemoteUnHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean) As Integer Implements SIPCallbackEvents.onRemoteUnHold

    End Function

    Function onSendingRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer Implements SIPCallbackEvents.onSendingRtpPacket

    End Function

    Function onSendingSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As StringBuilder) As Integer Implements SIPCallbackEvents.onSendingSignaling

    End Function

    Function onSendMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer, ByVal reason As String, ByVal code As Integer) As Integer Implements SIPCallbackEvents.onSendMessageFailure

    End Function

    Function onSendMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer) As Integer Implements SIPCallbackEvents.onSendMessageSuccess

    End Function

    Function onSendOutOfDialogMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal reason As String, ByVal code As Integer) As Integer Implements SIPCallbackEvents.onSendOutOfDialogMessageFailure

    End Function

    Function onSendOutOfDialogMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String) As Integer Implements SIPCallbackEvents.onSendOutOfDialogMessageSuccess

    End Function

    Function onTransferRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onTransferRinging

    End Function

    Function onTransferTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements SIPCallbackEvents.onTransferTrying

    End Function

    Function onVideoRawCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal callbackType As Integer, ByVal width As Integer, ByVal height As Integer, ByVal data() As Byte, ByVal dataLength As Integer) As Integer Implements SIPCallbackEvents.onVideoRawCallback

    End Function

    Function onWaitingFaxMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer Implements SIPCallbackEvents.onWaitingFaxMessage

    End Function

    Function onWaitingVoiceMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer Implements SIPCallbackEvents.onWaitingVoiceMessage

    End Function

    Function onVideoDecoderCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal width As Integer, ByVal height As Integer, ByVal framerate As Integer, ByVal bitrate As Integer) As Integer Implements SIPCallbackEvents.onVideoDecoderCallback

    End Function

    Function onDialogStateUpdated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal BLFMonitoredUri As String, ByVal BLFDialogState As String, ByVal BLFDialogId As String, ByVal BLFDialogDirection As String) As Integer Implements SIPCallbackEvents.onDialogStateUpdated

    End Function

    Function onRecvNotifyOfSubscription(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal notifyMsg As StringBuilder, ByVal contentData As Byte(), ByVal contentLenght As Integer) As Integer Implements SIPCallbackEvents.onRecvNotifyOfSubscription

    End Function

    Function onSubscriptionFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer, ByVal statusCode As Integer) As Integer Implements SIPCallbackEvents.onSubscriptionFailure

    End Function

    Function onSubscriptionTerminated(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal subscribeId As Integer) As Integer Implements SIPCallbackEvents.onSubscriptionTerminated

    End Function

    ''' <summary>
    ''' The last interface member; any member later added to SIPCallbackEvents needs a matching
    ''' handler here for the class to compile.
    ''' </summary>
    Function onReceivedRefer(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal referId As Integer, ByVal [to] As String, ByVal from As String, ByVal referSipMessage As StringBuilder) As Integer Implements SIPCallbackEvents.onReceivedRefer

    End Function

#End Region
End Class
