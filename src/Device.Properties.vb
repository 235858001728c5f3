' Answers string-keyed property reads and writes for a softphone device, lists peers, places
' outgoing calls through m_sdkLib and adds trunk-access prefixes to long numbers. GetProperty
' takes a key of the form "KEY:argument". It answers most keys from local fields, from the
' Areas.lib database or with fixed packets, and passes other keys to m_DevUc whenever that object
' is set. SetProperty, GetPeer and GetPeers follow the same rule: hand the call to m_DevUc when it
' is set, otherwise use a local fallback. All six methods trap errors with On Error, report them
' through DealError and carry on with the next statement rather than throwing.
#Region "Imports"
Imports System.Data.OleDb
Imports UCClient.dbPacket
Imports UCClient.dbResult
Imports UCClient
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Reflection
Imports System.Management
Imports Microsoft.Win32
Imports Newtonsoft.Json
#End Region

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceVideo
    Implements PortSIP.SIPCallbackEvents

    Public Function GetProperty(ByVal sProperty As String) As Object Implements UCClient.Interfaces.IComponent.GetProperty
        ' The handler sits above localStart and is jumped over. After an error, Resume Next
        ' continues at the statement after the failing one, so a failed step does not abort the
        ' lookup.
        On Error GoTo localError
        GoTo localStart

localError:
        Call DealError(Err.Description & " @ GetProperty")
        Resume Next
localStart:

        ' The selector is the text before the first colon, upper-cased. Appending ":" lets InStr
        ' find a colon even when the key has none, so "Areas:44" selects "AREAS" and "Log" selects
        ' "LOG".
        Select Case UCase(Left(sProperty, InStr(sProperty & ":", ":") - 1))

            Case "SIPLOG"
                Return gSipLog

            Case "AREA"
                ' This is the text after the first colon, so "Area:x\y" gives "x\y". A key with no
                ' colon gives an empty path, because Mid then starts past the end of the string.
                Dim sPath As String = Mid(sProperty, InStr(sProperty & ":", ":") + 1)
                Return GetLocation(sPath, m_LocationId, False)

            Case "AUDIODEVICES"

                ' The result is a fixed two-entry packet, IN then OUT, holding only a Type value
                ' per device.
                Dim dbRet As New dbPacket("AudioDevices")
                Dim dbDev As dbPacket

                dbDev = New dbPacket("Device")
                dbDev.Value("Type") = "IN"
                dbRet.Append(dbDev)

                dbDev = New dbPacket("Device")
                dbDev.Value("Type") = "OUT"
                dbRet.Append(dbDev)

                Return dbRet

            Case "DEVICESELECT"

                Dim DeviceFrm As New frmSelectDevice
                ' sProperty is cut down to the text after the first colon and then split again at
                ' its next colon. "DeviceSelect:a:b" passes "a" and "b" to the form, and
                ' "DeviceSelect:a" passes "a" and "".
                sProperty = Mid(sProperty, InStr(sProperty & ":", ":") + 1)
                Dim sSelDev As String = DeviceFrm.SelectDevices(Left(sProperty, InStr(sProperty & ":", ":") - 1), Mid(sProperty, InStr(sProperty & ":", ":") + 1))
                Return sSelDev

            Case "ACTIONPICTURE"

                Return "Contact16"

            Case "CONFIGURATION"

                ' With no loaded configuration an empty packet comes back and m_Id is not stamped.
                ' Otherwise callers get the stored m_Config object itself, with Id refreshed from
                ' m_Id.
                If m_Config Is Nothing Then
                    Return New dbPacket("Configuration")
                End If
                m_Config.Value("Id") = m_Id
                Return m_Config

            Case "CONFIGURATIONCONTROLS"

                Dim dbRet As New dbPacket("ConfigurationControls")
                ' The page Id "Configuration1" is the key that the CONFIGURATION1 case answers
                ' with a ConfigControl2.
                dbRet.Value("Page1\Id") = "Configuration1"
                dbRet.Value("Page1\Name") = "Configuration"
                Return dbRet

            Case "CONFIGURATION1"

                Return New ConfigControl2 With {.m_Device = Me}

            Case "CONFIGURATIONCONTROL"

                ' The choice of control depends only on whether m_PbxSip holds any text.
                If Len(m_PbxSip) > 0 Then
                    Return New ConfigControl2 With {.m_Device = Me}
                Else
                    Return New ConfigControl With {.m_Device = Me}
                End If

            Case "SETTINGS"

                Dim dbRet As New dbPacket("Settings")
                Return dbRet

            Case "LOCALINFORMATION"

                ' Delegated keys pass the full original string, argument included, to m_DevUc.
                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                Else
                    Return New dbPacket("LocalInformation")
                End If

            Case "FEATURES"

                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                Else
                    Return New dbPacket("Features")
                End If

            Case "CAPABILITIES"

                Dim dbRet As dbPacket

                ' With m_DevUc, its capability packet gets fixed call-control flags laid over it.
                ' Without it, the packet starts from m_Capabilities.Clone and gets a wider set of
                ' fixed flags.
                If m_DevUc IsNot Nothing Then
                    dbRet = m_DevUc.GetProperty(sProperty)
                    dbRet.Value("Deflect") = IIf(m_CanDeflect, "Yes", "No")
                    dbRet.Value("Answer") = "Yes"
                    dbRet.Value("Dtmf") = "Yes"
                    dbRet.Value("Consult") = "Yes"
                    dbRet.Value("Deflect") = IIf(m_CanDeflect, "Yes", "No")
                    dbRet.Value("Hold") = "Yes"
                    dbRet.Value("Conference") = "No"
                Else
                    dbRet = m_Capabilities.Clone("Capabilities")
                    dbRet.Value("BlindTransfer") = "Yes"
                    dbRet.Value("Pickup") = "No"
                    dbRet.Value("Forward") = "No"
                    dbRet.Value("Dnd") = "No"
                    dbRet.Value("Configuration") = "Yes"
                    dbRet.Value("Deflect") = IIf(m_CanDeflect, "Yes", "No")
                    dbRet.Value("LocalInfo") = "Yes"

                    ' FirstParty defaults to Yes. When m_Branding2 is set, it stays Yes only if
                    ' the branding's PbxSip text is empty, so any PbxSip value turns it to No.
                    dbRet.Value("FirstParty") = "Yes"
                    If m_Branding2 IsNot Nothing Then
                        dbRet.Value("FirstParty") = IIf(Len(m_Branding2.GetText("PbxSip", "")) = 0, "Yes", "No")
                    End If

                    dbRet.Value("Extensions") = "Yes"
                    dbRet.Value("Agents") = "No"
                    dbRet.Value("Recording") = "Yes"
                    dbRet.Value("Time") = "No"
                    dbRet.Value("History") = "Yes"
                    dbRet.Value("Messages") = "No"
                    dbRet.Value("CallFeature") = "No"
                    dbRet.Value("Conference") = "No"
                End If
                ' These two flags are written after both branches, so they override whatever
                ' m_DevUc or m_Capabilities supplied.
                dbRet.Value("Video") = "No"
                dbRet.Value("Volume") = "Yes"
                Return dbRet

            Case "PEERTYPES"

                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                Else
                    Dim dbRet As New dbPacket("PeerTypes")
                    dbRet.Value("PeerType1\ShortName") = "Extension"
                    dbRet.Value("PeerType1\Name") = "Extension"
                    Return dbRet
                End If

            Case "SESSION"

                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                Else
                    Return Nothing
                End If

            Case "LOG"

                Return m_Log

            Case "CONNECTIONS"

                Dim dbRet As New dbPacket("Connections")
                ' The walk holds the collection's SyncRoot lock throughout. Entries that are
                ' Nothing or have an empty Id are skipped, and each kept entry is cloned and given
                ' its call actions by AddCallActions before it is appended.
                SyncLock Connections.SyncRoot
                    For Each oConn As Connection In Connections
                        If oConn Is Nothing Then Continue For
                        If Len(oConn.Id) > 0 Then
                            Dim dbConn As dbPacket = oConn.Clone("")
                            AddCallActions(dbConn)
                            dbRet.Append(dbConn)
                        End If
                    Next
                End SyncLock
                Return dbRet

            Case "SHORTNAME"

                Return "devSIP.Device"

            Case "TYPE"

                Return "Device"

            Case "NAME"

                Return "Softphone"

            Case "ABNAME"

                Return "Contacts"

            Case "DISPLAYNAME"

                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                Else
                    ' Without m_DevUc, a non-empty PairedDeviceId yields the text that QT returns
                    ' for "Softphone". Otherwise the result is the Name value of m_LocalData, with
                    ' m_Display passed as the second argument.
                    If Len(m_Config.Value("PairedDeviceId")) > 0 Then
                        Return QT("Softphone", False, "", "")
                    Else
                        Return m_LocalData.Value("Name", m_Display)
                    End If
                End If

            Case "ERROR"

                Return m_Error

            Case "DATA"

                ' With m_DevUc the call returns early. Only the local path stamps m_State into
                ' m_LocalData before returning it.
                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                m_LocalData.Value("State") = m_State
                Return m_LocalData

            Case "COUNTRIES"

                Dim dbReturn As New dbPacket("Countries")
                Dim path As String = My.Application.Info.DirectoryPath & "\"

                Dim dbAreas As New OleDbConnection()
                ' The provider follows process bitness: ACE 12.0 in a 64-bit process and Jet 4.0
                ' in a 32-bit one, because the Jet provider is 32-bit only. Either way the source
                ' is Areas.lib in the application folder.
                If System.Environment.Is64BitProcess = True Then
                    dbAreas.ConnectionString = "Provider=Microsoft.Ace.Oledb.12.0;Data source=" & path & "Areas.lib"
                Else
                    dbAreas.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & path & "Areas.lib"
                End If

                dbAreas.Open()

                Dim cmd As New OleDbCommand("SELECT * FROM Country order by name", dbAreas)
                Dim dbr As OleDbDataReader = cmd.ExecuteReader
                ' Each row becomes a packet with Id and a "Code - Name" label. If the reader is
                ' Nothing, the failure is logged and an empty Countries packet is returned.
                If dbr IsNot Nothing Then
                    While dbr.Read()
                        Dim dbRec As New dbPacket()
                        dbRec.Value("Id") = dbr("Id")
                        dbRec.Value("Name") = dbr("Code") & " - " & dbr("Name")
                        dbReturn.Append(dbRec)
                    End While
                    dbr.Close()
                Else
                    AppendLog("Areas.lib not available", "")
                End If
                dbAreas.Close()

                Return dbReturn

            Case "AREAS"

                Dim dbReturn As New dbPacket("Areas")
                Dim path As String = My.Application.Info.DirectoryPath & "\"
                Dim dbAreas As New OleDbConnection()
                ' The country id is the number after the colon: "Areas:44" gives 44. Val returns 0
                ' for text that does not start with a number, and because the value is an Integer
                ' only digits reach the SQL text.
                Dim nCountry As Integer = CInt(Val(Mid(sProperty, InStr(sProperty & ":", ":") + 1)))

                If System.Environment.Is64BitProcess = True Then
                    dbAreas.ConnectionString = "Provider=Microsoft.Ace.Oledb.12.0;Data source=" & path & "Areas.lib"
                Else
                    dbAreas.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & path & "Areas.lib"
                End If

                dbAreas.Open()

                ' Areas flagged NonGeographic are left out, and the rest are sorted by area name.
                Dim cmd As New OleDbCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & nCountry & " and not NonGeographic order by Area.Name", dbAreas)
                Dim dbr As OleDbDataReader = cmd.ExecuteReader
                If dbr IsNot Nothing Then
                    While dbr.Read()
                        Dim dbRec As New dbPacket()
                        dbRec.Value("Id") = dbr("Id")
                        dbRec.Value("Name") = dbr("Code") & " - " & dbr("Name")
                        dbReturn.Append(dbRec)
                    End While
                    dbr.Close()
                Else
                    AppendLog("Areas.lib not available", "")
                End If
                dbAreas.Close()

                Return dbReturn

            Case "LOCATION"

                Return m_Location.Clone("Location")

            Case "USER"

                Return Nothing

            ' The empty branch reaches the end of the function without a Return, so these keys
            ' yield Nothing.
            Case "LOCALVIDEOCONTROL", "REMOTEVIDEOCONTROL"

            Case Else

                ' Unknown keys go to m_DevUc first. Otherwise the full key string, argument
                ' included, is looked up in m_LocalData, and an empty string comes back when that
                ' packet is Nothing.
                If m_DevUc IsNot Nothing Then
                    Return m_DevUc.GetProperty(sProperty)
                End If

                If m_LocalData IsNot Nothing Then
                    Return m_LocalData.Value(sProperty)
                Else
                    Return ""
                End If

        End Select
    End Function

    Public Sub SetProperty(ByVal sProperty As String, ByVal value As Object) Implements UCClient.Interfaces.IComponent.SetProperty
        On Error GoTo localError
        GoTo localStart
localError:
        Call DealError(Err.Description & " @ SetProperty")
        Resume Next
localStart:

        ' Unlike GetProperty, the whole key is upper-cased with no colon split, so a key with an
        ' argument never matches the named cases.
        Select Case UCase(sProperty)

            Case "BRANDING"

                m_Branding = value

            Case "BRANDING2"

                ' BRANDING2 falls back to m_Branding when the value is Nothing or its Id is
                ' "BRANDNONE" in any case. BRANDING must therefore be set first for that fallback
                ' to hold a branding.
                m_Branding2 = IIf(value Is Nothing, m_Branding, value)
                If UCase(m_Branding2.Id) = "BRANDNONE" Then m_Branding2 = m_Branding

            Case "TRANSLATION"

                ' The translation is stored on the instance and in the global gTranslate, and also
                ' forwarded to m_DevUc when it is set.
                m_Translate = value
                gTranslate = value
                If m_DevUc IsNot Nothing Then
                    m_DevUc.SetProperty(sProperty, value)
                End If

            Case "SESSION"

                gSession = value

            Case "AUDIO"

                m_AudioConfig = value
                ' A Nothing value is replaced with an empty packet, so m_AudioConfig is never
                ' Nothing after this key is set.
                If m_AudioConfig Is Nothing Then m_AudioConfig = New dbPacket

            Case "MICROPHONEVOLUME"

                ' The value is treated as a percentage and scaled to 0..255, e.g. 100 gives 255
                ' and 50 gives 127.5 before conversion to the SDK's parameter type.
                m_sdkLib.setMicVolume(value * 255 / 100)

            Case "SPEAKERVOLUME"

                m_sdkLib.setSpeakerVolume(value * 255 / 100)

            Case "LICENSE"

                m_License = value

            Case Else

                ' Keys not handled above are dropped when m_DevUc is not set.
                If m_DevUc IsNot Nothing Then m_DevUc.SetProperty(sProperty, value)

        End Select

    End Sub

    Public Function GetPeer(ByVal sId As String) As dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeer
        On Error GoTo localError
        GoTo localStart
localError:
        Call DealError(Err.Description & " @ GetPeer")
        Resume Next
localStart:
        If m_DevUc IsNot Nothing Then
            Return m_DevUc.GetPeer(sId)
        End If
        ' Without m_DevUc the peer is built from the id alone: "201" gives Id, CurrentTel and
        ' ShortName "201" and Name "Extension 201".
        Dim dbRet As New dbPacket("Peer")
        dbRet.Value("Id") = sId
        dbRet.Value("CurrentTel") = sId
        dbRet.Value("ShortName") = sId
        dbRet.Value("Name") = "Extension " & sId
        Return dbRet
    End Function

    Public Function GetPeers(ByVal Filter As dbPacket) As dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeers
        On Error GoTo localError
        GoTo localStart
localError:
        Call DealError(Err.Description & " @ GetPeers")
        Resume Next
localStart:
        If m_DevUc IsNot Nothing Then
            Return m_DevUc.GetPeers(Filter)
        End If
        Dim dbReturn As New dbPacket("Peers")
        ' Without m_DevUc the filter is ignored. Four fixed sample peers are added only when the
        ' command line contains "-beta" in any case; otherwise the Peers packet is empty.
        If InStr(Command(), "-beta", CompareMethod.Text) > 0 Then
            dbReturn.Append(New dbPacket("Peer", "Id=201,CurrentTel=201,Name=Andy"))
            dbReturn.Append(New dbPacket("Peer", "Id=202,CurrentTel=202,Name=Ben"))
            dbReturn.Append(New dbPacket("Peer", "Id=203,CurrentTel=203,Name=Charlie"))
            dbReturn.Append(New dbPacket("Peer", "Id=204,CurrentTel=204,Name=Dave"))
        End If
        Return dbReturn
    End Function

    Public Function MakeCall(ByVal sOrigNumber As String, Optional ByVal sCustom As String = "") As dbResult
        Dim sError As String = ""
        On Error GoTo localError
        GoTo localStart
localError:
        sError = Err.Description
        DealError(sError & " @ devSIP.MakeCall(" & sOrigNumber & ")")
        Resume Next
localStart:
        ' ExternalNo turns the dialed text into the number to dial. An empty result fails with
        ' NODESTINATION before the SDK is called.
        Dim sNumber As String = ExternalNo(sOrigNumber)
        If Len(sNumber) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        ' A positive id from m_sdkLib.call counts as success. The connection is then posted as
        ' DIALING with the number the caller passed, not the converted one, and the id is returned
        ' as CallId.
        Dim nCallId As Integer = m_sdkLib.call(sNumber, True, False)
        If nCallId > 0 Then
            Dim dbData As New dbPacket()
            dbData.Value("CallId") = nCallId
            PostConnection(nCallId, "DIALING", m_Display, m_DisplayName, sOrigNumber, "")
            Return New dbResult("SUCCESS", dbData)
        Else
            Return New dbResult("FAILURE", "UNDERLYING")
        End If
    End Function

    Private Function OutboundTel(sNumber As String) As String
        On Error GoTo localError
        GoTo localStart
localError:
        Call DealError(Err.Description & " @ devSIP.OutboundTel(" & sNumber & ")")
        Resume Next
localStart:
        ' Only numbers longer than m_MaxExtLength get a prefix. When the trunk access code equals
        ' the country's StdAccess, it is always prepended. Otherwise it is prepended only if
        ' missing: with access "9", a long "12345678" becomes "912345678" and "912345678" stays as
        ' it is.
        If Len(sNumber) > m_MaxExtLength Then
            If m_TrunkAccess = m_Location.Value("Country\StdAccess") Then
                sNumber = m_TrunkAccess & sNumber
            Else
                If Left(sNumber, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                    sNumber = m_TrunkAccess & sNumber
                End If
            End If
        End If
        Return sNumber
    End Function

End Class
