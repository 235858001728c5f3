' Helper members of the Device class for call state, command parsing, text formatting and the
' local call-history store. SetActiveConnection scans the shared Connections list under its
' SyncRoot lock and caches the ringing, held, connected and active ids. ConnectionCommand parses a
' command string and dispatches it to the call-control methods. FirstLoad opens or creates the
' Access file in m_ContactCache and loads contacts, and FirstWriteCall does nothing until
' m_ContactCache is set. Every routine sends runtime errors to DealError with the member name
' appended, then resumes at the statement after the failing one.
Imports System.IO
Imports UCClient
Imports UCClient.Interfaces
Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceVideo
    Implements PortSIP.SIPCallbackEvents

    ''' <summary>
    ''' Picks the active connection by priority: ringing first, then connected, then the first
    ''' connection in any other state, then held. For example, with [HELD a, CONNECTED b, RINGING c]
    ''' the active id is c, held is a and connected is b.
    ''' </summary>
    Private Sub SetActiveConnection()
        On Error GoTo DoneError
        Dim IdHeld As String = ""
        Dim IdRinging As String = ""
        Dim IdFallback As String = ""
        Dim IdConnected As String = ""
        ' The lock keeps the list from changing during the scan. The last CONNECTED and the last
        ' RINGING entry win. A HELDXFER entry always overwrites the held id, while HELD only fills
        ' it when it is still empty. So a transfer-held call beats a plain held one in any order.
        SyncLock Connections.SyncRoot
            For Each con As Connection In Connections
                If con Is Nothing Then Continue For
                Select Case con.State
                    Case "CONNECTED" : IdConnected = con.Id : Continue For
                    Case "RINGING" : IdRinging = con.Id : Continue For
                    Case "HELDXFER" : IdHeld = con.Id : Continue For
                    Case "HELD" : If Len(IdHeld) = 0 Then IdHeld = con.Id : Continue For
                    Case Else : If Len(IdFallback) = 0 Then IdFallback = con.Id : Continue For
                End Select
            Next
        End SyncLock
        ' Ringing is assigned after connected so it overrides both connected and the fallback.
        If Len(IdConnected) > 0 Then IdFallback = IdConnected
        If Len(IdRinging) > 0 Then IdFallback = IdRinging
        m_RingingConnectionId = IdRinging
        m_HeldConnectionId = IdHeld
        m_ConnectedConnectionId = IdConnected
        m_ActiveConnectionId = IdFallback
        ' Held is used only when no ringing, connected or other-state connection was found.
        If Len(m_ActiveConnectionId) = 0 Then
            m_ActiveConnectionId = m_HeldConnectionId
        End If
        Exit Sub

DoneError:
        Call DealError(Err.Description & "  @  Device.SetActiveConnection")
        Resume Next
    End Sub
    Protected Sub AppendLog(ByVal sText As String, Optional ByVal sName As String = "")
        On Error GoTo DoneError
        Dim dc As New UCClient.dbPacket("Row")
        ' The "f" pattern gives tenths of a second, for example 14:03:27.4.
        dc.Value("Time", Nothing) = Format(Now(), "HH:mm:ss.f")
        dc.Value("Data", Nothing) = sText
        dc.Value("Device", Nothing) = sName
        Call DiagnosticsOutput("Log: " & sText, "", "", "")
        Call m_Log.Append(dc)
        Exit Sub

DoneError:
        Call DealError(Err.Description & "  @  Device.AppendLog")
        Resume Next
    End Sub
    ''' <summary>
    ''' Keeps digits, * and #. With AllowSpace, separators and single spaces are also kept, so "+49
    ''' (0) 123" stays "+49 (0) 123". Without it the result is "490123".
    ''' </summary>
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        On Error GoTo DoneError
        Dim val As String = ""
        While Len(Txt) <> 0
            If InStr("0123456789*#", Left(Txt, 1)) <> 0 Then val = val & Left(Txt, 1)

            ' One of . ( ) + ; is kept only when the next non-blank character within the following
            ' ten is a digit. The appended "x" makes Left return a non-digit when nothing follows,
            ' so a trailing separator is dropped.
            If AllowSpace And InStr(".()+;", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then
                val = val & Left(Txt, 1)
            End If
            ' Prefixing a space makes an empty result look space-terminated, so leading spaces and
            ' runs of spaces are never added.
            If AllowSpace And Left(Txt, 1) = " " And Right(" " & val, 1) <> " " Then val = val & " "
            Txt = Mid(Txt, 2)
        End While
        Return val

DoneError:
        Call DealError(Err.Description & "  @  Device.DigitsOnly")
        Resume Next
    End Function
    Public Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        On Error GoTo DoneError
        ' When m_DevUc is set, the history comes from it instead of the local database, unless
        ' Branding2 PbxCallHistory asks FirstGetCalls to fetch it through Feature("CallHistory").
        If m_DevUc IsNot Nothing AndAlso Not (m_Branding2 IsNot Nothing AndAlso IsTrue(m_Branding2.GetInteger("PbxCallHistory", 0))) Then Return m_DevUc.GetCalls(Filter, iMaxRows, iPageNo)
        Return FirstGetCalls(Filter, iMaxRows, iPageNo)

DoneError:
        Call DealError(Err.Description & "  @  GetCalls")
        Resume Next
    End Function
    Public Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId
        On Error GoTo DoneError
        Dim sUri As String
        Dim con As Connection
        ' An empty state returns empty at once. Otherwise GetConnection does the lookup with an
        ' empty URI, and no match also gives an empty string.
        If Len(sState) = 0 Then Return ""
        sUri = ""
        con = GetConnection(sUri, sState)
        If con Is Nothing Then Return ""
        Return con.Id

DoneError:
        Call DealError(Err.Description & "  @  GetConnectionId")
        Resume Next
    End Function
    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        On Error GoTo DoneError
        ' Without a translator, <1> and <2> are filled from sP1 and sP2, and "Location:" is
        ' removed. For example, "Call <1>" with sP1 "200" gives "Call 200".
        If m_Translate Is Nothing Then
            Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        Else
            Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
        End If

DoneError:
        Call DealError(Err.Description & "  @  basDevice.QT")
        Resume Next
    End Function
    ''' <summary>
    ''' sConsultId only gates the call: empty returns Nothing. Otherwise a HeldXfer connection is
    ''' preferred over a Held one, and an empty string means neither exists.
    ''' </summary>
    Public Function GetHeldConnectionId(ByVal sConsultId As String) As String
        On Error GoTo DoneError
        Dim sUri As String
        Dim con As Connection
        If Len(sConsultId) = 0 Then Return Nothing

        sUri = ""
        con = GetConnection(sUri, "HeldXfer")
        If con Is Nothing Then
            con = GetConnection("", "Held")
        End If

        If con Is Nothing Then
            Return ""
        Else
            Return con.Id
        End If

DoneError:
        Call DealError(Err.Description & "  @  devNfon.GetHeldConnectionId")
        Resume Next
    End Function
    ''' <summary>
    ''' Only an empty command fails. Every other command returns PENDING, whether or not it matched
    ''' a case.
    ''' </summary>
    Public Function ConnectionCommand(ByVal sCommand As String, ByVal sDestination As String) As dbResult Implements IDeviceTelephony.ConnectionCommand
        On Error GoTo DoneError
        Dim sFrom As String
        Dim sTo As String
        If Len(sCommand) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        ' Worked trace for "Complete(ConnectionId=5,HeldConnectionId=3)". "ConnectionId=" is found
        ' at 10, and 10+13 gives sFrom "5,HeldConnectionId=3)". The bracket trim gives
        ' "5,HeldConnectionId=3", sCommand becomes "Complete", sTo becomes "3" and sFrom becomes
        ' "5". Appending the search text before each InStr means a missing part yields an empty
        ' string rather than an error.
        sFrom = Mid(sCommand, InStr(sCommand & "ConnectionId=", "ConnectionId=", vbTextCompare) + 13)
        sFrom = Left(sFrom, InStr(sFrom & ")", ")") - 1)
        sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)
        sTo = Mid(sFrom, InStr(sFrom & "HeldConnectionId=", "HeldConnectionId=", vbTextCompare) + 17)
        sFrom = Left(sFrom, InStr(sFrom & ",", ",") - 1)

        Select Case UCase(sCommand)
            Case "MAKECALL" : MakeCall(Trim(sDestination), "")
            Case "CONSULT" : SetupTransfer(sFrom, Trim(sDestination))
            Case "DEFLECT" : Deflect(sFrom, Trim(sDestination))
            Case "TRANSFER" : TransferBlind(sFrom, Trim(sDestination))
            Case "PICKUP" : Pickup(Trim(sDestination))
            Case "ANSWER" : Answer(sFrom)
            Case "HANGUP" : Call Hangup(sFrom)
            Case "HOLD" : Hold(sFrom)
            Case "UNHOLD" : Unhold(sFrom)
            ' COMPLETE and CANCEL pass the held id first and the connection id second.
            Case "COMPLETE" : TransferComplete(sTo, sFrom)
            Case "CANCEL" : TransferCancel(sTo, sFrom)
        End Select
        Return New dbResult("PENDING")
DoneError:
        Call DealError(Err.Description & "  @  basDevice.ConnectionCommand")
        Resume Next
    End Function
    Friend Function ApplicationName() As String
        On Error GoTo DoneError
        Dim txt As String
        txt = Common.gAppDisplayName
        ' A branding ApplicationDisplayName overrides the global display name. The global name is
        ' kept when branding is absent.
        If m_Branding2 IsNot Nothing Then txt = m_Branding2.GetText("ApplicationDisplayName", txt)
        Return txt
DoneError:
        Call DealError(Err.Description & " @ Device.ApplicationName")
        Resume Next
    End Function

    Private Function GetDisplayName(ByVal Contact As dbPacket) As String
        On Error GoTo DoneError
        Dim sName As String
        Dim sCompany As String

        ' The name falls back from ContactName to Contact to Name, and the company from
        ' CompanyName to Company. Both present gives "Sales, Head Office"; otherwise whichever one
        ' is non-empty is returned.
        sName = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name", Nothing)))
        sCompany = Contact.Value("CompanyName", Contact.Value("Company", Nothing))
        If Len(sName) > 0 And Len(sCompany) > 0 Then
            GetDisplayName = sName & ", " & sCompany
        ElseIf Len(sName) > 0 Then
            GetDisplayName = sName
        Else
            GetDisplayName = sCompany
        End If
        Exit Function

DoneError:
        Call DealError(Err.Description & "  @  Device.GetDisplayName")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the value from the first connection whose Id matches. With no match the function
    ''' ends without a Return and yields Nothing.
    ''' </summary>
    Public Function GetConnectionValue(ByVal ConnId As String, ByVal sValueName As String) As String
        On Error GoTo DoneError
        SyncLock Connections.SyncRoot
            For Each con As Connection In Connections
                If con Is Nothing Then Continue For
                If con.Id = ConnId Then Return CType(con.Value(sValueName, Nothing), String)
            Next
        End SyncLock
        Exit Function
DoneError:
        Call DealError(Err.Description & " @ GetConnectionValue")
        Resume Next
    End Function
    ''' <summary>
    ''' Only the first connection with a matching Id is updated. An unknown id changes nothing.
    ''' Leaving through Exit Sub inside SyncLock still releases the lock.
    ''' </summary>
    Public Sub SetConnectionValue(ConnId As String, sValueName As String, ByVal sValue As String)
        On Error GoTo DoneError
        Dim con As Connection
        SyncLock Connections.SyncRoot
            For Each con In Connections
                If con Is Nothing Then Continue For
                If con.Id = ConnId Then
                    con.Value(sValueName, Nothing) = sValue
                    Exit Sub
                End If
            Next
        End SyncLock
        Exit Sub
DoneError:
        Call DealError(Err.Description & " @ SetConnectionValue")
        Resume Next
    End Sub
    Private Sub FirstLoad()
        On Error GoTo DoneError
        Dim sFile As String
        Dim sFolder As String
        Dim fs As FileStream
        Dim bRes() As Byte

        If m_Branding2 IsNot Nothing Then
            ' Any non-empty CloudContacts branding text switches to CloudLoad, and the local
            ' database is then not opened.
            If Len(m_Branding2.GetText("CloudContacts", "")) > 0 Then m_Cloud = True
        End If

        If m_Cloud Then
            Call CloudLoad()
            Exit Sub
        End If

        sFolder = "Device-" & Me.Id
        ' The file path is searched in order: the registry value, then the text after
        ' -callhistory= on the command line, then the default under the roaming ApplicationData
        ' folder.
        sFile = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "CallHistory", "")
        If Len(sFile) = 0 Then sFile = Trim(Mid(Command(), InStr(Command() & "-callhistory=", "-callhistory=") + 13))
        sFile = System.Environment.ExpandEnvironmentVariables(sFile)
        If Len(sFile) > 0 Then
            ' A quoted path is read up to its closing quote. An unquoted one stops at the first
            ' space, so extra command-line arguments are cut off.
            If Left(sFile, 1) = """" Then
                sFile = Mid(sFile, 2, InStr(2, sFile & """", """") - 2)
            Else
                sFile = Left(sFile, InStr(sFile & " ", " ") - 1)
            End If
        End If
        If Len(sFile) = 0 Then sFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & sFolder & "\DeviceData.mdb"
        m_Config.Value("FirstParty", Nothing) = "1"
        If IO.File.Exists(sFile) Then
            ' Ace is used in 64-bit processes because Jet 4.0 has only a 32-bit provider.
            If Environment.Is64BitProcess Then
                m_ContactCache = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Ace.Oledb.12.0;Data source=" & sFile)
                m_ContactCache.Open()
            Else
                m_ContactCache = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sFile)
                m_ContactCache.Open()
            End If
        ElseIf IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\" & sFolder & "\DeviceData.mdb") Then
            ' Copy settings into current user's Application Data folder
            Call MkDir(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & sFolder)
            Call FileCopy(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\" & sFolder & "\DeviceData.mdb", sFile)
            If Environment.Is64BitProcess Then
                m_ContactCache = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Ace.Oledb.12.0;Data source=" & sFile)
                m_ContactCache.Open()
            Else
                m_ContactCache = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sFile)
                m_ContactCache.Open()
            End If
        Else
            ' Create the data file from the built-in template
            bRes = UCClientUI.Resources.GetFile("ContactCache")
            ' Errors are suppressed around MkDir so an existing folder does not abort creating the
            ' file.
            On Error Resume Next
            MkDir(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & sFolder)
            On Error GoTo DoneError
            fs = New FileStream(sFile, FileMode.Create)
            fs.Write(bRes, 0, bRes.Length)
            fs.Close()
            If Environment.Is64BitProcess Then
                m_ContactCache = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Ace.Oledb.12.0;Data source=" & sFile)
                m_ContactCache.Open()
            Else
                m_ContactCache = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sFile)
                m_ContactCache.Open()
            End If
        End If

        ' Contacts are loaded only when the database connection opened.
        If m_ContactCache.State = ConnectionState.Closed Then Exit Sub
        ' m_ContactFile, if present, replaces Contacts.dat. A missing or invalid packet becomes an
        ' empty Contacts packet, so m_Contacts is not Nothing after this point.
        If Common.Exist(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat") Then _
                        m_Contacts = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat"))
        If Common.Exist(m_ContactFile) Then m_Contacts = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(m_ContactFile))
        If m_Contacts Is Nothing OrElse m_Contacts.Valid = False Then m_Contacts = New UCClient.dbPacket("Contacts")
        Exit Sub

DoneError:
        Call DealError(Err.Description & "  @  DeviceFirst.FirstLoad")
        Resume Next
    End Sub


    Private Sub FirstWriteCall(ByVal xCall As UCClient.dbPacket)
        On Error GoTo DoneError
        Dim Command As System.Data.OleDb.OleDbCommand
        Dim iDuration As Long

        ' Duration is the whole number of seconds from _LocalStart to now. When _LocalStart is
        ' absent, Now() is the default, so the duration is 0.
        iDuration = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now())), Now())
        If m_ContactCache Is Nothing Then Exit Sub
        ' Calls of two seconds or less are neither stored nor posted. For example, a start 10
        ' seconds ago gives Duration 10 and is written.
        If iDuration <= 2 Then Exit Sub
        ' Start is stored in UTC, and the same value goes into the posted event.
        Dim t As Date = CDate(xCall.Value("_LocalStart", Now())).ToUniversalTime
        With xCall
            ' CallerTel 25C
            ' CalledTel 25C
            ' Direction 1C
            ' Missed 1N
            Command = New System.Data.OleDb.OleDbCommand("insert into [Calls] ([Start], [Duration], [CallerTel], [CalledTel], [Direction], [Missed],[Recorded]) values (@Start, @Duration, @CallerTel, @CalledTel, @Direction, @Missed, @Recorded)", m_ContactCache)
            Command.Parameters.AddWithValue("@Start", t)
            Command.Parameters.AddWithValue("@Duration", iDuration)
            ' Text values are truncated to match the column sizes noted above: 25 characters for
            ' numbers and 1 for direction.
            Command.Parameters.AddWithValue("@CallerTel", Left(.Value("Call\CallerContact\Tel", Nothing), 25))
            Command.Parameters.AddWithValue("@CalledTel", Left(.Value("Call\CalledContact\Tel", Nothing), 25))
            Command.Parameters.AddWithValue("@Direction", Left(.Value("Direction", Nothing), 1))
            ' Missed defaults to "1" and Recorded to "0" when the call packet lacks them.
            Command.Parameters.AddWithValue("@Missed", .Value("Missed", "1"))
            Command.Parameters.AddWithValue("@Recorded", .Value("Recorded", "0"))

            Command.ExecuteNonQuery()
        End With
        Dim p As New dbPacket("ConnectionHistory")
        p.Value("NoShow", Nothing) = "1"
        p.Value("Start", Nothing) = t
        ' DurationTotal is measured again here, so it can be a second larger than the stored
        ' Duration.
        p.Value("DurationTotal", Nothing) = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now())), Now())
        p.Value("Direction", Nothing) = Left(xCall.Value("Direction", Nothing), 1)
        p.Value("CallHistory\CallerTel", Nothing) = xCall.Value("Call\CallerContact\Tel", Nothing)
        p.SubPacket("CallerContact", False) = xCall.SubPacket("Call\CallerContact", False)
        p.Value("CallHistory\CalledTel", Nothing) = xCall.Value("Call\CalledContact\Tel", Nothing)
        p.SubPacket("CalledContact", False) = xCall.SubPacket("Call\CalledContact", False)
        p.Value("CallHistory\Missed", Nothing) = xCall.Value("Missed", "1")
        p.Value("CallHistory\Recorded", Nothing) = xCall.Value("Recorded", "0")
        ' The CONNECTIONCOMPLETE event carries both contact sub-packets with the history fields.
        ' It is posted only after the insert has been attempted.
        Call PostEvent("CONNECTIONCOMPLETE", p)
        Exit Sub
DoneError:
        Call DealError(Err.Description & "  @  DeviceFirst.FirstWriteCall")
        Resume Next
    End Sub
End Class
