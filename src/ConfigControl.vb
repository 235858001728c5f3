Imports System.Windows.Forms
Imports System.Resources
Imports System.Security.Cryptography
Imports System.data
Imports System.IO
Imports System.Text
Imports UCClient

''' <summary>
''' Hosts the settings editor for one device: connection fields (server, device, user, encoded
''' password, proxy, trunk access), a country and area picker fed from the Areas.lib database beside
''' the application, and serial-number licensing kept in the registry under the device's key.
''' SetValues loads a packet into the controls, and GetValues rebuilds the same packet from them.
''' Both use m_Config, which FillAreas and InitLocation also read to restore saved selections.
''' Choosing a country queues FillAreas, which reuses the connection opened by InitLocation, so
''' InitLocation must run first. The Set/Release button switches between REGISTER and RELEASE modes
''' through its Tag, calling the device's licence service and SetValuesLic to refresh the parent
''' form's licence-mode list.
''' </summary>
Public Class ConfigControl
	Inherits System.Windows.Forms.UserControl

	Dim m_SiteId As String = Common.GetGuid(False)
	''' <summary>
	''' Supplies translation (QT), the registry key, branding and the licence service calls, so it
	''' must be assigned before SetValues or any licence action runs.
	''' </summary>
	Public m_Device As Device = Nothing
	''' <summary>
	''' Holds the packet from the last SetValues or GetValues. It is handed to m_Device before each
	''' service call and read for the saved country and area ids.
	''' </summary>
	Dim m_Config As New dbPacket
	Dim m_Id As String = ""
	Dim m_LocPath As String
	''' <summary>
	''' Reopened by InitLocation and reused by FillAreas for each area query.
	''' </summary>
	Dim m_LocConn As New OleDb.OleDbConnection
	''' <summary>
	''' These three fields are copied from the chosen country in GetValues. They keep their last
	''' values, so later saves still write them when no country is selected.
	''' </summary>
	Dim m_CountryId As Integer = 0
	Dim m_IntAccess As String = ""
	Dim m_StdAccess As String = ""
	Dim m_Quit As Boolean = False

	''' <summary>
	''' An 8-character serial gets a check-digit test. Each of the first seven characters is looked
	''' up in the 35-symbol alphabet with weights 1,3,1,3,1,3,1; a character outside it counts 0.
	''' Example: for "1111111?" the sum is 1+3+1+3+1+3+1=13, and 13 mod 35 + 1 = 14, which is "E".
	''' So "1111111E" shows a tick, while any other length clears the icon.
	''' </summary>
	Private Sub lic_TextChanged(sender As Object, e As EventArgs) handles licSerial.TextChanged
		On Error GoTo trap

		If Len(Trim(licSerial.Text)) = 8 Then    'standard serial number
			Dim iCode As Integer
			iCode = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 1, 1), CompareMethod.Text)
			iCode = iCode + (InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 2, 1), CompareMethod.Text) * 3)
			iCode = iCode + (InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 3, 1), CompareMethod.Text))
			iCode = iCode + (InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 4, 1), CompareMethod.Text) * 3)
			iCode = iCode + (InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 5, 1), CompareMethod.Text))
			iCode = iCode + (InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 6, 1), CompareMethod.Text) * 3)
			iCode = iCode + (InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 7, 1), CompareMethod.Text))
			iCode = (iCode Mod 35) + 1
			If iCode = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 8, 1), CompareMethod.Text) Then
				picSerialValid.Image = My.Resources.Resources.Tick16
			Else
				picSerialValid.Image = My.Resources.Resources.Cross16
			End If
		Else
			picSerialValid.Image = Nothing
		End If

		' The Tag sets the mode. In REGISTER mode the box is editable and the button is enabled
		' only while text is present. In any other mode the button becomes Release and the box is
		' locked.
		If licSetRelease.Tag = "REGISTER" Then
			licSerial.Enabled = True
			licSetRelease.Enabled = Len(licSerial.Text) > 0
		Else
			licSetRelease.Text = m_Device.QT("&Release", True, "", "")
			licSetRelease.Image = My.Resources.Resources.Unlicense16
			licSerial.Enabled = False
		End If

	trap:
		' Each handler in this control reports errors through DealError and then resumes at the
		' next statement, so later steps still run after a failure.
		If Err.Number Then DealError(Err.Description & "  @  btnLic_Click") : Resume Next
	End Sub

	Private Sub licSetRelease_Click(sender As Object, e As EventArgs) handles licSetRelease.Click
		On Error GoTo trap

		' The device's registry key holds the Serial and Data values used by both modes.
		Dim sRelString As String = m_Device.RegistryKey
		Dim dbResult As dbResult

		Select Case UCase(licSetRelease.Tag)
			Case "RELEASE"
				If MsgBox(m_Device.QT("Are you sure that you want to release this serial number? This action cannot be reversed.", False, "", ""), _
				MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Critical, m_Device.QT("Registration", False, "", "")) = MsgBoxResult.Ok Then
					Dim V As New dbValues
					m_Device.m_Config = m_Config
					dbResult = m_Device.ServiceRelease
					' On a failed release the stored serial is cleared anyway, and the service's
					' error text is shown with the branded application name substituted.
					If dbResult.Success = False Then
						My.Computer.Registry.SetValue(sRelString, "Serial", "")
						Dim displayName As String = Common.gAppDisplayName
						If (Not m_Device.m_Branding2 Is Nothing) Then displayName = m_Device.m_Branding2.GetText("ApplicationDisplayName", displayName)
						MsgBox(devSIPGlobal.QT(dbResult.ErrorText, False, displayName, ""), MsgBoxStyle.Exclamation, devSIPGlobal.QT("Error", False, "", ""))
					Else
						' Right("000000" & Hex(...), 6) pads the random release code to exactly
						' six hex digits; for example, a value of 255 becomes "0000FF".
						MsgBox(m_Device.QT("Your serial number is:", False, "", "") & " " & licSerial.Text & vbCrLf & _
						m_Device.QT("Your release code is:", False, "", "") & " " & Strings.Right("000000" & Hex(Rnd() * &HFFFFFF), 6) & vbCrLf & vbCrLf & _
						m_Device.QT("You must make a note of these two values if you want to register this serial number again.", False, "", ""), _
						MsgBoxStyle.OkOnly, m_Device.QT("Registration", False, "", ""))
						licSetRelease.Tag = "REGISTER"
						licSetRelease.Text = m_Device.QT("S&et", True, "", "")
						licSerial.Text = ""
						licSerial.Enabled = True

						Dim sHash As String = Common.EncodeHash(m_Device.ApplicationName())

						' Serial, the hash-named value and Data are all cleared before
						' SetValuesLic rebuilds the mode list from what remains in the registry.
						My.Computer.Registry.SetValue(sRelString, "Serial", "")
						My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", sHash, "")
						My.Computer.Registry.SetValue(sRelString, "Data", "")

						SetValuesLic(Nothing)
					End If
				End If
			Case "REGISTER"
				Dim vv As New dbValues
				' Dashes and spaces are removed, so " ABCD-1234 " is stored as "ABCD1234". The
				' serial is written before ServiceCheck runs and is erased again if the check
				' fails.
				licSerial.Text = Replace(Trim(licSerial.Text), "-", "")
				My.Computer.Registry.SetValue(sRelString, "Serial", licSerial.Text)
				m_Device.m_Config = m_Config
				dbResult = m_Device.ServiceCheck()
				If dbResult.Success = False Then
					My.Computer.Registry.SetValue(sRelString, "Serial", "")
					Dim displayName As String = Common.gAppDisplayName
					If (Not m_Device.m_Branding2 Is Nothing) Then displayName = m_Device.m_Branding2.GetText("ApplicationDisplayName", displayName)
					MsgBox(devSIPGlobal.QT(dbResult.ErrorText, False, displayName, ""), MsgBoxStyle.Exclamation, devSIPGlobal.QT("Error", False, "", ""))
				Else
					licSetRelease.Text = m_Device.QT("&Release", True, "", "")
					licSetRelease.Tag = "RELEASE"
					licSerial.Enabled = False
					' The check result carries server settings that SetValuesLic copies into the
					' fields, along with the licence list.
					SetValuesLic(dbResult)
					' Reading the value back detects a registry write that silently failed, which
					' the message attributes to missing administrator rights.
					If My.Computer.Registry.GetValue(sRelString, "Serial", "") <> licSerial.Text Then
						MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), MsgBoxStyle.Exclamation, m_Device.QT("Registration", False, "", ""))
					End If
				End If
		End Select

	trap:
		If Err.Number Then DealError(Err.Description & "  @  licRelease_Click") : Resume Next
	End Sub

	''' <summary>
	''' Turns an unlock code into an 8-character result string, either from fixed codes or by
	''' RC2-decrypting 16 hex digits. It returns True only when that string starts with "UCL" or
	''' "CRM", so the "TAP" branch and unknown prefixes give False.
	''' </summary>
	Function ValidateLicense(ByVal sSerial As String, ByVal sUnlock As String) As Boolean
		On Error GoTo trap

		Dim BuildExpiry As Date
		Dim sResult As String
		Dim sExpiry As String
		Dim sEncode As String
		Dim nExpiry As Integer
		Dim V As New dbValues
		Dim key(7) As Byte, cipherText(7) As Byte, plainText(7) As Byte
		Dim iCount As Integer
		Dim des As RC2 = RC2.Create
		Dim decryptor As ICryptoTransform
		Dim desstream As MemoryStream
		Dim csstream As CryptoStream


		' The registry default value is used, or a fresh GUID when it is absent. Twelve characters
		' at fixed positions are then picked out to supply half of the decryption key.
		sEncode = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", Common.GetGuid(False))
		sEncode = Mid(sEncode, 2, 1) & Mid(sEncode, 4, 1) & Mid(sEncode, 6, 1) & Mid(sEncode, 8, 1) & _
				  Mid(sEncode, 10, 1) & Mid(sEncode, 12, 1) & Mid(sEncode, 15, 1) & Mid(sEncode, 16, 1) & _
				  Mid(sEncode, 18, 1) & Mid(sEncode, 20, 1) & Mid(sEncode, 22, 1) & Mid(sEncode, 25, 1)

		If sUnlock = "0101010101010101" Then
			' Expiry is a day count from the base date plus a grace period, packed as a high
			' character and a low character. Example: 9000 days gives Int(9000/256)=35 and 9000
			' mod 256=40.
			nExpiry = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3
			sResult = "UCL001" & ChrW(Int(nExpiry / 256)) & ChrW(nExpiry Mod 256)
		ElseIf sUnlock = "0303030303030303" Then
			nExpiry = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3
			sResult = "CRM001" & ChrW(Int(nExpiry / 256)) & ChrW(nExpiry Mod 256)
		ElseIf UCase(Mid(sUnlock, 1, 10)) = "FIELDTRIAL" Then
			nExpiry = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 7
			sResult = Mid(sUnlock, 11, 3) & Mid(sUnlock, 14, 3) & ChrW(Int(nExpiry / 256)) & ChrW(nExpiry Mod 256)
		ElseIf sUnlock = "TAPTEPTIPTOPTUP0" Then
			sResult = "TAP032" & Chr(0) & Chr(0)
		Else
			' The 128-bit key is 16 ASCII bytes: the first 8 characters of the serial, padded with
			' "0" when shorter, then 8 characters of sEncode starting at its third.
			des.KeySize = 128
			des.Padding = PaddingMode.None
			des.Key = System.Text.Encoding.ASCII.GetBytes(Mid(sSerial & "0000", 1, 8) + Mid(sEncode, 3, 8))
			des.IV = key
			decryptor = des.CreateDecryptor()

			' Each pair of hex digits becomes one byte, so "0A" becomes 10. The unlock text
			' therefore needs at least 16 hex digits.
			For iCount = 0 To 7
				cipherText(iCount) = Byte.Parse(Mid(sUnlock, iCount * 2 + 1, 2), Globalization.NumberStyles.HexNumber)
			Next

			desstream = New MemoryStream(cipherText)
			csstream = New CryptoStream(desstream, decryptor, CryptoStreamMode.Read)
			' A single 8-byte block is decrypted with no padding, giving exactly the 8 result
			' characters.
			csstream.Read(plainText, 0, 8)

			csstream.FlushFinalBlock()
			sResult = System.Text.Encoding.Default.GetString(plainText)
		End If


		' The result's characters 1–3 name the product, characters 4–6 go to sExpiry, and
		' characters 7–8 are the expiry high and low bytes.
		sExpiry = Mid(sResult, 4, 3)
		' The appended Chr(0) and Chr(5) keep AscW from failing on a short result. A missing high
		' byte reads as 0, and a missing low byte reads as 5.
		nExpiry = (AscW(Mid(sResult, 7, 1) & Chr(0)) * 256) + AscW(Mid(sResult, 8, 1) & Chr(5))

		Select Case Mid(sResult, 1, 3)
			Case "UCL" : sResult = "CLIENT"

			Case "CRM" : sResult = Mid(sResult, 1, 3)
			Case Else
				Return False
		End Select


		' A nonzero day count is turned back into a date by adding it to the base date.
		If nExpiry Then BuildExpiry = DateAdd(DateInterval.Day, nExpiry, #1/1/2000#)
		V("Serial") = Trim(sSerial)
		If BuildExpiry <> Nothing Then sExpiry = Format(BuildExpiry, "yyMMdd")
		Return True
	trap:
		If Err.Number Then DealError(Err.Description & "  @  ValidateLicense") : Resume Next
	End Function

	Public Function GetValues() As dbPacket
		On Error GoTo trap

		' A fresh packet replaces the old one, so keys not written below are dropped.
		m_Config = New UCClient.dbPacket()
		m_Config("Id") = m_Id
		m_Config("Server", True) = Trim(setDomain.Text)
		m_Config("Device", True) = Trim(setDevice.Text)

		m_Config("Username", True) = Trim(setUser.Text)
		m_Config("Password", True) = Common.EncodeText(Trim(setPassword.Text))
		m_Config("Proxy", True) = Trim(setProxy.Text)
		m_Config("TrunkAccess", True) = Trim(setTrunk.Text)

		If locCountry.SelectedItem IsNot Nothing Then
			' The country code is the text before the first space. "44 - Name" gives "44", and the
			' appended space makes "UK" give "UK" when no space exists.
			m_Config("LocationCountry", True) = Mid(locCountry.Text, 1, InStr(locCountry.Text & " ", " ") - 1)
			m_CountryId = locCountry.SelectedItem.id
			m_IntAccess = locCountry.SelectedItem.InternationalAccess
			m_StdAccess = locCountry.SelectedItem.StdAccess
		Else
			' With no country selected, a non-empty branding Country value is saved instead.
			If (Not m_Device.m_Branding2 Is Nothing) AndAlso Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
				m_Config("LocationCountry") = m_Device.m_Branding2.GetText("Country", "")
			End If
		End If

		If locArea.SelectedItem IsNot Nothing Then
			m_Config("LocationAreaId", True) = locArea.SelectedItem.Id
			m_Config("LocationArea", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
		End If

		m_Config("Location", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
		m_Config("LocationCountryId") = m_CountryId
		m_Config("InternationalAccess") = m_IntAccess
		m_Config("StdAccess") = m_StdAccess

		' The mode combo is reached by late binding on the parent form, with errors ignored.
		' Without that form or a selection, LicenseRequired is simply left out.
		On Error Resume Next
		Dim cmbMode As ComboBox = CObj(Me.ParentForm).cmbmode
		m_Config("LicenseRequired") = cmbMode.SelectedItem.Id
		On Error GoTo trap
		Return m_Config
	trap:
		If Err.Number Then DealError(Err.Description & " @ devSIP.ConfigControl_GetValues") : Resume Next
	End Function

	''' <summary>
	''' Controls are filled first and InitLocation runs next. Only then is the area picked, and last
	''' the licence mode is derived from the stored serial.
	''' </summary>
	Public Sub SetValues(ByVal _Config As dbPacket)
		On Error GoTo trap

		m_Config = _Config
		' Nothing is replaced by an empty packet, so every lookup below still works.
		If m_Config Is Nothing Then m_Config = New UCClient.dbPacket()
		m_Id = m_Config("Id")
		setDomain.Text = m_Config("Server")
		setDevice.Text = m_Config("Device")
		setUser.Text = m_Config("Username")
		setPassword.Text = Common.DecodeText(m_Config("Password"))
		setProxy.Text = m_Config("Proxy")
		setTrunk.Text = m_Config("TrunkAccess")
		InitLocation()

		Dim sArea As String = m_Config("LocationAreaId")
		' This selects the saved area right away. FillAreas applies the same id again after it
		' refills the list.
		If Len(sArea) > 0 Then Common.SetComboId(locArea, sArea)

		Dim sRelString As String = m_Device.RegistryKey

		Dim sValue As String = My.Computer.Registry.GetValue(sRelString, "Serial", "")
		' An 8-character stored serial means the device is registered, so the button offers
		' Release. Any other value offers Set.
		licSetRelease.Tag = IIf(Len(sValue) = 8, "RELEASE", "REGISTER")
		licSerial.Text = sValue
		SetValuesLic(Nothing)

	trap:
		If Err.Number Then DealError(Err.Description & " @ devSIP.ConfigControl_SetValues") : Resume Next
	End Sub

	Private Sub locCountry_SelectedValueChanged(sender As Object, e As EventArgs) Handles locCountry.SelectedValueChanged
		On Error GoTo trap
		
		' BeginInvoke defers the area reload until the current selection event has finished on the
		' UI thread.
		BeginInvoke(New Delegate_FillAreas(AddressOf FillAreas))
		
	trap:
		If Err.Number Then DealError(Err.Description & "  @  locCountry_SelectedValueChanged") : Resume Next
	End Sub

	Delegate Sub Delegate_FillAreas()
	''' <summary>
	''' Loads the selected country's geographic areas, sorted by name, into locArea, keeping the
	''' combos disabled while rows are read.
	''' </summary>
	Public Sub FillAreas()
		On Error GoTo trap

		Dim cmd As OleDb.OleDbCommand
		Dim rs As OleDb.OleDbDataReader
		Dim loc As New clsLocation

		loc = CType(locCountry.SelectedItem, clsLocation)
		cmd = New OleDb.OleDbCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & loc.Id & " and not NonGeographic order by Area.Name", m_LocConn)
		rs = cmd.ExecuteReader
		' When no reader is returned, the method exits before any control is disabled.
		If rs Is Nothing Then Exit Sub
		locArea.Enabled = False
		locCountry.Enabled = False
		Dim area As clsLocation
		Dim sArea As String = locArea.Text
		locArea.Text = "..."
		locArea.Text = m_Device.QT("Please wait", False, "", "") & "..."

		locArea.Items.Clear()
		Dim iItemCount As Integer
		Do While rs.Read()
			area = New clsLocation
			area.Id = rs("Id")
			' An area's dialling code is the country prefix plus the area code with the country
			' code's leading characters removed. Example: prefix "0", country "44" and area "4420"
			' give "020".
			area.Code = loc.Prefix & Mid(rs("Code"), Len(loc.Code) + 1)
			area.Name = rs("Name")
			locArea.Items.Add(area)
			iItemCount += 1
			' Pumping messages every tenth row keeps the form responsive during long lists.
			If iItemCount Mod 10 = 0 Then Application.DoEvents()
		Loop
		rs.Close()
		locCountry.Enabled = True
		locArea.Enabled = True

		' The saved area id is tried first, then the text typed before the reload, and finally the
		' first item.
		Dim sAreaId As String = m_Config("LocationAreaId")
		If Len(sAreaId) > 0 Then Common.SetComboId(locArea, sAreaId)
		If locArea.SelectedItem Is Nothing Then locArea.Text = sArea
		If locArea.Items.Count > 0 AndAlso locArea.SelectedIndex = -1 Then locArea.SelectedIndex = 0
		' The area picker and its label are hidden unless there is more than one area to choose
		' from.
		locArea.Visible = locArea.Items.Count > 1
		lLocArea.Visible = locArea.Items.Count > 1

	trap:
		If Err.Number Then DealError(Err.Description & "  @  FillAreas") : Resume Next
	End Sub

	''' <summary>
	''' Reopens Areas.lib from the application folder and fills locCountry, limited to branding
	''' country codes when more than one is listed.
	''' </summary>
	Public Sub InitLocation()
		On Error GoTo trap

		Dim cmd As OleDb.OleDbCommand
		Dim rs As OleDb.OleDbDataReader

		m_LocPath = My.Application.Info.DirectoryPath & "\"
		m_LocConn.Close()
		m_LocConn = New OleDb.OleDbConnection

		' A 64-bit process uses the ACE OLE DB provider, while a 32-bit process uses Jet 4.0 for
		' the same file.
		If Environment.Is64BitProcess Then
			m_LocConn.ConnectionString = "Provider=Microsoft.Ace.Oledb.12.0;Data source=" & m_LocPath & "Areas.lib"
		Else
			m_LocConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & m_LocPath & "Areas.lib"
		End If

		m_LocConn.Open()

		Dim sCountries As String = "*"
		If Not m_Device.m_Branding2 Is Nothing Then sCountries = m_Device.m_Branding2.GetText("Country", "*")

		Dim sWhere As String = ""
		' One positional placeholder is built per comma-separated entry. Example: "44,1" becomes
		' "where Code=? or Code=?" once the trailing " or " (4 characters) is cut.
		For Each sCountry As String In sCountries.Split(",")
			sWhere = sWhere & "Code=? or "
		Next
		' With a single entry, or the default "*", no filter is applied and every country is
		' listed in a fixed drop-down.
		If InStr(sCountries, ",") = 0 Then
			locCountry.DropDownStyle = ComboBoxStyle.DropDownList
			sWhere = ""
		Else
			sWhere = "where " & Strings.Left(sWhere, Len(sWhere) - 4)
		End If

		cmd = New OleDb.OleDbCommand("SELECT * FROM Country " & sWhere & " order by name", m_LocConn)
		If Len(sWhere) > 0 Then
			' Parameters are added in the same order as the placeholders, because OLE DB binds "?"
			' by position.
			For Each sCountry As String In sCountries.Split(",")
				cmd.Parameters.AddWithValue("?", sCountry)
			Next
		End If
		rs = cmd.ExecuteReader
		If rs IsNot Nothing Then
			locCountry.Items.Clear()
			Do While rs.Read()
				Dim loc As New clsLocation
				loc.Id = rs("Id")
				loc.Name = rs("Name") & ""
				loc.Code = rs("Code") & ""
				' Prefix takes the standard access code, except that "1" gives no prefix.
				loc.Prefix = IIf(rs("StdAccess") & "" <> "1", rs("StdAccess") & "", "")
				loc.InternationalAccess = rs("InternationalAccess") & ""
				loc.StdAccess = rs("StdAccess") & ""
				locCountry.Items.Add(loc)
			Loop
			rs.Close()
		End If

		' A saved country id takes priority. A branding value of exactly "1" selects id 221, and
		' otherwise the first listed code is matched by text.
		If Val(m_Config("LocationCountryId")) > 0 Then
			Common.SetComboId(locCountry, Val(m_Config("LocationCountryId")))
		Else
			If sCountries = "1" Then
				Common.SetComboId(locCountry, 221)
			Else
				Common.SetComboText(locCountry, Strings.Left(sCountries, InStr(sCountries & ",", ",") - 1))
			End If
		End If
	trap:
		If Err.Number Then DealError(Err.Description & "  @  InitLocation") : Resume Next
	End Sub

	''' <summary>
	''' Copies non-empty service fields into the controls, then rebuilds the parent form's
	''' licence-mode list.
	''' </summary>
	Sub SetValuesLic(ByVal res As dbResult)
		On Error GoTo trap

		If Not res Is Nothing Then
			If Len(res("AddinInclude")) Then My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Include", res("AddinInclude"))
			If Len(res("Domain")) Then setDomain.Text = res("Domain")
			If Len(res("Proxy")) Then setProxy.Text = res("Proxy")
			If Len(res("User")) Then setUser.Text = res("User")
			If Len(res("Password")) Then setPassword.Text = res("Password")
			If Len(res("Device")) Then setDevice.Text = res("Device")
		End If

		On Error Resume Next
		' Without a parent form that exposes cmbmode, there is nothing more to update.
		Dim cmbMode As ComboBox = CObj(Me.ParentForm).cmbmode
		On Error GoTo trap
		If cmbMode Is Nothing Then Exit Sub

		Dim sLicenses As String = ""
		Dim sLicenseData As String = My.Computer.Registry.GetValue(m_Device.RegistryKey, "Data", "")
		Dim sLicenseAlloc As String = ""
		' Stored licence Data is used only when its hash matches the separately stored value.
		' Otherwise the branding ClientLicenses list (default "SOFTPHONE") applies.
		If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Raze", "", "") = Common.EncodeHash(sLicenseData) Then
			Dim srec As dbPacket
			Dim RecLicenses As String = ""
			sLicenseData = DecodeText(sLicenseData)
			' Only the part before the first ":#:" is parsed as a packet. Its Licenses sub-packets
			' are joined with commas, and LicenseAllocated names the preselected mode.
			sLicenseData = Strings.Left(sLicenseData, InStr(sLicenseData & ":#:", ":#:") - 1)
			If Len(sLicenseData) Then
				srec = UCClient.UCDatabase.StringToPacket(sLicenseData)
				For Each resLicense As dbPacket In srec.SubPacket("Licenses", False).SubPackets
					RecLicenses = RecLicenses & "," & resLicense.InnerText
				Next
				RecLicenses = Mid(RecLicenses, 2)

				sLicenseAlloc = srec("LicenseAllocated", "")
			Else
				RecLicenses = m_Device.m_Branding2.GetText("ClientLicenses", "SOFTPHONE")
			End If

			sLicenses = RecLicenses
		Else
			sLicenses = m_Device.m_Branding2.GetText("ClientLicenses", "SOFTPHONE")
		End If

		cmbMode.Items.Clear()
		For Each sLicense As String In sLicenses.Split(",")
			If InStr(sLicenses, sLicense, CompareMethod.Text) Then
				Dim license As New dbPacket()
				' The display name comes from branding key "License-<id>", falling back to the id
				' itself.
				license("Name") = m_Device.m_Branding2.GetText("License-" & sLicense, sLicense)
				license("Id") = sLicense
				license.ToStringName = "Name"
				cmbMode.Items.Add(license)
			End If
		Next
		' An empty list gets a single "No license" entry with id NONE, and that entry is selected.
		If cmbMode.Items.Count = 0 Then
			Dim license As New dbPacket()
			license("Name") = devSIPGlobal.QT("No license", False, "", "")
			license("Id") = "NONE"
			license.ToStringName = "Name"
			cmbMode.Items.Add(license)
			sLicenseAlloc = "NONE"
		End If

		' If the allocated id is not in the list, the first entry is selected. The combo stays
		' enabled only when there is a real choice.
		SetComboId(cmbMode, sLicenseAlloc)
		If cmbMode.SelectedIndex = -1 Then cmbMode.SelectedIndex = 0
		cmbMode.Enabled = cmbMode.Items.Count > 1
	trap:
		If Err.Number Then DealError(Err.Description & "  @  SetValuesLic") : Resume Next
	End Sub

	''' <summary>
	''' Items for both location combos. ToString shows "Code - Name", or just the name when there is
	''' no code, which is the text that GetValues splits on the first space.
	''' </summary>
	Public Class clsLocation
		Public Id As Integer
		Public Code As String
		Public Name As String
		Public Prefix As String
		Public InternationalAccess As String
		Public StdAccess As String
		Public Overrides Function ToString() As String
			Return Code & IIf(Len(Code) > 0, " - ", "") & Name
		End Function
	End Class

End Class
