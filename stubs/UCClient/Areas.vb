' Stand-in for the host's location data (UCClient.dll, module Areas): countries and areas read
' from Areas.lib (SQLite, tables Country and Area) in the host's folder.
Imports Mono.Data.Sqlite

Namespace UCClient

    Public Module Areas
        ''' <summary>The locations added so far, as Loc&lt;AreaId&gt; with Country\… and Area\….</summary>
        Public gLocations As New dbPacket("Locations")
        Private m_Countries As List(Of dbPacket)
        Private m_Areas As List(Of dbPacket)

        Private Function ReadTable(conn As SqliteConnection, sTable As String) As List(Of dbPacket)
            Dim lst As New List(Of dbPacket)
            Using cmd As New SqliteCommand("SELECT * FROM " & sTable, conn), rs As SqliteDataReader = cmd.ExecuteReader()
                While rs.Read()
                    Dim p As New dbPacket(sTable)
                    For i As Integer = 0 To rs.FieldCount - 1
                        p.Value(rs.GetName(i)) = rs(i)
                    Next
                    lst.Add(p)
                End While
            End Using
            Return lst
        End Function

        Private Sub ReadAreas()
            If m_Areas IsNot Nothing Then Exit Sub
            Using conn As New SqliteConnection("Data Source=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Areas.lib"))
                conn.Open()
                m_Countries = ReadTable(conn, "Country")
                m_Areas = ReadTable(conn, "Area")
            End Using
        End Sub

        Private Function Location(oCountry As dbPacket, oArea As dbPacket) As dbPacket
            Dim oLoc As New dbPacket("Location")
            If oCountry IsNot Nothing Then oLoc.SubPacket("Country") = oCountry
            If oArea IsNot Nothing Then oLoc.SubPacket("Area") = oArea
            Return oLoc
        End Function

        ''' <summary>Devices add locations from several threads: each goes in whole, once.</summary>
        Public Sub AddLocation(lAreaId As Long)
            SyncLock gLocations
                ReadAreas()
                If gLocations.HasSubPacket("Loc" & lAreaId) Then Exit Sub
                Dim oArea As dbPacket = m_Areas.Find(Function(a) Val(a.Id) = lAreaId)
                Dim oCountry As dbPacket = If(oArea Is Nothing, Nothing, m_Countries.Find(Function(c) c.Id = oArea.Value("CountryId")))
                gLocations.Append(Location(oCountry, oArea).Clone("Loc" & lAreaId))
            End SyncLock
        End Sub

        ''' <summary>The packet with the longest Code that starts sNumber, or Nothing.</summary>
        Private Function Longest(lst As IEnumerable(Of dbPacket), sNumber As String) As dbPacket
            Dim oBest As dbPacket = Nothing
            For Each p As dbPacket In lst
                Dim sCode As String = p.Value("Code")
                If Len(sCode) > 0 AndAlso sNumber.StartsWith(sCode) AndAlso (oBest Is Nothing OrElse Len(sCode) > Len(oBest.Value("Code"))) Then oBest = p
            Next
            Return oBest
        End Function

        ''' <summary>
        ''' Where sNumber is, seen from the location lLocationId: Country\… and Area\… of its
        ''' longest matching prefixes, DisplayName, and DisplayTel (national form at home).
        ''' </summary>
        Public Function GetLocation(sNumber As String, lLocationId As Long, Optional bFormat As Boolean = True) As dbPacket
            AddLocation(lLocationId)
            Dim oHome As dbPacket
            SyncLock gLocations
                oHome = gLocations.SubPacket("Loc" & lLocationId).Clone("")
            End SyncLock
            Dim sCountry As String = oHome.Value("Country\Code")
            Dim sInt As String = oHome.Value("Country\InternationalAccess")
            Dim sStd As String = oHome.Value("Country\StdAccess")
            Dim sDigits As String = Digits(sNumber)
            Dim sFull As String
            If Left(Trim(sNumber), 1) = "+" Then
                sFull = sDigits
            ElseIf Len(sInt) > 0 AndAlso sDigits.StartsWith(sInt) Then
                sFull = Mid(sDigits, Len(sInt) + 1)
            ElseIf Len(sStd) > 0 AndAlso sDigits.StartsWith(sStd) Then
                sFull = sCountry & Mid(sDigits, Len(sStd) + 1)
            ElseIf Len(sStd) = 0 AndAlso sDigits.StartsWith(sCountry) AndAlso Len(sDigits) > 10 Then
                sFull = sDigits
            ElseIf Len(sDigits) >= 10 Then
                sFull = sCountry & sDigits
            Else
                sFull = oHome.Value("Area\Code", sCountry) & sDigits
            End If
            Dim oCountry As dbPacket = Longest(m_Countries, sFull)
            Dim oArea As dbPacket = If(oCountry Is Nothing, Nothing, Longest(m_Areas.FindAll(Function(a) a.Value("CountryId") = oCountry.Id), sFull))
            Dim oLoc As dbPacket = Location(oCountry, oArea)
            If oCountry Is Nothing Then Return oLoc
            oLoc.Value("DisplayName") = If(oArea Is Nothing, oCountry.Value("Name"), oArea.Value("Name") & If(oCountry.Value("Code") = sCountry, "", ", " & oCountry.Value("Name")))
            oLoc.Value("DisplayTel") = If(oCountry.Value("Code") = sCountry, sStd & Mid(sFull, Len(sCountry) + 1), "+" & sFull)
            Return oLoc
        End Function

        ''' <summary>"+44 (0)20 7946-0000" gives "+442079460000": the "(0)" and all but digits go.</summary>
        Public Function FixInternational(sNumber As String) As String
            Return "+" & Digits(Replace(If(sNumber, ""), "(0)", ""))
        End Function

        Private Function Digits(sNumber As String) As String
            Return New String(If(sNumber, "").Where(AddressOf Char.IsDigit).ToArray())
        End Function
    End Module

End Namespace
