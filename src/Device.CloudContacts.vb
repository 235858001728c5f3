' Implements the cloud contact store for Device, plus its event declarations and initialization
' entry point. CloudLoad logs in first: it posts the configured credentials and keeps the returned
' access token in m_CloudKey. Every later call goes through CloudRequest, which adds that token as
' a Bearer header and reports the HTTP status back through sResp. CloudSave, CloudDelete and
' CloudSearch map fields between the local entity packet paths and the cloud's flat JSON names.
' They return a dbResult of SUCCESS or FAILURE based on whether the status is "200".
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Net
Imports System.Text
Imports System.Media
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports UCClient
Imports UCClient.Interfaces


Partial Public Class Device
    Implements IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts
    Implements IDeviceVideo
    Implements PortSIP.SIPCallbackEvents


    ' Cloud contacts

    Public Sub CloudLoad()
        ' The GoTo skips the handler block, so the handler runs only when an error is raised; it
        ' logs the error and Resume Next continues with the statement after the one that failed.
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & "  @  dev.CloudLoad")
        Resume Next
SkipErrorHandler:

        Dim sResp As String = ""
        ' The branded URL wins, and the current m_CloudUrl is kept as the fallback. Relative paths
        ' such as "access_token" are appended to it directly, so the base must carry any trailing
        ' slash.
        m_CloudUrl = m_Branding2.GetText("CloudContactsUrl", m_CloudUrl)

        ' Create the body to log-in
        Dim cxBody As New dbPacket
        cxBody.Value("username") = m_Config.Value("User")
        cxBody.Value("password") = DecodeText(m_Config.Value("Password"))
        cxBody.Value("partner") = m_Branding2.GetText("CloudContacts", "")
        cxBody.Value("mode") = "group"

        ' Send the request
        Dim sBody As String
        ' Clearing the key first means the login request goes out without an Authorization header,
        ' and a failed login leaves no stale token behind.
        m_CloudKey = ""
        ' Only the status "200" counts as a successful login.
        sBody = CloudRequest("access_token", sResp, "POST", cxBody.ToJson(""))
        If sResp = "200" Then
            ' Retrieve the key and use it on subsequent requests
            Dim cxValues As dbPacket = dbPacket.FromJson(sBody)
            ' The token stored here is what CloudRequest sends as "Bearer <token>" on every later
            ' request.
            m_CloudKey = cxValues.Value("access_token")
        End If

    End Sub

    ''' <summary>
    ''' Sends one HTTP request to the cloud and returns the response body as text, or "" when no
    ''' response object is obtained. The numeric status is returned through sResp, for example
    ''' "200". When an error is raised, the handler sets sResp to "400" and execution resumes at the
    ''' next statement.
    ''' </summary>
    Public Function CloudRequest(sUrl As String, ByRef sResp As String, sMethod As String, sBody As String) As String

        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & "  @  dev.CloudRequest")
        sResp = "400"
        Resume Next
SkipErrorHandler:

        Dim req As HttpWebRequest = WebRequest.Create(m_CloudUrl & sUrl)
        ' The system proxy is used with the logged-on user's default credentials.
        req.Proxy = WebRequest.GetSystemWebProxy()
        req.Proxy.Credentials = CredentialCache.DefaultCredentials
        req.Method = sMethod
        If Len(m_CloudKey) > 0 Then req.Headers.Item("Authorization") = "Bearer " & m_CloudKey

        ' A body is written only when one is given, so the DELETE request sends no request stream.
        If Len(sBody) > 0 Then
            ' Set the body
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sBody)
            Dim dataStream As Stream = req.GetRequestStream()
            If dataStream IsNot Nothing Then
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()
            End If
        End If

        ' Get the response
        Dim objResp As HttpWebResponse = CloudGetResponse(req)
        ' When no response is obtained, sResp keeps the value the caller passed in; every caller
        ' here passes "", which never equals "200".
        If objResp Is Nothing Then Return ""

        ' Get the body
        Dim objResponseStream As Stream = objResp.GetResponseStream()
        ' The body is read as UTF-8, as the request body is sent.
        Dim sEncoding As Encoding = Encoding.UTF8
        Dim objStreamReader As StreamReader = New StreamReader(objResponseStream, sEncoding)
        If objStreamReader Is Nothing Then Return ""
        Dim sAnswer = objStreamReader.ReadToEnd
        objStreamReader.Close()
        objResponseStream.Close()
        objResp.Close()

        ' With Option Strict Off, the integer status is converted to a string implicitly, so a
        ' status of 404 becomes "404".
        sResp = CInt(objResp.StatusCode)
        Return sAnswer

    End Function

    ''' <summary>
    ''' Returns the response even for HTTP error statuses. A WebException that carries a response,
    ''' such as a 404, still yields that response, so the caller can read its status and body.
    ''' Nothing is returned only when the exception has no HTTP response. Exceptions of other types
    ''' are not caught here and reach CloudRequest's handler.
    ''' </summary>
    Public Function CloudGetResponse(ByVal wReq As HttpWebRequest) As HttpWebResponse
        Dim wResp As HttpWebResponse = Nothing

        Try
            wResp = wReq.GetResponse()
        Catch ex As WebException
            wResp = TryCast(ex.Response, HttpWebResponse)
            If wResp IsNot Nothing Then
                Return wResp
            End If
        End Try

        Return wResp
    End Function

    Private Function CloudDelete(sType As String, sEntityId As String) As dbResult

        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & " @ dev.CloudDelete")
        Resume Next
SkipErrorHandler:

        ' Delete a contact from the cloud

        ' Send the request
        Dim sResp As String = ""
        ' The entity id goes straight into the path; for example, id "17" sends DELETE to
        ' "contacts/17".
        CloudRequest("contacts/" & sEntityId, sResp, "DELETE", "")
        If sResp = "200" Then
            Return New dbResult("SUCCESS")
        Else
            ' Any status other than 200, including the "400" set by a request error, is reported
            ' as NOROWS.
            Return New dbResult("FAILURE", "NOROWS")
        End If

    End Function

    ''' <summary>
    ''' Creates a contact when sEntityId is empty and updates that contact otherwise; both cases use
    ''' POST.
    ''' </summary>
    Private Function CloudSave(sType As String, sEntityId As String, xValues As dbPacket)

        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & " @ dev.CloudSave")
        Resume Next
SkipErrorHandler:

        ' Save a contact to the cloud

        Dim cxBody As New dbPacket("Entity")
        ' The local nested paths are flattened to the cloud field names; CloudSearch applies the
        ' reverse mapping.
        cxBody.Value("name", True) = xValues.Value("Contact")
        cxBody.Value("company", True) = xValues.Value("Company")
        cxBody.Value("phone1", True) = xValues.Value("Telephone\Phone1")
        cxBody.Value("phone2", True) = xValues.Value("Telephone\Phone2")
        cxBody.Value("phone3", True) = xValues.Value("Telephone\Phone3")
        cxBody.Value("address", True) = xValues.Value("Address\Main\Street")
        cxBody.Value("town", True) = xValues.Value("Address\Main\Town")
        cxBody.Value("postal_code", True) = xValues.Value("Address\Main\PostalCode")
        cxBody.Value("email", True) = xValues.Value("Email")
        cxBody.Value("website", True) = xValues.Value("Web")
        cxBody.Value("notes", True) = xValues.Value("Notes")

        Dim sResp As String = ""
        ' An empty id posts to "contacts", while id "17" posts to "contacts/17".
        Dim sBody = CloudRequest("contacts" & IIf(Len(sEntityId) > 0, "/", "") & sEntityId, sResp, "POST", cxBody.ToJson(""))
        Dim cxValues As dbPacket = dbPacket.FromJson(sBody)
        If sResp = "200" Then
            Return New dbResult("SUCCESS")
        Else
            ' On failure, the value at "Errors1\#1" in the parsed reply is passed along with the
            ' failure.
            Return New dbResult("FAILURE", "NOROWS", cxValues.Value("Errors1\#1"))
        End If

    End Function

    Private Function CloudGetContactData(sType As String, sContactId As String) As dbResult

        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & " @ dev.CloudGetContactData")
        Resume Next
SkipErrorHandler:

        ' This reuses the search with only an Id filter, so the request goes to "contacts/<id>".
        ' The status is kept and only the first entity is returned.
        Dim cxResult As dbResult = CloudSearch("Contact", New dbFilter("Id", sContactId))
        Return New dbResult(cxResult.Value("Result"), cxResult.FirstEntity)

    End Function

    Private Function CloudSearch(sType As String, Filter As dbPacket) As dbResult

        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & "  @  dev.CloudSearch")
        Resume Next
SkipErrorHandler:

        ' Load contacts from the cloud

        Dim sBody As String
        Dim sResp As String = ""
        Dim cxBody As New dbPacket
        ' At most 50 records are read unless the filter sets MaxRows.
        Dim nRecords As Integer = Filter.Value("MaxRows", 50)

        Dim sId As String = Filter.Value("Id")
        ' Who, Where and What are joined with spaces and trimmed; Who "Ann" with the other two
        ' empty gives "Ann".
        Dim sWho As String = Trim(Filter.Value("Who") & " " & Filter.Value("Where") & " " & Filter.Value("What"))
        Dim sTelephone As String = Filter.Value("Telephone")
        Dim cxBeforeFormat As New dbPacket

        ' The filter fields are checked in order Id, then Telephone, then free text. For example,
        ' a filter with both Id and Telephone searches by Id only.
        If Len(sId) > 0 Then
            sBody = CloudRequest("contacts/" & sId, sResp, "GET", cxBody.ToJson(""))
        ElseIf Len(sTelephone) > 0 Then
            ' The number is reduced with DigitsOnly before it is put in the query string.
            sBody = CloudRequest("contacts?number=" & DigitsOnly(sTelephone, False), sResp, "GET", cxBody.ToJson(""))
        Else
            sBody = CloudRequest("contacts?who=" & System.Web.HttpUtility.UrlEncode(sWho), sResp, "GET", cxBody.ToJson(""))
        End If

        ' On any non-200 status, cxBeforeFormat stays empty, so the loop below finds no Data1 and
        ' the result is NODATA.
        If sResp = "200" Then cxBeforeFormat = dbPacket.FromJson(sBody)


        ' Format the answer data as required
        Dim entities As New dbPacket("Result")
        Dim entitiesFound As dbPacket = entities.SubPacket("Entities", True)
        Dim cxAfterFormat As dbPacket
        Dim cxAnswer As dbPacket
        ' Entries are read as Data1, Data2 and so on; the loop stops at the first missing entry or
        ' after nRecords entries.
        For i As Integer = 1 To nRecords

            cxAnswer = cxBeforeFormat.SubPacket("Data" & i, False)
            If Not cxAnswer.Valid Then Exit For

            ' Add the entity to the collection
            cxAfterFormat = New dbPacket("Entity")
            cxAfterFormat.Value("Id") = cxAnswer.Value("Id")
            cxAfterFormat.Value("Contact") = cxAnswer.Value("Name")
            cxAfterFormat.Value("Company") = cxAnswer.Value("Company")
            cxAfterFormat.Value("Telephone\Phone1") = cxAnswer.Value("Phone1")
            cxAfterFormat.Value("Telephone\Phone2") = cxAnswer.Value("Phone2")
            cxAfterFormat.Value("Telephone\Phone3") = cxAnswer.Value("Phone3")
            cxAfterFormat.Value("Address\Main\Street") = cxAnswer.Value("Address")
            cxAfterFormat.Value("Address\Main\Town") = cxAnswer.Value("Town")
            cxAfterFormat.Value("Address\Main\PostalCode") = cxAnswer.Value("Postal_code")
            cxAfterFormat.Value("Email") = cxAnswer.Value("Email")
            cxAfterFormat.Value("Web") = cxAnswer.Value("Website")
            cxAfterFormat.Value("Notes") = cxAnswer.Value("Notes")

            entitiesFound.Append(cxAfterFormat)

        Next

        ' Create & return the result
        If entitiesFound.Count = 0 Then
            Return New dbResult("FAILURE", "NODATA")
        Else
            ' Sorting happens only after all entities are collected, so it does not change which
            ' records fall within the MaxRows limit.
            entitiesFound.Sort("DisplayName", True)
            Return New dbResult("SUCCESS", entities)
        End If

    End Function

    Private WithEvents m_MediaConnectWatcher As System.Management.ManagementEventWatcher
    Public Event PeerEvent As IDevicePeers.PeerEventEventHandler Implements IDevicePeers.PeerEvent
    Public Event VideoEvent As IDeviceVideo.VideoEventEventHandler Implements IDeviceVideo.VideoEvent

    ''' <summary>
    ''' Delegates to InitializeBase. If an error is raised there, the handler logs it and resumes,
    ''' so the function ends without returning that result.
    ''' </summary>
    Public Function Initialize(Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Initialize
        On Error GoTo ErrorHandler
        GoTo SkipErrorHandler
ErrorHandler:
        Common.DealError(Err.Description & " @ Initialize")
        Resume Next
SkipErrorHandler:
        Return InitializeBase(Config)
    End Function

End Class
