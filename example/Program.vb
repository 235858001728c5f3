' The short host example: it does the host's part and no more. It reads the settings file, creates
' devSip.Device through the host's CreateDevice, hands it the settings, initialises and loads it,
' prints every event as one line, then runs the commands read from standard input, one a line:
' a public member of Device and its arguments separated by "|" (an argument holding "=" becomes a
' dbPacket where the member takes one). A WinForms message loop keeps the device's forms working.
Module Program
    Private m_Device As IDevice
    Private ReadOnly m_Ui As New Control
    Private ReadOnly m_Out As New Object

    <STAThread>
    Sub Main(args As String())
        Dim sSettings As String = If(args.FirstOrDefault(Function(a) Not a.StartsWith("-")), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.xml"))
        Dim xSettings As dbPacket = UCDatabase.StringToPacket(File.ReadAllText(sSettings))
        m_Ui.CreateControl()
        m_Device = AccountManagementGlobal.CreateDevice("devSip.dll", "devSip.Device")
        AddHandler m_Device.DeviceEvent, Sub(p) Print("Event", p.OuterXml)
        AddHandler m_Device.PendingEvent, Sub(r) Print("Pending", r.Packet.OuterXml)
        m_Device.SetProperty("Branding", New Branding(xSettings.SubPacket("Branding")))
        m_Device.SetProperty("Branding2", If(xSettings.HasSubPacket("Branding2"), New Branding(xSettings.SubPacket("Branding2")), Nothing))
        m_Device.SetProperty("Translation", New Translation)
        m_Device.SetProperty("Session", New Session)
        m_Device.SetProperty("Audio", xSettings.SubPacket("Audio").Clone(""))
        Print("Initialize", Show(m_Device.Initialize(xSettings.SubPacket("Configuration").Clone(""))))
        Print("Load", Show(m_Device.Load()))
        Dim t As New Thread(AddressOf ReadCommands) With {.IsBackground = True}
        t.Start()
        Application.Run()
        Environment.Exit(0)
    End Sub

    Private Sub Print(sKind As String, sText As String)
        SyncLock m_Out
            Console.WriteLine(sKind & ": " & sText)
        End SyncLock
    End Sub

    Private Function Show(oValue As Object) As String
        If oValue Is Nothing Then Return "(Nothing)"
        If TypeOf oValue Is dbResult Then Return CType(oValue, dbResult).Packet.OuterXml
        If TypeOf oValue Is dbPacket Then Return CType(oValue, dbPacket).OuterXml
        If TypeOf oValue Is Drawing.Image Then Return "Image " & CType(oValue, Drawing.Image).Width & "x" & CType(oValue, Drawing.Image).Height
        If TypeOf oValue Is Control Then Return oValue.GetType().Name
        Return oValue.ToString()
    End Function

    Private Sub ReadCommands()
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing Then Exit Do
            If Len(Trim(sLine)) > 0 Then Print("Result", CStr(m_Ui.Invoke(New Func(Of String)(Function() RunCommand(Trim(sLine))))))
        Loop
        m_Ui.Invoke(New Action(AddressOf Application.Exit))
    End Sub

    ''' <summary>The argument as the parameter's type; Nothing where it does not convert.</summary>
    Private Function Convert(sArg As String, oType As Type, ByRef bTyped As Boolean) As Object
        If oType.IsByRef Then oType = oType.GetElementType()
        bTyped = oType IsNot GetType(String) AndAlso oType IsNot GetType(Object)
        If GetType(dbPacket).IsAssignableFrom(oType) OrElse (oType Is GetType(Object) AndAlso sArg.Contains("=")) Then Return If(Len(sArg) = 0, Nothing, New dbPacket("Packet", sArg))
        Return System.Convert.ChangeType(sArg, oType)
    End Function

    ''' <summary>Calls the member that the arguments fit best: typed parameters win over text.</summary>
    Private Function RunCommand(sLine As String) As String
        Dim iSpace As Integer = (sLine & " ").IndexOf(" "c)
        Dim sName As String = sLine.Substring(0, iSpace)
        Dim sArgs() As String = If(sLine.Length > iSpace, sLine.Substring(iSpace + 1).Split("|"c), New String() {})
        Dim oBest As MethodBase = Nothing, oBestArgs() As Object = Nothing, iBest As Integer = -1
        Dim oCandidates As New List(Of MethodBase)(m_Device.GetType().GetMethods().Where(Function(m) m.Name.Equals(sName, StringComparison.OrdinalIgnoreCase)))
        Dim oProp As PropertyInfo = m_Device.GetType().GetProperties().FirstOrDefault(Function(p) p.Name.Equals(sName, StringComparison.OrdinalIgnoreCase))
        If oProp IsNot Nothing Then oCandidates.Add(oProp.GetGetMethod())
        For Each oMethod As MethodBase In oCandidates
            Dim ps() As ParameterInfo = oMethod.GetParameters()
            If sArgs.Length > ps.Length OrElse sArgs.Length < ps.Count(Function(p) Not p.IsOptional) Then Continue For
            Dim oArgs(ps.Length - 1) As Object, iScore As Integer = 0
            Try
                For i As Integer = 0 To ps.Length - 1
                    Dim bTyped As Boolean
                    oArgs(i) = If(i < sArgs.Length, Convert(sArgs(i), ps(i).ParameterType, bTyped), ps(i).DefaultValue)
                    If i < sArgs.Length AndAlso bTyped Then iScore += 1
                Next
            Catch ex As Exception
                Continue For
            End Try
            If iScore > iBest Then oBest = oMethod : oBestArgs = oArgs : iBest = iScore
        Next
        If oBest Is Nothing Then Return "No member " & sName & " takes " & sArgs.Length & " argument(s)"
        Try
            Return Show(oBest.Invoke(m_Device, oBestArgs))
        Catch ex As TargetInvocationException
            Return "Error: " & ex.InnerException.Message
        End Try
    End Function
End Module
