' Moves a device configuration packet (Id, Device, Password) between two text boxes, and fills the
' parent form's mode combo with license choices. SetValues loads a packet and keeps its Id in
' m_Id, so GetValues can return that Id in a fresh packet. SetValuesLic builds the license list
' from registry data or branding text, filters it by the running executable's name, and selects
' the allocated license. Each method passes errors to DealError and resumes at the next statement.
Imports System.Data.OleDb
Imports UCClient

Public Class ConfigControl2
    Public m_Device As Device = Nothing

    Private m_Config As dbPacket = New dbPacket
    ''' <summary>
    ''' Id from the last SetValues call; GetValues copies it into every new packet because no text
    ''' box holds it.
    ''' </summary>
    Private m_Id As String = ""

    Private m_LocPath As String
    Private m_LocConn As New OleDbConnection

    Class clsLocation
        Public Id As Integer
        Public Code As String
        Public Name As String
        Public Prefix As String

        Public Overrides Function ToString() As String
            ' List entries display as "Code - Name", for example "01 - Main".
            Return Code + " - " + Name
        End Function
    End Class

    Public Function GetValues() As dbPacket
        On Error GoTo ErrorHandler

        GoTo SkipError
ErrorHandler:
        DealError(Err.Description + " @ devSIP.ConfigControl_GetValues")
        Resume Next
SkipError:

        ' A new packet is built on each call, so fields from SetValues other than Id, Device and
        ' Password are not returned.
        m_Config = New dbPacket

        m_Config.Value("Id") = m_Id
        m_Config.Value("Device", True) = Trim(setDevice.Text)
        m_Config.Value("Password", True) = Trim(setPassword.Text)

        GetValues = m_Config
    End Function

    Public Sub SetValues(_Config As dbPacket)
        On Error GoTo ErrorHandler

        GoTo SkipError
ErrorHandler:
        DealError(Err.Description + " @ devSIP.ConfigControl_SetValues")
        Resume Next
SkipError:
        m_Config = _Config
        ' A Nothing argument is replaced by an empty packet so the reads below have something to
        ' read from.
        If m_Config Is Nothing Then
            m_Config = New dbPacket
        End If

        m_Id = m_Config.Value("Id")
        setDevice.Text = m_Config.Value("Device")
        setPassword.Text = m_Config.Value("Password")
    End Sub

    Public Sub SetValuesLic()
        On Error GoTo ErrorHandler

        GoTo SkipError
ErrorHandler:
        DealError(Err.Description & "  @  SetValuesLic")
        Resume Next
SkipError:

        Dim ctl As System.Windows.Forms.ComboBox
        On Error Resume Next
        ' Late-bound lookup: if the parent form has no cmbmode, the error is ignored, ctl stays
        ' Nothing and the sub exits.
        ctl = CObj(ParentForm).cmbmode
        On Error GoTo ErrorHandler

        If ctl Is Nothing Then
            Exit Sub
        End If

        Dim combo As String = ""

        Dim LicAll As String = My.Computer.Registry.GetValue(m_Device.RegistryKey(), "Data", "")
        Dim Config As dbPacket
        Dim licensedP As String = ""
        Dim LA As String = ""

        ' Registry license data is used only when the stored value equals EncodeHash of it;
        ' otherwise the branding default list applies.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", "") = EncodeHash(LicAll) Then
            LicAll = DecodeText(LicAll)
            ' Keeps only the text before the first ":#:". The appended marker guarantees a match,
            ' so "A:#:B" gives "A" and "A" also gives "A".
            LicAll = Strings.Left(LicAll, InStr(LicAll & ":#:", ":#:") - 1)
            If Len(LicAll) <> 0 Then
                Config = UCDatabase.StringToPacket(LicAll)
                For Each p As dbPacket In Config.SubPacket("Licenses").SubPackets
                    licensedP = licensedP & "," & p.InnerText
                Next
                ' Drops the leading comma that the loop adds before the first entry.
                licensedP = Mid(licensedP, 2)
                LA = Config.Value("LicenseAllocated", "")
            Else
                GoTo DefaultLicenses
            End If
        Else
DefaultLicenses:
            licensedP = m_Device.m_Branding2.GetText("ClientLicenses", "CLIENT,CRM")
        End If

        ' combo is set only for the names listed here. Any other name leaves it empty, so no
        ' license matches.
        Select Case UCase(My.Application.Info.AssemblyName)           ' Check against compiled executable name
            Case "CONNECT", "COMMUNICATOR", "PHONE"
                combo = "CLIENT,PRESENCE,CRM"
            Case "OPERATOR"
                combo = "OPERATOR"
            Case "PRESENCEVIEW"
                combo = "PRESENCE"
            Case "INTEGRATOR"
                combo = "PRESENCE,CRM"
        End Select

        ctl.Items.Clear()

        For Each s As String In licensedP.Split(","c)
            ' Case-insensitive substring test: "CRM" is found in "CLIENT,PRESENCE,CRM", and the
            ' nonzero position counts as True.
            If InStr(combo, s, CompareMethod.Text) Then
                Dim l As New dbPacket
                l.Value("Name") = m_Device.m_Branding2.GetText("License-" & s, s)
                l.Value("Id") = s
                l.ToStringName = "Name"
                ctl.Items.Add(l)
            End If
        Next

        ' If nothing matched, a single "No license" entry with Id NONE is added, and LA is set to
        ' NONE so that entry is selected.
        If ctl.Items.Count = 0 Then
            Dim l As New dbPacket
            l.Value("Name") = QT("No license")
            l.Value("Id") = "NONE"
            l.ToStringName = "Name"
            ctl.Items.Add(l)
            LA = "NONE"
        End If

        SetComboId(ctl, LA)
        If ctl.SelectedIndex = -1 Then
            ctl.SelectedIndex = 0
        End If
        ' The combo is locked when only one choice exists.
        ctl.Enabled = (ctl.Items.Count > 1)
    End Sub

End Class
