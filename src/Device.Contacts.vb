' Builds call history lists and manages the contact book for the device. Call history comes from
' the PBX "CallHistory" feature when branding enables it; otherwise it is read page by page from
' the local [Calls] table. Each history entry gets names from m_Directory, which are then replaced
' by any matching local contact from LocalSearch. Contacts live in m_Contacts under "Id" plus the
' contact id, and the whole set is rewritten to m_ContactFile after every save or delete. When
' m_Cloud is set, the Local routines hand off to their Cloud counterparts. LocalSave builds the
' TelSearch and WordSearch fields that LocalSearch matches against.
Imports devSIP.PortSIP
Imports System.Web
Imports Microsoft.Win32
Imports NAudio
Imports NAudio.Wave
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Drawing.Imaging
Imports System.Xml.XPath
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms
Imports devSip.Com
Imports UCClient.Common
Imports System.Web.UI.WebControls
Imports System.Management

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice, UCClient.Interfaces.IDeviceTelephony, UCClient.Interfaces.IDeviceMessaging, UCClient.Interfaces.IDevicePeers, UCClient.Interfaces.IDeviceContacts, UCClient.Interfaces.IDeviceVideo, devSip.PortSIP.SIPCallbackEvents

#Region "Telephony"

    ''' <summary>
    ''' Returns one page of call history. Errors go to DealError, and Resume Next then carries on
    ''' with the statement after the one that failed.
    ''' </summary>
    Private Function FirstGetCalls(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult
        On Error GoTo err_
        Dim tel As UCClient.dbPacket
        Dim entity As UCClient.dbPacket
        Dim cmd As OleDbCommand
        Dim rows As OleDbDataReader
        Dim iBookmark As Integer
        Dim packet As UCClient.dbPacket
        Dim entities As UCClient.dbPacket
        Dim res As UCClient.dbResult

        ' PBX history is used when the branding setting PbxCallHistory passes IsTrue; the value 2
        ' additionally asks for the enhanced form.
        If m_Branding2 IsNot Nothing AndAlso IsTrue(m_Branding2.GetInteger("PbxCallHistory", 0)) Then
            ' A caller may pass no filter, so one is created to carry the paging and location
            ' values.
            If Filter Is Nothing Then
                Filter = New UCClient.dbPacket("Filter")
            End If
            Filter.Value("Rows") = iMaxRows
            Filter.Value("Page") = iPageNo
            Filter.Value("Enhanced") = IIf(m_Branding2.GetInteger("PbxCallHistory", 0) = 2, "1", "0")
            ' The country dialling settings from m_Location travel with the filter to the PBX
            ' feature.
            Filter.Value("CountryCallingCode") = m_Location.Value("Country\Code")
            Filter.Value("CountryCode") = m_Location.Value("Country\CountryCode")
            Filter.Value("LanguageCode") = m_Location.Value("Country\LanguageCode")
            Filter.Value("InternationalAccess") = m_Location.Value("Country\InternationalAccess")
            Filter.Value("StdAccess") = m_Location.Value("Country\StdAccess")

            ' The filter is sent as XML, and the returned entities are enriched in place before
            ' the same result is returned.
            Dim history As UCClient.dbResult = Feature("CallHistory", Filter.OuterXml)

            ' The PBX reports only the remote party, so the device's own number fills the other
            ' side. The directory name is set first and is then overwritten by a matching local
            ' contact's DisplayName and Id. Directions other than "IN" and "OUT" are left
            ' unchanged.
            For Each entity In history.Entities
                entity.Value("noshow") = "1"
                Select Case entity.Value("Direction")
                    Case "IN"
                        entity.Value("CallHistory\CalledTel") = m_Device
                        tel = m_Directory.SubPacket("Dev" & entity.Value("CallHistory\CallerTel"))
                        If tel.Valid Then
                            entity.Value("CallerContact\Name") = tel.Value("Name")
                        End If
                        res = LocalSearch("Contact", New UCClient.dbFilter("Telephone", entity.Value("CallHistory\CallerTel")))
                        If res.Success Then
                            entity.Value("CallerContact\Name") = res.FirstEntity.Value("DisplayName")
                            entity.Value("CallerContact\ForeignId") = res.FirstEntity.Id
                        End If
                    Case "OUT"
                        entity.Value("CallHistory\CallerTel") = m_Device
                        tel = m_Directory.SubPacket("Dev" & entity.Value("CallHistory\CalledTel"))
                        If tel.Valid Then
                            entity.Value("CalledContact\Name") = tel.Value("Name")
                        End If
                        res = LocalSearch("Contact", New UCClient.dbFilter("Telephone", entity.Value("CallHistory\CalledTel")))
                        If res.Success Then
                            entity.Value("CalledContact\Name") = res.FirstEntity.Value("DisplayName")
                            entity.Value("CalledContact\ForeignId") = res.FirstEntity.Id
                        End If
                End Select

            Next


            Return history
        End If


        iBookmark = 0
        ' The local history needs the m_ContactCache connection, so without it the call fails with
        ' "NOSESSION".
        If m_ContactCache Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        packet = New UCClient.dbPacket("Packet")
        entities = packet.SubPacket("Entities", True)

        ' Newest calls come first, so page 1 holds the most recent ones.
        cmd = New OleDbCommand("select * from [Calls] order by start desc", m_ContactCache)
        rows = cmd.ExecuteReader
        If rows Is Nothing Then
            cmd.Dispose()
            Return New UCClient.dbResult("FAILURE", "NOROWS")
        End If


        ' A zero or negative row count falls back to 50 rows a page.
        If iMaxRows <= 0 Then iMaxRows = 50
        ' Paging skips iMaxRows rows per earlier page: with 50 rows a page, page 3 skips 100
        ' rows, and page 1, 0 or a negative page skips none.
        iPageNo = (iPageNo - 1) * iMaxRows

        ' iPageNo now counts the rows still to skip. For example, with 20 rows a page, page 2
        ' skips the first 20 rows read and returns the next 20.
        While rows.Read
            If iPageNo > 0 Then
                iPageNo -= 1
                Continue While
            End If

            iBookmark += 1

            entity = New UCClient.dbPacket("ConnectionHistory")
            entity.Value("NoShow") = "1"
            entity.Value("Start") = rows("Start")
            entity.Value("DurationTotal") = rows("Duration")
            entity.Value("Direction") = rows("Direction")
            entity.Value("CallHistory\CallerTel") = rows("CallerTel")
            ' Both parties are looked up in the directory under "Dev" plus the number, then in
            ' local contacts, where a contact match overrides the directory name.
            tel = m_Directory.SubPacket("Dev" & rows("CallerTel"))
            entity.Value("CallerContact\Name") = tel.Value("Name")
            res = LocalSearch("Contact", New UCClient.dbFilter("Telephone", rows("CallerTel")))
            If res.Success Then
                entity.Value("CallerContact\Name") = res.FirstEntity.Value("DisplayName")
                entity.Value("CallerContact\ForeignId") = res.FirstEntity.Id
            End If

            entity.Value("CallHistory\CalledTel") = rows("CalledTel")
            tel = m_Directory.SubPacket("Dev" & rows("CalledTel"))
            entity.Value("CalledContact\Name") = tel.Value("Name")
            res = LocalSearch("Contact", New UCClient.dbFilter("Telephone", rows("CalledTel")))
            If res.Success Then
                entity.Value("CalledContact\Name") = res.FirstEntity.Value("DisplayName")
                entity.Value("CalledContact\ForeignId") = res.FirstEntity.Id

            End If

            entity.Value("CallHistory\Missed") = rows("Missed")
            entity.Value("CallHistory\Recorded") = rows("Recorded")

            entities.Append(entity)
            ' iMaxRows serves as the count of rows still wanted, so the loop ends once the page is
            ' full or the reader runs out of rows.
            iMaxRows -= 1
            If iMaxRows <= 0 Then Exit While
        End While

        rows.Close()
        cmd.Dispose()

        Return New UCClient.dbResult("SUCCESS", packet)

        Exit Function
err_:
        DealError(Err.Description & "  @  FirstGetCalls")
        Resume Next

    End Function
#End Region

#Region "Contacts"


    ''' <summary>
    ''' Opens the contact form to show an existing contact or to create one prefilled from xValues.
    ''' Only these two actions are accepted; any other returns "COMMANDNOTSUPPORTED".
    ''' </summary>
    Public Function FirstDoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo err_
        Dim frm As New frmContact
        frm.m_Translate = m_Translate

        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                ' Showing a contact needs an id, so an empty id returns "MISSINGPARAMETER" before
                ' the form is shown.
                If Len(sContactId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
                frm.m_device = Me
                frm.Id = sContactId
                frm.Packet = xValues
            Case "CREATECONTACT"
                frm.Packet = xValues
                If xValues IsNot Nothing Then
                    ' Phone1 takes DisplayTel and falls back to Tel; Town takes the area name and
                    ' falls back to Town. The address is filled only when the area is not marked
                    ' non-geographic.
                    frm.Packet.Value("Telephone\Phone1") = xValues.Value("DisplayTel", xValues.Value("Tel"))
                    If IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        frm.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name", xValues.Value("Town"))
                    End If
                End If

                frm.m_device = Me
            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        frm.Show()
        ' Setting TopMost to True and back to False raises the new form above other windows
        ' without leaving it always on top.
        frm.TopMost = True
        frm.TopMost = False
        frm.BringToFront()
        Return New UCClient.dbResult("SUCCESS")

        Exit Function
err_:
        DealError(Err.Description & "  @  FirstDoAction")
        Resume Next
    End Function

    ''' <summary>
    ''' Finds contacts either by id or by word and telephone filters. When m_Cloud is set, the
    ''' search is passed to CloudSearch unchanged.
    ''' </summary>
    Private Function LocalSearch(ByVal sType As String, ByVal Filter As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo err_

        If m_Cloud Then
            Return CloudSearch(sType, Filter)
        End If

        Dim iMaxRows As Integer
        Dim sId As String
        Dim sWho As String
        Dim sTel As String
        Dim Packet As UCClient.dbPacket
        Dim result As UCClient.dbResult
        Dim entities As UCClient.dbPacket
        Dim cElement As UCClient.dbPacket
        Dim bFound As Boolean
        Dim xRecord As UCClient.dbPacket

        iMaxRows = Filter.Value("MaxRows", 0)
        sId = Filter.Value("Id")
        ' Who, Where and What are joined with commas and split again below, so every non-empty
        ' part must appear in the contact. An empty part matches any contact, because InStr
        ' returns a position for an empty search string: Who "smith" with empty Where and What
        ' gives "smith,,", and only "smith" narrows the results.
        sWho = Filter.Value("Who") & "," & Filter.Value("Where") & "," & Filter.Value("What")
        sTel = Filter.Value("Telephone")

        Packet = New UCClient.dbPacket("Result")
        xRecord = Nothing

        entities = Packet.SubPacket("Entities", True)

        If Len(sId) > 0 Then
            ' An id with a prefix before the first colon is cut down to the part after it, so
            ' "x:42" looks up "Id42".
            If InStr(sId, ":") > 0 Then
                sId = Mid(sId, InStr(sId & ":", ":") + 1)
            End If
            ' An id lookup returns its single entry with "SUCCESS" and skips the word, telephone
            ' and sort steps below.
            entities.Append(m_Contacts.SubPacket("Id" & sId).Clone(""))
            Return New UCClient.dbResult("SUCCESS", Packet)
        End If


        For Each cElement In m_Contacts.SubPackets

            bFound = True
            For Each sElement As String In sWho.Split(",")
                ' Each word is matched as a case-insensitive substring of WordSearch and TelSearch
                ' joined by a comma, so a word can match part of a word or part of a number.
                If InStr(cElement.Value("WordSearch") & "," & cElement.Value("TelSearch"), sElement, CompareMethod.Text) = 0 Then
                    bFound = False : Exit For
                End If
            Next

            If Not bFound Then
                Continue For
            End If

            If Len(sTel) > 0 Then
                ' The number must match a whole entry between commas, so "5678" matches ",5678,"
                ' but not ",15678,". It is compared as given, so it has to be in the same
                ' DigitsOnly form that LocalSave stores.
                If InStr(cElement.Value("TelSearch"), "," & sTel & ",", CompareMethod.Text) = 0 Then
                    Continue For
                End If
            End If

            ' Matching records are cloned before ShowText and the computed DisplayName are added.
            xRecord = cElement.Clone("")
            xRecord.Value("ShowText") = QT("Show contact", False, "", "")
            xRecord.Value("DisplayName") = GetDisplayName(xRecord)

            entities.Append(xRecord)
        Next

        ' An empty match list gives "FAILURE"/"NODATA" rather than an empty success, and any
        ' matches are sorted by DisplayName.
        If entities.Count = 0 Then
            result = New UCClient.dbResult("FAILURE", "NODATA")
        Else
            entities.Sort("DisplayName", True)
            result = New UCClient.dbResult("SUCCESS", Packet)
        End If

        Return result

        Exit Function
err_:
        DealError(Err.Description & "  @  LocalSearch")
        Resume Next
    End Function

    ''' <summary>
    ''' Removes a contact by blanking its "Id" entry, rewrites the contact file, and posts
    ''' CONTACTREMOVE with the id.
    ''' </summary>
    Private Function LocalDelete(ByVal sType As String, ByVal sEntityId As String) As UCClient.dbResult
        On Error GoTo err_

        If m_Cloud Then
            Return CloudDelete(sType, sEntityId)
        End If


        m_Contacts.Value("Id" & sEntityId) = ""
        ' The file is overwritten, not appended to, with the full XML of every remaining contact.
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)

        PostEvent("CONTACTREMOVE", New UCClient.dbPacket("Packet", "Id=" & sEntityId))

        Return New UCClient.dbResult("SUCCESS")

        Exit Function
err_:
        DealError(Err.Description & " @ LocalDelete")
        Resume Next
    End Function

    ''' <summary>
    ''' Like FirstDoAction, but the form starts from a new empty packet and unknown actions fall
    ''' through to DoActionCustom.
    ''' </summary>
    Private Function LocalDoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo err_
        Dim frm As New frmContact
        Dim sTel As String

        frm.m_Translate = m_Translate

        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                If Len(sContactId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
                frm.m_device = Me
                frm.Id = sContactId
                frm.Packet = xValues
            Case "CREATECONTACT"
                frm.m_device = Me
                frm.Packet = New UCClient.dbPacket
                If xValues IsNot Nothing Then
                    ' A DisplayTel that is empty or contains "+" is replaced by Tel. For example,
                    ' "+44 20 1234" gives way to the Tel value.
                    sTel = Trim(xValues.Value("DisplayTel"))
                    If InStr(sTel, "+") > 0 Or Len(sTel) = 0 Then
                        sTel = xValues.Value("Tel")
                    End If
                    frm.Packet.Value("Telephone\Phone1") = sTel
                    If IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        ' The town comes only from the area name, with no fallback to Town.
                        frm.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name")
                    End If
                End If
            Case Else
                ' Unknown actions go to DoActionCustom, whereas FirstDoAction rejects them.
                Return DoActionCustom(sAction, sContactId, xValues)
        End Select

        frm.Show()
        frm.TopMost = True
        frm.TopMost = False
        frm.BringToFront()
        Return New UCClient.dbResult("SUCCESS")

        Exit Function
err_:
        DealError(Err.Description & " @ LocalDoAction")
        Resume Next
    End Function

    ''' <summary>
    ''' Saves a contact and rebuilds its search fields. The type check runs before cloud forwarding,
    ''' so CloudSave is also only reached for "CONTACT".
    ''' </summary>
    Private Function LocalSave(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As UCClient.dbPacket)
        On Error GoTo err_
        Dim sTel As String
        Dim cElement As UCClient.dbPacket

        If UCase(sType) <> "CONTACT" Then Return New UCClient.dbResult("FAILURE", "WRONGTYPE")

        If m_Cloud Then
            Return CloudSave(sType, sEntityId, xValues)
        End If

        ' TelSearch starts and ends with a comma so LocalSearch can match whole numbers. Numbers
        ' "0123" and "456" give ",0123,456,", and a contact with no telephones gives ",".
        sTel = ","
        ' Each child of the Telephone subpacket adds its digits-only text, so TelSearch lists
        ' every phone number the contact has.
        For Each cElement In xValues.SubPacket("Telephone").SubPackets
            sTel &= DigitsOnly(cElement.InnerText, False) & ","
        Next
        xValues.Value("TelSearch") = sTel

        ' WordSearch gathers the contact name, company, main street, town, postal code and notes
        ' through WordsOnly, for the word matching in LocalSearch.
        xValues.Value("WordSearch") = WordsOnly(xValues.Value("Contact") & "," & xValues.Value("Company") & "," & xValues.Value("Address\Main\Street") & "," &
                                                xValues.Value("Address\Main\Town") & "," & xValues.Value("Address\Main\PostalCode") & "," & xValues.Value("Notes"), True)

        ' A contact without an id is treated as new and gets a fresh GUID, so saving twice without
        ' the returned id creates two contacts.
        If Len(sEntityId) = 0 Then sEntityId = GetGuid(False)
        xValues.Value("Id") = sEntityId
        ' The stored entry is a clone keyed "Id" plus the id, so the same id replaces the earlier
        ' entry.
        m_Contacts.SubPacket("Id" & sEntityId, True) = xValues.Clone("")

        ' The whole contact set is written out on every save, so the file always mirrors
        ' m_Contacts.
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)

        xValues.Value("Id") = sEntityId
        PostEvent("CONTACTUPDATE", xValues)


        ' Connections is locked while every non-null connection is told to refresh, so the list
        ' cannot change during the loop.
        SyncLock Connections.SyncRoot
            For Each cConn As Connection In Connections
                If cConn Is Nothing Then Continue For
                PostConnectionEvent(cConn.Value("HostId"), cConn.Value("State"), New UCClient.dbPacket("", "Refresh=1"))
            Next
        End SyncLock

        Return New UCClient.dbResult("SUCCESS", xValues)

        Exit Function
err_:
        DealError(Err.Description & " @ LocalSave")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns one contact's data by id, or "NODATA" when the entry is missing or has no content.
    ''' </summary>
    Private Function LocalGetContactData(ByVal sType As String, ByVal sContactId As String) As UCClient.dbResult
        On Error GoTo err_
        Dim Packet As UCClient.dbPacket

        If m_Cloud Then
            Return CloudGetContactData(sType, sContactId)
        End If


        ' The missing case is detected by a null or empty clone, not by checking the key first.
        Packet = m_Contacts.SubPacket("Id" & sContactId).Clone("")
        If Packet Is Nothing OrElse Packet.Count = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODATA")
        End If

        Return New UCClient.dbResult("SUCCESS", Packet)

        Exit Function
err_:
        DealError(Err.Description & " @ LocalGetContactData")
        Resume Next
    End Function

    ''' <summary>
    ''' Fills the "Call\" plus sType plus "Contact" subpacket of a call packet. With sType "Caller",
    ''' it reads "CallerTel" and "CallerName" and falls back to the values already in
    ''' "Call\CallerContact".
    ''' </summary>
    Private Sub LocalAddContact(ByVal xPacket As UCClient.dbPacket, ByVal sType As String)
        On Error GoTo err_
        Dim sTel As String
        Dim sName As String
        Dim xContactPacket As UCClient.dbPacket

        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")

        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        ' Without a telephone number there is nothing to describe, so the packet is left
        ' untouched.
        If Len(sTel) = 0 Then Exit Sub

        xContactPacket = xPacket.SubPacket("Call\" & sType & "Contact", True)
        ' A number longer than m_MaxExtLength counts as external and gets a location from Areas.
        ' When no name is known, the bracketed location name is used, such as "(" plus the
        ' location DisplayName plus ")".
        If Len(sTel) > m_MaxExtLength Then
            xContactPacket.Value("External") = "1"
            xContactPacket.SubPacket("Location", True) = Areas.GetLocation(sTel, m_LocationId, True)
            If Len(sName) = 0 Then sName = "(" & xContactPacket.Value("Location\DisplayName") & ")"
        End If

        xContactPacket.Value("Tel") = sTel
        xContactPacket.Value("Name") = sName

        ' DisplayTel prefers the location's formatted number and falls back to the raw number for
        ' extensions.
        xContactPacket.Value("DisplayTel") = xContactPacket.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            xContactPacket.Value("DisplayName") = sName
        Else
            xContactPacket.Value("DisplayName") = xContactPacket.Value("Location\DisplayName")
        End If

        Exit Sub
err_:
        DealError(Err.Description & " @ LocalAddContact")
        Resume Next
    End Sub

    ''' <summary>
    ''' Like LocalAddContact, but also uses directory names and departments and remembers names seen
    ''' for a number.
    ''' </summary>
    Public Sub FirstAddContact(ByVal xPacket As UCClient.dbPacket, ByVal sType As String)
        ' Errors are reported to DealError and execution continues with the next statement.
        On Error GoTo err_
        Dim sTel As String
        Dim sName As String
        Dim xContactPacket As UCClient.dbPacket
        Dim sDepartment As String
        Dim sDir As String

        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")
        sDepartment = ""

        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        If Len(sTel) = 0 Then Exit Sub

        ' A "+" in the number becomes "_" in the directory key, so "+4420" is looked up as
        ' "Dev_4420" or "Tmp_4420".
        sDir = Replace(sTel, "+", "_")

        xContactPacket = xPacket.SubPacket("Call\" & sType & "Contact", True)
        ' A directory entry supplies both name and department and wins over the name in the
        ' packet. Otherwise a name seen in the packet is kept under "Tmp" for later calls, and a
        ' call arriving without a name reuses the one kept there.
        If Len(m_Directory.Value("Dev" & sDir & "\Name")) > 0 Then
            sName = m_Directory.Value("Dev" & sDir & "\Name")
            sDepartment = m_Directory.Value("Dev" & sDir & "\Department")
        Else
            If Len(sName) > 0 Then
                m_Directory.Value("Tmp" & sDir) = sName
            Else
                sName = m_Directory.Value("Tmp" & sDir)
            End If
        End If

        ' Only digits are counted here, whereas LocalAddContact compares the raw length including
        ' "+" and separators.
        If Len(DigitsOnly(sTel, False)) > m_MaxExtLength Then
            ' Numbers beginning with "*" or "#" and addresses containing "@" are not treated as
            ' external, even when they have enough digits.
            If (InStr("*#", Left(sTel, 1)) = 0) And (InStr(sTel, "@") = 0) Then
                xContactPacket.Value("ClassType") = "CE"
                xContactPacket.Value("External") = "1"
                xContactPacket.SubPacket("Location", True) = Areas.GetLocation(sTel, m_LocationId, True)
                If Len(sName) = 0 Then sName = "(" & xContactPacket.Value("Location\DisplayName") & ")"
                ' When the location has no display name, the empty brackets "()" are replaced by
                ' the translated "Unknown" in brackets.
                If sName = "()" Then sName = "(" & QT("Unknown", False, "", "") & ")"
            End If
        End If

        xContactPacket.Value("Tel") = sTel
        xContactPacket.Value("Name") = sName
        ' Department is always written and is left empty when the directory had no entry for the
        ' number.
        xContactPacket.Value("Department") = sDepartment
        xContactPacket.Value("DisplayTel") = xContactPacket.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            xContactPacket.Value("DisplayName") = sName
        Else
            xContactPacket.Value("DisplayName") = xContactPacket.Value("Location\DisplayName")
        End If

        Exit Sub
err_:
        DealError(Err.Description & "  @  dev.FirstAddContact")
        Resume Next
    End Sub

#End Region

End Class
