' Writes the synthetic sample data directory in the formats the library reads. The README section
' "Sample data (data/)" lists each file with its layout and formulas.
' Run from the repo root: dotnet run --project tools/datamaker -- data/
Module DataMaker
    Dim outdir As String
    ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture

    ' wmonr, name, lat, lon, alt, T Jan, T Jul, dew-point depression Jan, Jul, wind speed, prevailing
    ' direction, precipitation per year, its summer share, rain days per year, sunshine hours per
    ' year, their summer share, clearness index, its summer part, station type.
    ReadOnly stations() As String = {
        "66600,Zuerich-Fluntern,47.38,8.57,556,-0.5,17.6,2.5,6.5,2.3,250,1086,0.30,133,1580,0.60,0.40,0.10,3",
        "66310,Bern-Zollikofen,46.99,7.46,553,-1.0,17.5,2.5,6.5,2.4,240,1030,0.25,125,1690,0.58,0.41,0.10,3",
        "66010,Basel-Binningen,47.54,7.58,316,0.5,18.8,2.5,7.0,2.3,240,790,0.30,115,1640,0.58,0.41,0.10,3",
        "66500,Luzern,47.04,8.30,454,-0.4,17.6,2.3,6.2,1.8,260,1170,0.35,135,1460,0.62,0.39,0.10,3",
        "67000,Geneve-Cointrin,46.25,6.13,411,0.8,19.3,2.5,7.5,2.8,220,920,0.10,110,1900,0.55,0.43,0.10,3",
        "67700,Lugano,46.00,8.96,273,2.4,20.8,5.0,6.5,1.6,180,1730,0.45,105,2040,0.40,0.46,0.07,3",
        "66810,St. Gallen,47.43,9.40,776,-1.6,16.3,2.2,6.0,2.6,250,1290,0.40,145,1490,0.55,0.39,0.10,3",
        "108030,Freiburg,48.02,7.83,236,1.3,19.3,2.5,7.0,2.4,200,900,0.25,125,1740,0.58,0.41,0.10,3",
        "109290,Konstanz,47.68,9.19,443,-0.4,18.0,2.3,6.5,2.5,250,830,0.35,130,1640,0.60,0.40,0.10,3",
        "71900,Strasbourg,48.55,7.63,150,0.9,19.0,2.5,7.5,3.0,200,610,0.30,115,1690,0.60,0.40,0.10,3",
        "160800,Milano-Linate,45.43,9.28,103,1.7,23.4,2.5,5.5,1.7,270,940,0.05,85,1920,0.55,0.42,0.09,3",
        "107380,Stuttgart,48.83,9.20,371,0.1,18.4,2.5,7.0,2.9,240,680,0.35,120,1690,0.58,0.40,0.10,3",
        "725620,North Platte,41.12,-100.67,847,-4.8,24.1,6.0,9.0,4.6,200,490,0.75,70,2950,0.30,0.57,0.03,3",
        "724650,Goodland,39.37,-101.69,1124,-2.6,24.3,7.0,11.0,5.4,190,480,0.80,65,3100,0.28,0.59,0.03,3",
        "724510,Dodge City,37.76,-99.97,787,-1.2,26.6,7.0,9.0,6.0,190,570,0.75,70,3120,0.25,0.58,0.03,3",
        "725520,Grand Island,40.96,-98.31,561,-5.4,24.9,5.0,7.0,5.0,190,640,0.70,80,2800,0.30,0.55,0.03,3",
        "724580,Concordia,39.55,-97.65,447,-3.0,26.4,5.0,7.0,5.2,190,760,0.65,80,2900,0.28,0.56,0.03,3",
        "725630,McCook,40.21,-100.59,787,-4.0,24.8,6.0,9.0,4.8,190,530,0.75,72,3000,0.30,0.57,0.03,10"}

    ' SIndexdb, name, lat, lon, alt, izzonedb
    ReadOnly cities() As String = {
        "1001,Winterthur,47.50,8.72,439,-1",
        "1002,Lausanne,46.52,6.63,495,-1",
        "1003,Kearney,40.70,-99.08,652,6"}

    ' Approximate outline of Switzerland, longitude and latitude, clockwise from Basel.
    ReadOnly outline(,) As Single = {
        {7.56, 47.59}, {7.7, 47.54}, {8.23, 47.62}, {8.56, 47.81}, {8.88, 47.66}, {9.18, 47.66},
        {9.56, 47.51}, {9.53, 47.27}, {9.48, 47.05}, {9.87, 47.02}, {10.47, 46.88}, {10.49, 46.62},
        {10.13, 46.43}, {10.14, 46.23}, {9.52, 46.33}, {9.12, 46.24}, {9.03, 45.82}, {8.87, 46.0},
        {8.71, 46.1}, {8.45, 46.17}, {8.42, 46.46}, {8.14, 46.19}, {7.87, 45.92}, {7.04, 45.92},
        {6.8, 46.13}, {6.78, 46.4}, {6.24, 46.31}, {6.17, 46.17}, {5.96, 46.14}, {6.07, 46.47},
        {6.37, 46.69}, {6.47, 46.9}, {6.75, 47.05}, {6.94, 47.23}, {7.0, 47.5}, {7.2, 47.49}, {7.45, 47.46}}

    ' Zonal means of ff, rr, rd, td and sd per zone (Swiss sub-regions first, then zones I polar
    ' to V tropical): mean and seasonal part, which is largest in July.
    ReadOnly zonal(,) As Single = {
        {2.5, -0.3, 100, 30, 12, 2, 4, 7, 140, 70},
        {4.5, -0.8, 45, 15, 12, 2, -6, 10, 110, 100},
        {3.8, -0.6, 70, 20, 12, 1, 4, 7, 140, 90},
        {3.5, -0.5, 65, 15, 8, 1, 8, 8, 220, 80},
        {3.8, 0.4, 25, 15, 4, 2, 9, 5, 290, 40},
        {3.0, 0.3, 150, 50, 14, 4, 22, 1, 190, 30}}

    Sub Main(args() As String)
        outdir = If(args.Length > 0, args(0), "data/")
        If Not outdir.EndsWith("/") Then outdir &= "/"
        Directory.CreateDirectory(outdir)
        MakeClimateDatabase()
        MakeStationDatabase()
        MakeTerrain()
        MakeTurbidity()
        MakeTimezone()
        MakeKliZo()
        MakeSRegRast()
        MakeSatellite()
        MakeZonalMeans()
        MakeCmTable()
        For Each name As String In {"sdkorr.txt", "station_hhor3.txt"}
            File.WriteAllBytes(outdir & name, New Byte() {})
        Next
        For Each mon As String In {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
            File.WriteAllBytes(outdir & "gh_ms8_" & mon & "corr_latlon_eu2.rdm", New Byte() {})
        Next
    End Sub

    ' Seasonal shape: 1 in July, -1 in January (m = 0 for January).
    Function Season(m As Integer) As Double
        Return Cos(2 * PI * (m - 6) / 12)
    End Function

    ' Monthly mean extraterrestrial irradiance on a horizontal plane in W/m² on the mean day of the
    ' month (Klein 1977), declination after Cooper (1969).
    Function H0(lat As Double, m As Integer) As Double
        Dim days() As Integer = {17, 47, 75, 105, 135, 162, 198, 228, 258, 288, 318, 344}
        Dim dec As Double = 23.45 * Sin(2 * PI * (284 + days(m)) / 365) * PI / 180
        Dim phi As Double = lat * PI / 180
        Dim x As Double = -Tan(phi) * Tan(dec)
        Dim ws As Double = If(x <= -1, PI, If(x >= 1, 0, Acos(x)))
        Dim e0 As Double = 1 + 0.033 * Cos(2 * PI * days(m) / 365)
        Return 1367 / PI * e0 * (Cos(phi) * Cos(dec) * Sin(ws) + ws * Sin(phi) * Sin(dec))
    End Function

    ' Clearness index of the satellite and zonal global radiation.
    Function Kz(lat As Double) As Double
        Return 0.45 + 0.2 * Exp(-((Abs(lat) - 25) / 15) ^ 2)
    End Function

    Function FloorMod(a As Integer, b As Integer) As Integer
        Return ((a Mod b) + b) Mod b
    End Function

    ' Terrain height of the 1-degree cell whose south-west corner is (ilat, ilon).
    Function Terrain(ilat As Integer, ilon As Integer) As Short
        Return CShort(100 * FloorMod(ilon, 10) + 10 * FloorMod(ilat, 10))
    End Function

    ' UTC offset of the 1-degree cell whose south-west corner is (ilat, ilon).
    Function UtcOffset(ilat As Integer, ilon As Integer) As Single
        Dim latc As Double = ilat + 0.5, lonc As Double = ilon + 0.5
        If latc >= 35 And latc < 72 And lonc > -10 And lonc < 30 Then Return 1
        If latc > -35 And latc < -22 And lonc > 16 And lonc < 33 Then Return 2
        Return CSng(Floor(lonc / 15 + 0.5))
    End Function

    ' Climate region of the 1-degree cell: zone from the latitude of its centre, digit from the
    ' quarter of longitude.
    Function RegionCode(ilat As Integer, ilon As Integer) As Short
        Dim a As Double = Abs(ilat + 0.5), zone As Integer
        If a >= 60 Then
            zone = 1
        ElseIf a >= 45 Then
            zone = 2
        ElseIf a >= 35 Then
            zone = 3
        ElseIf a >= 20 Then
            zone = 4
        Else
            zone = 5
        End If
        Return CShort(100 * zone + Min(4, Int((ilon + 180.5) / 90) + 1))
    End Function

    Function Num(x As Double, digits As Integer) As Double
        Return Round(x, digits, MidpointRounding.AwayFromZero)
    End Function

    ' Twelve monthly values of one station for quantity q; period selects the period table.
    Function Monthly(p() As String, q As String, period As Integer) As Double()
        Dim v(11) As Double, ghfactor() As Double = {1.0, 0.98, 1.02}
        Dim lat As Double = Val(p(2)), tjan As Double = Val(p(5)), tjul As Double = Val(p(6))
        For m As Integer = 0 To 11
            Dim c As Double = Season(m)
            Dim tt As Double = (tjan + tjul) / 2 + (tjul - tjan) / 2 * c
            Select Case q
                Case "gh"
                    v(m) = Num((Val(p(16)) + Val(p(17)) * c) * H0(lat, m) * ghfactor(period), 1)
                Case "tt"
                    v(m) = Num(tt + 0.8 * period, 1)
                Case "td"
                    v(m) = Num(tt - (Val(p(7)) + (Val(p(8)) - Val(p(7))) * (1 + c) / 2) + 0.8 * period, 1)
                Case "ff"
                    v(m) = Num(Val(p(9)) * (1 - 0.12 * c) * (1 - 0.05 * period), 1)
                Case "dd"
                    v(m) = FloorMod(CInt(Val(p(10)) + Num(25 * Sin(2 * PI * m / 12), 0)), 360)
                Case "rr"
                    v(m) = Num(Val(p(11)) / 12 * (1 + Val(p(12)) * c) * (1 + 0.05 * period), 0)
                Case "rd"
                    v(m) = Num(Val(p(13)) / 12 * (1 + 0.5 * Val(p(12)) * c), 1)
                Case "sd"
                    v(m) = Num(Val(p(14)) / 12 * (1 + Val(p(15)) * c), 0)
            End Select
            ' The type-10 station has no radiation of its own and no temperature after 1990.
            If p(18) = "10" And (q = "gh" Or (q = "tt" And period = 1)) Then v(m) = -999
        Next
        Return v
    End Function

    Sub Execute(con As SqliteConnection, sql As String, ParamArray values() As Object)
        Using cmd As SqliteCommand = con.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Function Marks(n As Integer) As String
        Dim s(n - 1) As String
        For i As Integer = 0 To n - 1
            s(i) = "@p" & i
        Next
        Return String.Join(", ", s)
    End Function

    Function NewDatabase(name As String) As SqliteConnection
        If File.Exists(outdir & name) Then File.Delete(outdir & name)
        Dim con As New SqliteConnection("Data Source=" & outdir & name & ";Pooling=False")
        con.Open()
        Return con
    End Function

    Sub MakeClimateDatabase()
        Dim tables(,) As String = {
            {"radiation", "gh", "0"}, {"radiation_6190", "gh", "1"}, {"radiation_8100", "gh", "2"},
            {"temperature_6190", "tt", "0"}, {"temperature_9605", "tt", "1"},
            {"dewpoint_6190", "td", "0"}, {"dewpoint_9605", "td", "1"},
            {"windspeed_6190", "ff", "0"}, {"windspeed_9605", "ff", "1"}, {"winddirection", "dd", "0"},
            {"precipitation_6190", "rr", "0"}, {"precipitation_9605", "rr", "1"},
            {"rainydays", "rd", "0"}, {"sunshine", "sd", "0"}}
        Using con As SqliteConnection = NewDatabase("dat2005pwv.mdb")
            Using tr As SqliteTransaction = con.BeginTransaction()
                For t As Integer = 0 To tables.GetLength(0) - 1
                    Dim q As String = tables(t, 1), cols As String = ""
                    For m As Integer = 1 To 12
                        cols &= ", " & q & m & " REAL"
                    Next
                    Execute(con, "CREATE TABLE " & tables(t, 0) & " (wmonr INTEGER, name TEXT, lat REAL, lon REAL, alt INTEGER" & cols & ")")
                    For Each line As String In stations
                        Dim p() As String = line.Split(","c)
                        Dim row As New List(Of Object) From {CLng(p(0)), p(1), Val(p(2)), Val(p(3)), CLng(p(4))}
                        For Each x As Double In Monthly(p, q, CInt(tables(t, 2)))
                            row.Add(x)
                        Next
                        Execute(con, "INSERT INTO " & tables(t, 0) & " VALUES (" & Marks(17) & ")", row.ToArray())
                    Next
                Next
                Execute(con, "CREATE TABLE mn60_stations (wmonr INTEGER, Lokaldb INTEGER)")
                For Each line As String In stations
                    Execute(con, "INSERT INTO mn60_stations VALUES (@p0, 0)", CLng(line.Split(","c)(0)))
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    Sub MakeStationDatabase()
        Using con As SqliteConnection = NewDatabase("stn2005v.mdb")
            Using tr As SqliteTransaction = con.BeginTransaction()
                Execute(con, "CREATE TABLE mn60_stations (wmonr INTEGER, snamedb TEXT, lat REAL, lon REAL, alt INTEGER, " &
                    "lokaldb INTEGER, izzonedb REAL, Stypdb INTEGER, tyearbeg INTEGER, tyearend INTEGER, " &
                    "g1yearbeg INTEGER, g1yearend INTEGER, g2yearbeg INTEGER, g2yearend INTEGER, yn_ta1 INTEGER, " &
                    "yn_gh1 INTEGER, yn_ff1 INTEGER, yn_dd INTEGER, yn_rr1 INTEGER, yn_sd INTEGER, yn_td1 INTEGER, " &
                    "yn_rd INTEGER, yn_ta2 INTEGER, yn_gh2 INTEGER, yn_ff2 INTEGER, yn_rr2 INTEGER, yn_td2 INTEGER)")
                For Each line As String In stations
                    Dim p() As String = line.Split(","c)
                    Dim own As Long = If(p(18) = "10", 0, 1)
                    ' izzonedb is the negated UTC offset: Europe UTC+1, the Great Plains UTC-6.
                    Dim zone As Double = If(Val(p(3)) < 0, 6, -1)
                    Execute(con, "INSERT INTO mn60_stations VALUES (" & Marks(27) & ")",
                        CLng(p(0)), p(1), Val(p(2)), Val(p(3)), CLng(p(4)), 0L, zone, CLng(p(18)),
                        1961L, 1990L, 1961L, 1990L, 1981L, 2000L,
                        1L, own, 1L, 1L, 1L, 1L, 1L, 1L, own, own, 1L, 1L, 1L)
                Next
                Execute(con, "CREATE TABLE mn50_cities (SIndexdb INTEGER, snamedb TEXT, lat REAL, lon REAL, alt INTEGER, lokaldb INTEGER, izzonedb REAL)")
                For Each line As String In cities
                    Dim p() As String = line.Split(","c)
                    Execute(con, "INSERT INTO mn50_cities VALUES (" & Marks(7) & ")",
                        CLng(p(0)), p(1), Val(p(2)), Val(p(3)), CLng(p(4)), 0L, Val(p(5)))
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ' Opens a Random-mode grid file anew, as the library opens it for reading.
    Function NewGrid(name As String, reclen As Integer) As Integer
        If File.Exists(outdir & name) Then File.Delete(outdir & name)
        Dim n As Integer = FreeFile()
        FileOpen(n, outdir & name, OpenMode.Random, OpenAccess.Write, , reclen)
        Return n
    End Function

    Sub MakeTerrain()
        ' topo_100: 1-degree cells, row 1 at 90N, column 0 at 0E.
        Dim n As Integer = NewGrid("topo_100.rdm", 720)
        Dim r100(359) As Short
        For r As Integer = 1 To 180
            For e As Integer = 0 To 359
                r100(e) = Terrain(90 - r, If(e < 180, e, e - 360))
            Next
            FilePut(n, r100, r)
        Next
        FileClose(n)
        ' topo_30: 0.5-degree cells, row 1 at 90S, column 0 at 180W.
        n = NewGrid("topo_30.rdm", 1440)
        Dim r30(719) As Short
        For r As Integer = 1 To 360
            For e As Integer = 0 To 719
                r30(e) = Terrain(CInt(Floor(-90 + (r - 1) / 2)), CInt(Floor(-180 + e / 2)))
            Next
            FilePut(n, r30, r)
        Next
        FileClose(n)
        ' topo_8d: 1/12-degree cells, row 1 at 90N, column 0 at 0E.
        n = NewGrid("topo_8d.rdm", 8640)
        Dim r8(4319) As Short
        For r As Integer = 1 To 2160
            For e As Integer = 0 To 4319
                r8(e) = Terrain(89 - (r - 1) \ 12, If(e < 2160, e \ 12, e \ 12 - 360))
            Next
            FilePut(n, r8, r)
        Next
        FileClose(n)
    End Sub

    Sub MakeTurbidity()
        ' tldata7: month blocks of 180 rows, row 1 at 90S, column 0 at 180W; turbidity in eighths.
        Dim n As Integer = NewGrid("tldata7.rdm", 1440)
        Dim row(359) As Single
        For m As Integer = 0 To 11
            For r As Integer = 1 To 180
                Dim lat As Double = -90.5 + r
                Dim tl As Double = 2.6 + 1.8 * Cos(lat * PI / 180) ^ 2 + 0.5 * Sign(lat) * Season(m)
                For e As Integer = 0 To 359
                    row(e) = CSng(Round(tl * 8) / 8)
                Next
                FilePut(n, row, r + 180 * m)
            Next
        Next
        FileClose(n)
    End Sub

    Sub MakeTimezone()
        ' Record lat cell + 91 holds the 360 cells of that latitude, element lon cell + 180.
        Dim n As Integer = NewGrid("timezone.rdm", 1440)
        Dim row(359) As Single
        For r As Integer = 1 To 180
            For e As Integer = 0 To 359
                row(e) = -UtcOffset(r - 91, e - 180)
            Next
            FilePut(n, row, r)
        Next
        FileClose(n)
    End Sub

    Sub MakeKliZo()
        ' Record (L - 1) * 36 + A holds the ten cells of latitude 70 - L, longitude (A - 1) * 10 - 180.
        Dim n As Integer = NewGrid("KliZo.rdm", 20)
        Dim rec(9) As Short
        For L As Integer = 1 To 140
            For A As Integer = 1 To 36
                For e As Integer = 0 To 9
                    rec(e) = RegionCode(70 - L, (A - 1) * 10 + e - 180)
                Next
                FilePut(n, rec, (L - 1) * 36 + A)
            Next
        Next
        FileClose(n)
    End Sub

    ' Swiss grid kilometres of a latitude and longitude, the formula of GeoKoord2.
    Sub SwissGrid(lat As Double, lon As Double, ByRef x As Double, ByRef y As Double)
        Dim gy As Double = (lat * 3600 - 169028.66) / 10000
        Dim gx As Double = (lon * 3600 - 26782.5) / 10000
        y = (200147.07 + 308807.95 * gy + 3745.25 * gx ^ 2 + 76.63 * gy ^ 2 - 194.56 * gx ^ 2 * gy + 119.79 * gy ^ 3) / 1000
        x = (600072.37 + 211455.93 * gx - 10938.51 * gx * gy - 0.36 * gx * gy ^ 2 - 44.54 * gx ^ 3) / 1000
    End Sub

    Sub MakeSRegRast()
        Dim k As Integer = outline.GetLength(0)
        Dim px(k - 1), py(k - 1) As Double
        For i As Integer = 0 To k - 1
            SwissGrid(outline(i, 1), outline(i, 0), px(i), py(i))
        Next
        Dim n As Integer = NewGrid("SRegRast.rdm", 144)
        Dim row(71) As Short
        For r As Integer = 1 To 45
            Dim yc As Double = 302.5 - 5 * r
            For j As Integer = 0 To 71
                Dim xc As Double = 482.5 + 5 * j
                Dim inside As Boolean = False
                For i As Integer = 0 To k - 1
                    Dim i2 As Integer = (i + 1) Mod k
                    If (py(i) > yc) <> (py(i2) > yc) AndAlso xc < px(i) + (yc - py(i)) / (py(i2) - py(i)) * (px(i2) - px(i)) Then inside = Not inside
                Next
                row(j) = If(inside, CShort(1 + 4 * Int((300 - yc) / 56.25) + Int((xc - 480) / 90)), 0S)
            Next
            FilePut(n, row, r)
        Next
        FileClose(n)
    End Sub

    Sub MakeSatellite()
        Dim names() As String = {"Jan", "Feb", "Mar", "Apr", "Mai", "Jun", "Jul", "Aug", "Sep", "Okt", "Nov", "Dez"}
        Dim row(1079) As Short
        For m As Integer = 0 To 11
            ' Record r covers 62 - (r - 1) / 3 to 62 - r / 3; each 1-degree block takes its centre.
            Dim n As Integer = NewGrid("gSat_" & names(m) & "_all_i_v9.rdm", 2160)
            For r As Integer = 1 To 372
                Dim lat As Double = 61.5 - (r - 1) \ 3
                Dim v As Short = CShort(Num(Kz(lat) * H0(lat, m), 0))
                For e As Integer = 0 To 1079
                    row(e) = v
                Next
                FilePut(n, row, r)
            Next
            FileClose(n)
        Next
    End Sub

    Sub WriteText(name As String, lines As List(Of String))
        File.WriteAllText(outdir & name, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Sub MakeZonalMeans()
        ' 12 months of 36 bands of 5 degrees from 90S, one month per line.
        Dim tlow, thigh, glow, ghigh As New List(Of String)
        For m As Integer = 0 To 11
            Dim a(35), b(35), c(35), d(35) As String
            For j As Integer = 0 To 35
                Dim lat As Double = -87.5 + 5 * j
                Dim s2 As Double = Sin(lat * PI / 180) ^ 2
                Dim tt As Double = 28 - 32 * s2 - 12 * s2 ^ 3 + Sign(lat) * 0.2 * Abs(lat) * Season(m)
                Dim gh As Double = Kz(lat) * H0(lat, m)
                a(j) = Num(tt, 1).ToString(inv)
                b(j) = Num(tt - 0.5, 1).ToString(inv)
                c(j) = Num(gh, 0).ToString(inv)
                d(j) = Num(gh * 1.02, 0).ToString(inv)
            Next
            tlow.Add(String.Join(", ", a))
            thigh.Add(String.Join(", ", b))
            glow.Add(String.Join(", ", c))
            ghigh.Add(String.Join(", ", d))
        Next
        WriteText("zonalmean_low_tt.txt", tlow)
        WriteText("zonalmean_high_tt.txt", thigh)
        WriteText("zonalmean_low_gh.txt", glow)
        WriteText("zonalmean_high_gh.txt", ghigh)
        ' 12 blocks of 31 lines "index, region, value": Swiss sub-regions 1 to 11, then 101 to 504.
        Dim regions As New List(Of Integer)
        For i As Integer = 1 To 11
            regions.Add(i)
        Next
        For zone As Integer = 1 To 5
            For digit As Integer = 1 To 4
                regions.Add(100 * zone + digit)
            Next
        Next
        Dim names() As String = {"ff", "rr", "rd", "td", "sd"}
        Dim digits() As Integer = {1, 0, 1, 1, 0}
        For q As Integer = 0 To 4
            Dim lines As New List(Of String)
            For m As Integer = 0 To 11
                For i As Integer = 0 To 30
                    Dim z As Integer = regions(i) \ 100
                    Dim v As Double = zonal(z, 2 * q) + zonal(z, 2 * q + 1) * Season(m)
                    lines.Add((i + 1) & ", " & regions(i) & ", " & Num(v, digits(q)).ToString(inv))
                Next
            Next
            WriteText("zonalmean_" & names(q) & ".txt", lines)
        Next
    End Sub

    ''' <summary>
    ''' cmtable.rdm, the table CM_read (src/mngen.vb) reads: 5 records of 252 Single, one for each
    ''' class of the monthly mean clearness index Kbar = 0.3, 0.4, 0.5, 0.6, 0.7 (the five classes of
    ''' the generalised curves of Liu and Jordan 1960). Record k holds the quantiles Kt(p) at
    ''' p = (j + 0.5) / 252, j = 0 to 251, of the daily clearness index distribution of Bendt,
    ''' Collares-Pereira and Rabl (1981):
    '''   F(Kt) = (exp(g Kmin) - exp(g Kt)) / (exp(g Kmin) - exp(g Kmax)),
    '''   Kmin = 0.05, Kmax = 0.6313 + 0.267 Kbar - 11.9 (Kbar - 0.75)^8,
    ''' with g chosen so that the mean of the distribution is Kbar (found by bisection).
    ''' </summary>
    Sub MakeCmTable()
        Dim zeile(251) As Single
        Dim kbar, kmin, kmax, lo, hi, g, e1, e2 As Double
        Dim fn As Integer = NewGrid("cmtable.rdm", 1008)
        For k As Integer = 0 To 4
            kbar = 0.3 + 0.1 * k
            kmin = 0.05
            kmax = 0.6313 + 0.267 * kbar - 11.9 * (kbar - 0.75) ^ 8
            lo = -60 : hi = 60
            For it As Integer = 1 To 200
                g = (lo + hi) / 2
                If CmMean(g, kmin, kmax) < kbar Then lo = g Else hi = g
            Next it
            e1 = Exp(g * kmin) : e2 = Exp(g * kmax)
            For j As Integer = 0 To 251
                zeile(j) = Log(e1 - (j + 0.5) / 252 * (e1 - e2)) / g
            Next j
            FilePut(fn, zeile, k + 1, False)
        Next k
        FileClose(fn)
    End Sub

    ' Mean of the Bendt et al. distribution for g, Kmin and Kmax.
    Function CmMean(g As Double, kmin As Double, kmax As Double) As Double
        If Abs(g) < 0.000001 Then Return (kmin + kmax) / 2
        Dim e1 As Double = Exp(g * kmin), e2 As Double = Exp(g * kmax)
        Return ((kmin - 1 / g) * e1 - (kmax - 1 / g) * e2) / (e1 - e2)
    End Function

End Module
