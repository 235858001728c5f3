' Stand-in for the servers devSip talks HTTP to, on 127.0.0.1:
'   WebServer.exe <port> [data.json]
' serving from the data file, which it reads at start and writes back when contacts change:
'   cloud contacts   <any path>/access_token, <any path>/contacts[/<id>][?number=…|?who=…]
'   Telency          <any path>/gettoken, <any path>/getsipcredentials
'   BroadSoft        <any path>/v2.0/user/<user>/profile/device, and the device profiles ("files")
' "{port}" in the data stands for the port it listens on.
Module Program
    Private m_Data As JObject
    Private m_DataFile As String
    Private m_Port As String
    Private ReadOnly m_Tokens As New Dictionary(Of String, String)

    Sub Main(args As String())
        m_Port = If(args.Length > 0, args(0), "8090")
        m_DataFile = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json"))
        m_Data = JObject.Parse(File.ReadAllText(m_DataFile).Replace("{port}", m_Port))
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & m_Port & "/")
        oListener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & m_Port & "/")
        Do
            Dim ctx As HttpListenerContext = oListener.GetContext()
            Try
                Serve(ctx)
            Catch ex As Exception
                Reply(ctx, 500, Errors(ex.Message))
            End Try
        Loop
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, iStatus As Integer, oBody As Object, Optional sType As String = "application/json")
        Dim b() As Byte = Encoding.UTF8.GetBytes(If(TypeOf oBody Is JToken, CType(oBody, JToken).ToString(Newtonsoft.Json.Formatting.None), CStr(oBody)))
        ctx.Response.StatusCode = iStatus
        ctx.Response.ContentType = sType
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
        Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " " & iStatus)
    End Sub

    ''' <summary>{"errors": [["message"]]}</summary>
    Private Function Errors(sMessage As String) As JObject
        Dim oList As New JArray
        oList.Add(New JArray(sMessage))
        Return New JObject(New JProperty("errors", oList))
    End Function

    ''' <summary>The user and password of a Basic Authorization header, or Nothing.</summary>
    Private Function Basic(ctx As HttpListenerContext) As String()
        Dim sAuth As String = ctx.Request.Headers("Authorization")
        If sAuth Is Nothing OrElse Not sAuth.StartsWith("Basic ") Then Return Nothing
        Return Encoding.UTF8.GetString(Convert.FromBase64String(sAuth.Substring(6))).Split({":"c}, 2)
    End Function

    Private Function User(sName As String, sPassword As String) As JObject
        Dim oUser As JObject = m_Data("users")(If(sName, ""))
        Return If(oUser IsNot Nothing AndAlso CStr(oUser("password")) = sPassword, oUser, Nothing)
    End Function

    Private Sub Serve(ctx As HttpListenerContext)
        Dim sPath As String = ctx.Request.Url.AbsolutePath
        Dim sBody As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
        Dim oBody As JObject = If(sBody.StartsWith("{"), JObject.Parse(sBody), New JObject)
        If sPath.EndsWith("/gettoken") OrElse sPath.EndsWith("/access_token") Then
            Dim oUser As JObject = User(CStr(oBody("username")), CStr(oBody("password")))
            If oUser Is Nothing Then Reply(ctx, 401, Errors("Wrong user name or password")) : Exit Sub
            Dim sToken As String = Guid.NewGuid().ToString("N")
            m_Tokens(sToken) = CStr(oBody("username"))
            Reply(ctx, 200, New JObject(New JProperty(If(sPath.EndsWith("/gettoken"), "token", "access_token"), sToken)))
        ElseIf sPath.EndsWith("/getsipcredentials") Then
            Dim sUser As String = Nothing
            If Not m_Tokens.TryGetValue(CStr(oBody("token")), sUser) Then Reply(ctx, 401, Errors("Invalid token")) : Exit Sub
            Reply(ctx, 200, m_Data("users")(sUser)("sip"))
        ElseIf sPath.Contains("/contacts") Then
            Dim sAuth As String = If(ctx.Request.Headers("Authorization"), "")
            If Not sAuth.StartsWith("Bearer ") OrElse Not m_Tokens.ContainsKey(sAuth.Substring(7)) Then Reply(ctx, 401, Errors("Not logged in")) : Exit Sub
            Contacts(ctx, sPath.Substring(sPath.IndexOf("/contacts") + 9).Trim("/"c), oBody)
        ElseIf sPath.EndsWith("/profile/device") Then
            Dim sUserPass() As String = Basic(ctx)
            Dim sName As String = sPath.Split("/"c).Reverse().Skip(2).First()
            If sUserPass Is Nothing OrElse sUserPass(0) <> sName OrElse User(sName, sUserPass(1)) Is Nothing Then
                ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""xsi""")
                Reply(ctx, 401, "", "text/plain")
                Exit Sub
            End If
            Dim sb As New StringBuilder("<AccessDevices>")
            For Each oDevice As JObject In m_Data("users")(sName)("devices")
                sb.Append("<accessDevice><deviceType>" & Security.SecurityElement.Escape(CStr(oDevice("deviceType"))) & "</deviceType><deviceTypeUrl>" & Security.SecurityElement.Escape(CStr(oDevice("deviceTypeUrl"))) &
                          "</deviceTypeUrl><deviceUserNamePassword><userName>" & CStr(oDevice("userName")) & "</userName><password>" & CStr(oDevice("password")) & "</password></deviceUserNamePassword></accessDevice>")
            Next
            Reply(ctx, 200, sb.Append("</AccessDevices>").ToString(), "application/xml")
        Else
            ' A device profile, for the device's own credentials.
            Dim oFile As JObject = m_Data("files")(sPath)
            If oFile Is Nothing Then Reply(ctx, 404, "", "text/plain") : Exit Sub
            Dim sUserPass() As String = Basic(ctx)
            If sUserPass Is Nothing OrElse sUserPass(0) <> CStr(oFile("userName")) OrElse sUserPass(1) <> CStr(oFile("password")) Then
                ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""dms""")
                Reply(ctx, 401, "", "text/plain")
                Exit Sub
            End If
            Reply(ctx, 200, CStr(oFile("content")), "application/xml")
        End If
    End Sub

    Private Function Digits(sText As String) As String
        Return New String(If(sText, "").Where(Function(c) Char.IsDigit(c)).ToArray())
    End Function

    ''' <summary>The cloud contacts: GET lists (a JSON array), POST saves, DELETE removes.</summary>
    Private Sub Contacts(ctx As HttpListenerContext, sId As String, oBody As JObject)
        Dim oContacts As JArray = m_Data("contacts")
        Dim oContact As JObject = oContacts.Cast(Of JObject)().FirstOrDefault(Function(c) CStr(c("id")) = sId)
        If Len(sId) > 0 AndAlso oContact Is Nothing Then Reply(ctx, 404, Errors("No contact " & sId)) : Exit Sub
        Select Case ctx.Request.HttpMethod
            Case "GET"
                Dim sNumber As String = ctx.Request.QueryString("number"), sWho As String = ctx.Request.QueryString("who")
                Reply(ctx, 200, New JArray(oContacts.Cast(Of JObject)().Where(Function(c)
                    If Len(sId) > 0 Then Return c Is oContact
                    If Len(sNumber) > 0 Then Return {"phone1", "phone2", "phone3"}.Any(Function(f) Len(Digits(CStr(c(f)))) > 0 AndAlso Digits(CStr(c(f))) = sNumber)
                    Return (CStr(c("name")) & " " & CStr(c("company"))).IndexOf(Trim(sWho), StringComparison.OrdinalIgnoreCase) >= 0
                End Function)))
            Case "POST"
                If Len(CStr(oBody("name"))) = 0 Then Reply(ctx, 422, Errors("The name field is required.")) : Exit Sub
                If oContact Is Nothing Then
                    oContact = New JObject(New JProperty("id", CStr(oContacts.Cast(Of JObject)().Select(Function(c) CInt(c("id"))).DefaultIfEmpty(0).Max() + 1)))
                    oContacts.Add(oContact)
                End If
                For Each sField As String In {"name", "company", "phone1", "phone2", "phone3", "address", "town", "postal_code", "email", "website", "notes"}
                    oContact(sField) = If(oBody(sField), "")
                Next
                Save()
                Reply(ctx, 200, oContact)
            Case "DELETE"
                oContacts.Remove(oContact)
                Save()
                Reply(ctx, 200, New JObject)
        End Select
    End Sub

    Private Sub Save()
        File.WriteAllText(m_DataFile, m_Data.ToString().Replace("127.0.0.1:" & m_Port & "/", "127.0.0.1:{port}/"))
    End Sub
End Module
