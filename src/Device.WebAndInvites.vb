Imports UCClient.Interfaces
Imports UCClient
Imports System.IO
Imports System.Net
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Xml
Imports devSip.PortSIP
Imports System.ComponentModel

Partial Public Class Device
    Implements IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts
    Implements IDeviceVideo
    Implements SIPCallbackEvents




    ''' <summary>
    ''' Sends an authenticated GET and parses the body into a dbPacket with
    ''' UCDatabase.StringToPacket. Redirects are followed by hand: one 302 hop is re-requested with
    ''' the same credentials, and any other status is read as it is. An error is logged with this
    ''' method's tag, and execution resumes at the statement after the one that failed.
    ''' </summary>
    Public Function GetRequest(ByVal sUrl As String, sUser As String, sPass As String) As dbPacket
        On Error GoTo errorhandler

        Dim vHttp As HttpWebRequest
        Dim vStream As Stream
        Dim vResponse As HttpWebResponse
        Dim vReader As StreamReader
        Dim vEncoding As System.Text.Encoding
        Dim oCredentials As NetworkCredential = New NetworkCredential(sUser, sPass)
        vHttp = HttpWebRequest.Create(sUrl)
        vHttp.Method = "GET"
        vHttp.Credentials = oCredentials
        ' Automatic redirects are off so the credentials can be attached again to the Location
        ' target below.
        vHttp.AllowAutoRedirect = False

        'Get response
        vResponse = vHttp.GetResponse()
        ' A missing response gives an empty packet, not Nothing, so callers can read values
        ' without a null check.
        If vResponse Is Nothing Then Return New dbPacket
        If vResponse.StatusCode = HttpStatusCode.Found Then
            ' The Location header is used as given, and the first response is closed before the
            ' second request is sent.
            vHttp = HttpWebRequest.Create(vResponse.Headers("Location"))
            vResponse.Close()
            vHttp.Method = "GET"
            vHttp.Credentials = oCredentials
            vResponse = vHttp.GetResponse()
        End If
        'Open stream
        vStream = vResponse.GetResponseStream
        ' get encoding
        vEncoding = Encoding.GetEncoding(0)
        ' The system default ANSI encoding is used to read the body, except that code page 1252 is
        ' swapped for 28591.
        If vEncoding.CodePage = 1252 Then vEncoding = Encoding.GetEncoding(28591)
        'Get string response
        vReader = New StreamReader(vStream, vEncoding)
        Dim vString As String = vReader.ReadToEnd()
        'Close streams
        vReader.Close()
        vStream.Close()
        vResponse.Close()
        Return UCDatabase.StringToPacket(vString)
' Because of Resume Next, each failing step is logged here and skipped, so later steps still run.
errorhandler:
        Common.DealError(Err.Description & "  @  devSIP.GetRequest")
        Resume Next
    End Function

    ''' <summary>
    ''' Sends sData as a UTF-8 JSON body to sUrl with the given method and turns the reply into a
    ''' dbPacket. A body that starts with "{" goes through JsonToPacket. An empty body becomes a
    ''' packet holding only the status, for example a 401 with no body gives
    ''' "Response=401,Error=Unauthorized". Any other text goes through StringToPacket. GetResponse
    ''' is used so that non-2xx replies still have their body read.
    ''' </summary>
    Public Function JsonRequest(ByVal sUrl As String, ByVal sMethod As String, ByVal sData As String) As dbPacket
        ' The error handler fills this, so the 404 fallback packets carry the last error text. For
        ' example, if GetRequestStream throws, its description is recorded, vStream stays Nothing,
        ' and the result is "Response=404,Error=<description>".
        Dim sErrorMessage As String = ""
        On Error GoTo errorhandler

        Dim vHttp As System.Net.HttpWebRequest
        Dim vStream As Stream
        Dim vResponse As WebResponse
        Dim vReader As StreamReader
        Dim vBytes() As Byte
        Dim vString As String


        Dim oData As New dbPacket
        vHttp = System.Net.WebRequest.Create(sUrl)
        vHttp.Method = UCase(sMethod)
        vBytes = System.Text.Encoding.UTF8.GetBytes(sData)
        ' The length is the UTF-8 byte count, not the character count, so multi-byte characters
        ' are counted correctly.
        vHttp.ContentLength = vBytes.Length
        vHttp.ContentType = "application/json"
        vHttp.Accept = "application/json"
        ' The method was upper-cased above, so "get" in any case also skips writing a body.
        If vHttp.Method <> "GET" Then
            vStream = vHttp.GetRequestStream()
            If vStream Is Nothing Then Return New dbPacket("Packet", "Response=404,Error=" & sErrorMessage)
            vStream.Write(vBytes, 0, vBytes.Length)
            vStream.Close()
        End If
        'Get response
        vResponse = GetResponse(vHttp)

        If vResponse Is Nothing Then Return New dbPacket("Packet", "Response=404,Error=" & sErrorMessage)
        'Open stream
        vReader = New System.IO.StreamReader(vResponse.GetResponseStream())
        vString = vReader.ReadToEnd()
        'Close streams
        vReader.Close()
        ' The status and description are taken before the response is closed, because they are
        ' needed for the empty-body packet below.
        Dim iStatusCode As Integer = CType(vResponse, HttpWebResponse).StatusCode
        Dim sStatusDescription As String = CType(vResponse, HttpWebResponse).StatusDescription
        vResponse.Close()

        ' Only a body whose first character is "{" is treated as JSON. A JSON array or a body with
        ' leading whitespace goes to StringToPacket instead.
        If Left(vString, 1) = "{" Then
            Return JsonToPacket(vString)
        ElseIf Len(vString) = 0 Then
            Return New dbPacket("Packet", "Response=" & iStatusCode & ",Error=" & sStatusDescription)
        End If

        oData = UCDatabase.StringToPacket(vString)
        ' A Title containing " 403 " with spaces on both sides, such as "HTTP 403 Forbidden", sets
        ' Response to "403" so callers can test one value.
        If InStr(oData.Value("Title"), " 403 ") > 0 Then oData.Value("Response") = "403"
        Return oData
errorhandler:
        sErrorMessage = Err.Description
        Common.DealError(sErrorMessage & " @ JsonRequest")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the response for any HTTP status. A WebException for a non-2XX reply carries the
    ''' response object. For failures with no reply, ex.Response is Nothing, and any other exception
    ''' is swallowed, so callers must check for Nothing.
    ''' </summary>
    Public Function GetResponse(ByVal req As HttpWebRequest) As HttpWebResponse
        Dim resp As WebResponse = Nothing
        Try
            resp = req.GetResponse()
        Catch ex As WebException
            ' A WebException will be thrown if a non 2XX
            ' status code is returned.  Catch it here and
            ' grab the response object from the exception.
            resp = ex.Response
        Catch ex As Exception
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Json.NET wraps the object's properties as child elements of a root named "Packet", so
    ''' {"Response":"200"} becomes
    ''' &lt;Packet&gt;&lt;Response&gt;200&lt;/Response&gt;&lt;/Packet&gt;, which dbPacket can
    ''' address by path.
    ''' </summary>
    Public Function JsonToPacket(ByVal sJson As String) As dbPacket
        On Error GoTo errorhandler
        Dim xmlDoc As XmlDocument = JsonConvert.DeserializeXmlNode(sJson, "Packet")
        Return New dbPacket(xmlDoc.DocumentElement)
errorhandler:
        Common.DealError(Err.Description & "  @  JsonToPacket")
        Resume Next
    End Function

    ''' <summary>
    ''' Checks that the id is given and names a known connection, then hands the work off as a
    ''' VideoStart event carrying the id. Because of that it returns PENDING, not SUCCESS.
    ''' </summary>
    Public Function BeginVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
        On Error GoTo errorhandler
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Dim vConnection As Connection = GetConnection(ConnectionId)
        If vConnection Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Dim vParams As New dbPacket
        vParams.Value("Id") = ConnectionId
        PostEvent("VideoStart", vParams)
        Return New dbResult("PENDING")
errorhandler:
        Common.DealError(Err.Description & "  @  devSIP.BeginVideo")
        Resume Next
    End Function

    ''' <summary>
    ''' Video stop is not implemented for this device, so every call reports COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function EndVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' Posts the user id, licence, config and version fields to the licensing service and returns
    ''' the parsed reply. If no body comes back, it falls back to the cached Data registry value.
    ''' That value is accepted only when its EncodeHash matches the hash kept under a second
    ''' registry key. A fresh reply is cached as EncodeText(xml &amp; ":#:" &amp; id) together with
    ''' its hash.
    ''' </summary>
    Friend Function ServiceCheck() As dbResult
        Dim sErrorMessage As String = ""
        On Error GoTo errorhandler

        Dim vString As String
        Dim r As dbPacket

        ' The id is created once per user and kept in the registry, so later checks and
        ' ServiceRelease send the same UserId.
        Dim sId As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Formatter", "", "")
        If Len(sId) = 0 Then
            sId = Common.GetGuid()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Formatter", "", sId)
        End If

        Dim WC As WebClient = New WebClient()
        Dim PostData As NameValueCollection = New NameValueCollection

        PostData.Add("UserId", sId)
        PostData.Add("License", m_Config.Value("LicenseRequired", "SOFTPHONE"))
        PostData.Add("PartnerId", m_Branding2.GetText("PartnerId", ""))
        PostData.Add("Server", m_Config.Value("Server"))
        PostData.Add("LocationCountry", m_Config.Value("LocationCountry"))
        PostData.Add("LocationArea", m_Config.Value("LocationArea"))
        PostData.Add("Serial", My.Computer.Registry.GetValue(RegistryKey, "Serial", ""))

        PostData.Add("Version", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
        PostData.Add("Revision", My.Application.Info.Version.Revision)
        Dim responseBody() As Byte = WC.UploadValues("https://www.licensing.example/servicecheck.ws", PostData)

        ' responseBody stays Nothing when UploadValues fails and the handler resumes.
        ' sErrorMessage then holds the handler's message, which the TIMEOUT result carries.
        If responseBody Is Nothing Then
            vString = My.Computer.Registry.GetValue(RegistryKey, "Data", "")
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", "") = Common.EncodeHash(vString) Then
                vString = Common.DecodeText(vString)
                ' Cutting at ":#:" removes the appended user id, leaving the packet XML that was
                ' cached.
                vString = Left(vString, InStr(vString, ":#:") - 1)
                r = UCDatabase.StringToPacket(vString)
                Return New dbResult("SUCCESS", r)
            Else
                Return New dbResult("FAILURE", "TIMEOUT", sErrorMessage)
            End If
        Else
            r = UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(responseBody))
        End If

        vString = Common.EncodeText(r.OuterXml & ":#:" & sId)

        ' The registry is written only when the encoded text or its hash differs, so an unchanged
        ' licence causes no writes. The two values are kept as a matching pair for the offline
        ' check above.
        If vString <> My.Computer.Registry.GetValue(RegistryKey, "Data", "") Then
            My.Computer.Registry.SetValue(RegistryKey, "Data", vString)
        End If
        If Common.EncodeHash(vString) <> My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", "") Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", Common.EncodeHash(vString))
        End If
        ' Any Errors\Error text turns the reply into a NOPERMISSION failure. The text is copied
        ' into Description so callers can show it.
        If Len(r.Value("Errors\Error")) > 0 Then
            r.Value("ErrorCode") = "NOPERMISSION"
            r.Value("Description") = r.Value("Errors\Error")
            AppendLog("License fail: " & r.Value("Errors\Error"))
            Return New dbResult("FAILURE", r)
        Else
            AppendLog("License: " & r.Value("LicenseAllocated"))
        End If

        Return New dbResult("SUCCESS", r)
errorhandler:
        ' The listed codes get user-facing connectivity messages with a <1> placeholder. Any other
        ' error is logged with its description. Execution then resumes, and the message reaches
        ' the caller through the TIMEOUT result.
        Select Case Err.LastDllError
            Case 10060
                sErrorMessage = "<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer."
            Case 11004
                sErrorMessage = "<1> has no internet access. Please check your internet connection."
            Case 11001
                sErrorMessage = "<1> has no internet access. Please check your internet connection."
            Case Else
                sErrorMessage = Err.Description
                Common.DealError(sErrorMessage & "  @  ServiceCheck")
        End Select
        Resume Next
    End Function

    ''' <summary>
    ''' Tells the licensing service to release this installation, using the same form as
    ''' ServiceCheck plus Release=1. Server is taken from "Ip" and no License field is sent. After a
    ''' reply from the service, a new user id is stored, so the next ServiceCheck presents itself as
    ''' a new user, and the cache is rewritten with that id.
    ''' </summary>
    Friend Function ServiceRelease() As dbResult
        Dim sErrorMessage As String = ""
        On Error GoTo errorhandler

        Dim vString As String

        Dim sId As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Formatter", "", "")
        Dim WC As WebClient = New WebClient()
        Dim PostData As NameValueCollection = New NameValueCollection

        PostData.Add("UserId", sId)
        PostData.Add("PartnerId", m_Branding2.GetText("PartnerId", ""))
        PostData.Add("Server", m_Config.Value("Ip"))
        PostData.Add("LocationCountry", m_Config.Value("LocationCountry"))
        PostData.Add("LocationArea", m_Config.Value("LocationArea"))
        PostData.Add("Serial", My.Computer.Registry.GetValue(RegistryKey, "Serial", ""))

        PostData.Add("Version", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
        PostData.Add("Revision", My.Application.Info.Version.Revision)
        PostData.Add("Release", "1")
        Dim responseBody() As Byte = WC.UploadValues("https://www.licensing.example/servicecheck.ws", PostData)

        Dim r As dbPacket = Nothing
        ' The offline fallback returns before the id is replaced, so a release that reaches no
        ' server keeps the old id.
        If responseBody Is Nothing Then
            vString = My.Computer.Registry.GetValue(RegistryKey, "Data", "")
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", "") = Common.EncodeHash(vString) Then
                vString = Common.DecodeText(vString)
                vString = Left(vString, InStr(vString, ":#:") - 1)
                r = UCDatabase.StringToPacket(vString)
                Return New dbResult("SUCCESS", r)
            Else
                Return New dbResult("FAILURE", "TIMEOUT", sErrorMessage)
            End If
        Else
            r = UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(responseBody))
        End If

        ' The new id is stored before the cache is re-encoded, so the cached text ends with the id
        ' that will be sent next time.
        sId = Common.GetGuid()
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Formatter", "", sId)

        vString = Common.EncodeText(r.OuterXml & ":#:" & sId)

        If vString <> My.Computer.Registry.GetValue(RegistryKey, "Data", "") Then
            My.Computer.Registry.SetValue(RegistryKey, "Data", vString)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", Common.EncodeHash(vString))
        End If
        If Len(r.Value("Errors\Error")) > 0 Then
            vString = m_Config.Value("LicenseRequired", "NONE")
            r.Value("ErrorCode") = "NOPERMISSION"
            ' The description appends the branding text for the required licence. For
            ' LicenseRequired "SOFTPHONE" it looks up "LICENSE-SOFTPHONE" and falls back to
            ' "SOFTPHONE".
            r.Value("Description") = r.Value("Errors\Error") & " (" & m_Branding2.GetText("LICENSE-" & vString, vString) & ")"
            Return New dbResult("FAILURE", r)
        End If
        Return New dbResult("SUCCESS", r)
errorhandler:
        Select Case Err.LastDllError
            Case 10060
                sErrorMessage = "<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer."
            Case 11004
                sErrorMessage = "<1> has no internet access. Please check your internet connection."
            Case 11001
                sErrorMessage = "<1> has no internet access. Please check your internet connection."
            Case Else
                sErrorMessage = Err.Description
                Common.DealError(sErrorMessage & "  @  ServiceRelease")
        End Select
        Resume Next
    End Function


    ''' <summary>
    ''' Returns a display name for a number at once from the m_Names cache, which uses key
    ''' "n"&amp;tel for the name and "i"&amp;tel for the id. For tel 1234 these are "n1234" and
    ''' "i1234". It then queues a contact lookup that can update the call later. sId is filled from
    ''' the cache, or with "" when nothing is cached.
    ''' </summary>
    Public Function GetName(sConnId As String, sType As String, sTel As String, sName As String, ByRef sId As String) As String

        On Error GoTo errorhandler
        ' A name beginning with "+" is treated as a bare number and dropped, so the cached name is
        ' used if there is one.
        If Left(sName & "x", 1) = "+" Then sName = ""
        Dim sTestName As String = m_Names.Value("n" & sTel, sName)
        sId = m_Names.Value("i" & sTel, "")
        If m_DevUc Is Nothing Then Return sTestName
        ' The array order (connection, type, tel) must match the indexes read in GetName_Async.
        ThreadPool.QueueUserWorkItem(AddressOf GetName_Async, New Object() {sConnId, sType, sTel})
        Return sTestName
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.GetName")
        Resume Next
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread and searches contacts by telephone. On a hit it builds an
    ''' update under Call\&lt;sType&gt;Contact from the first result and caches its display name
    ''' under "n"&amp;tel, so the next GetName returns it at once. It then posts an UPDATE for the
    ''' connection. When there is no hit, nothing is posted.
    ''' </summary>
    Public Sub GetName_Async(state As Object)
        Dim sConnId As String
        Dim sType As String
        Dim sTel As String

        On Error GoTo errorhandler
        sConnId = state(0)
        sType = state(1)
        sTel = state(2)
        Dim vFilter As New dbFilter("Telephone", sTel)
        Dim r As dbResult = m_DevUc.Search("Contact", vFilter)
        If r.Success AndAlso r.Entities.Count > 0 Then
            Dim p As New dbPacket
            Dim vPacket = r.Entities.Packet.SubPacket(1).Clone
            p.SubPacket("Call\" & sType & "Contact", False) = vPacket
            p.Value("Call\" & sType & "Contact\ForeignId") = vPacket.Id
            p.Value("Call\" & sType & "Contact\ClassType") = "CE"
            p.Value("Call\" & sType & "Contact\Tel") = sTel
            p.Value("Call\" & sType & "Contact\DisplayTel") = sTel
            p.Value("Call\" & sType & "Contact\Name") = vPacket.Value("DisplayName", vPacket.Value("Name"))
            p.Value("Call\" & sType & "Contact\DisplayName") = GetDisplayName(vPacket)
            ' The action keys and command include this device's Id. With Id 7 the path is
            ' Data\d7\Actions\ShowAction, and the command names DeviceId=7 and the contact's id.
            p.Value("Call\" & sType & "Contact\Data\d" & Id & "\Actions\ShowAction\Action") = "DeviceAction(DeviceId=" & Id & ",Action=ShowContact,ContactId=" & vPacket.Id
            p.Value("Call\" & sType & "Contact\Data\d" & Id & "\Actions\ShowAction\Picture") = "Contact16"
            p.Value("Call\" & sType & "Contact\Data\d" & Id & "\Actions\ShowAction\Text") = QT("Show contact")
            m_Names.Value("n" & sTel) = p.Value("Call\" & sType & "Contact\DisplayName")
            PostConnectionEvent(sConnId, "UPDATE", p)
        End If
        Return
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.GetName_Async")
        Resume Next
    End Sub

    Function GetTel(sTel As String) As String
        On Error GoTo errorhandler
        GetTel = Replace(Left(sTel, InStr(sTel & "@", "@") - 1), "sip:", "")
        Exit Function
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.GetTel")
        Resume Next
    End Function

    ''' <summary>
    ''' Left empty; the Integer result is the default 0.
    ''' </summary>
    Public Function onACTVTransferFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onACTVTransferFailure

    End Function

    ''' <summary>
    ''' Left empty; returns 0.
    ''' </summary>
    Public Function onACTVTransferSuccess(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onACTVTransferSuccess

    End Function

    ''' <summary>
    ''' No raw audio processing; returns 0.
    ''' </summary>
    Public Function onAudioRawCallback(callbackObject As IntPtr, sessionId As Integer, callbackType As Integer, data() As Byte, dataLength As Integer, samplingFreqHz As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onAudioRawCallback

    End Function

    ''' <summary>
    ''' If the answered session is the consult leg of a transfer, it joins the held and consult legs
    ''' with attendedRefer and posts nothing. Otherwise it records the SIP message and prefers
    ''' P-Asserted-Identity for the callee. It posts CONNECTED unless the connected connection
    ''' already has this session as its HostId.
    ''' </summary>
    Public Function onInviteAnswered(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String,
                                        audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean, sipMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onInviteAnswered

        On Error GoTo errorhandler
        Dim sTel As String = ""
        Dim sName As String = ""

        ' The transfer ids are kept as strings, so the session id is compared as text.
        If CStr(sessionId) = m_TransferConsultId Then
            m_sdkLib.attendedRefer(CInt(Val(m_TransferHeldId)), CInt(Val(m_TransferConsultId)), m_TransferDest)
            Exit Function
        End If

        ' Cleared first so that a missing message does not leave the previous call's signalling
        ' for the header lookups.
        m_LastSignalling = ""
        If Not sipMessage Is Nothing Then m_LastSignalling = sipMessage.ToString()
        SplitContact(GetHeaderValue("P-Asserted-Identity"), sTel, sName)
        If Len(sTel) > 0 Then
            callee = sTel
            calleeDisplayName = sName
        End If
        Dim vConnection As Connection = GetConnection("", "Connected")
        ' This prevents a second CONNECTED event for a session that is already shown as connected.
        If Not vConnection Is Nothing AndAlso vConnection.Value("HostId") = sessionId Then Exit Function
        PostConnection(sessionId, "CONNECTED", caller, callerDisplayName, callee, calleeDisplayName)
        Exit Function
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.onInviteAnswered")
        Resume Next
    End Function

    Public Function onInviteBeginingForward(callbackIndex As Integer, callbackObject As Integer, forwardTo As String) As Integer Implements PortSIP.SIPCallbackEvents.onInviteBeginingForward

    End Function

    ''' <summary>
    ''' Posts CLEARED for the session. When the held leg of a transfer closes, the consult leg is
    ''' hung up as well.
    ''' </summary>
    Public Function onInviteClosed(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteClosed

        On Error GoTo errorhandler
        PostConnection(sessionId, "CLEARED")

        If sessionId = Val(m_TransferHeldId) Then
            m_sdkLib.hangUp(CInt(Val(m_TransferConsultId)))
        End If

        Return 0
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.onInviteClosed")
        Resume Next
    End Function

    Public Function onInviteConnected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteConnected

        On Error GoTo errorhandler
        ' No CONNECTED event is posted for the consult leg of a transfer; onInviteAnswered handles
        ' that session.
        If CStr(sessionId) <> m_TransferConsultId Then PostConnection(sessionId, "CONNECTED")
        Return 0
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.onInviteClosed")
        Resume Next
    End Function

    ''' <summary>
    ''' A 486 reply becomes BUSY and any other failure becomes DISCONNECTED, and both play the busy
    ''' tone. After a pause the connection is cleared.
    ''' </summary>
    Public Function onInviteFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer, sipMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onInviteFailure
        On Error GoTo errorhandler

        If code = "486" Then
            PostConnection(sessionId, "BUSY")
            PlayBusy(sessionId)
        Else
            PostConnection(sessionId, "DISCONNECTED")
            PlayBusy(sessionId)
        End If
        m_LastSignalling = sipMessage.ToString()
        reason = GetHeaderValue("Reason")
        ' The two-second pause keeps the busy or disconnected state before CLEARED is posted. It
        ' blocks the callback thread for that time.
        Thread.Sleep(2000)
        PostConnection(sessionId, "CLEARED")


        Return 0
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.onInviteFailure")
        Resume Next
    End Function


#Region "Calls"
    ''' <summary>
    ''' Handles a new inbound call. It plays a waiting tone if a call is already connected, or the
    ''' ringing tone otherwise. It posts the connection as RINGING, or as DIALBACK for click-to-dial
    ''' calls.
    ''' </summary>
    Public Function onInviteIncoming(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String,
                                        audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean, sipMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onInviteIncoming
        On Error GoTo errorhandler

        If Len(ConnectedConnectionId) > 0 Then
            PlayWaiting(sessionId)
        Else
            PlayRinging(sessionId)
        End If
        Dim sType As String = "RINGING"

        ' For a display name such as "ClickToDial", caller and callee are swapped and cut to bare
        ' numbers with GetTel. The callee's display name becomes the caller's, and the type
        ' changes to DIALBACK.
        If UCase(Left(callerDisplayName, 11)) = "CLICKTODIAL" Then
            Dim sTemp As String = caller
            caller = GetTel(callee)
            callee = GetTel(sTemp)
            callerDisplayName = calleeDisplayName
            calleeDisplayName = ""
            sType = "DIALBACK"
        End If
        m_LastSignalling = sipMessage.ToString()
        ' The text search ignores case. When the header asks for immediate answer, an Answer
        ' command with a 250 Delay is queued to ConnectionCommandDelay on the thread pool, so this
        ' callback does not wait for it.
        If InStr(GetHeaderValue("Call-Info"), "answer-after=0", CompareMethod.Text) > 0 Then

            Dim vParams As New dbPacket
            vParams.Value("Command") = "Answer(ConnectionId=" & sessionId
            vParams.Value("Delay") = "250"
            ThreadPool.QueueUserWorkItem(AddressOf ConnectionCommandDelay, vParams)

        End If


        ' Only a caller containing "%" is URL-decoded, so plain numbers pass through unchanged.
        If InStr(caller, "%") Then caller = HttpUtility.UrlDecode(caller)

        Dim sContact As String = Nothing
        Dim sContactDisplay As String = Nothing
        Dim sPAI As String = Nothing
        Dim sPAIdisplay As String = Nothing
        SplitContact(GetHeaderValue("Contact"), sContact, sContactDisplay)
        SplitContact(GetHeaderValue("P-Asserted-Identity"), sPAI, sPAIdisplay)

        ' For user agents starting with this prefix, the callee and its display name come from the
        ' Contact header instead.
        If UCase(Left(gUserAgent, 7)) = "SAMSUNG" Then
            callee = sContact
            calleeDisplayName = sContactDisplay
        End If

        PostConnection(sessionId, sType, caller, callerDisplayName, callee, calleeDisplayName)

        Return 0
errorhandler:
        Common.DealError(Err.Description & "  @  basSip.onInviteIncoming")
        Resume Next
    End Function
#End Region

End Class
