Imports telravik.quavato_class1

''' <summary>
''' The VBFixedArray attribute only sets sizes for VB file I/O and does not allocate the array. Call
''' Initialize before using fd, or fd is Nothing.
''' </summary>
Public Class quavato_class1

    Structure f15_14s
        <VBFixedArray(13, 14)> Dim fd(,) As Single 'first index 0 to 13; second index 0 to 14
        Public Sub Initialize()
            ReDim fd(13, 14)
        End Sub
    End Structure


    Structure f367_14s
        <VBFixedArray(13, 366)> Dim fd(,) As Single 'first index 0 to 13; second index 0 to 366
        Public Sub Initialize()
            ReDim fd(13, 366)
        End Sub
    End Structure

    Structure f8762_4s
        <VBFixedArray(3, 8761)> Dim fd(,) As Single 'first index 0 to 3; second index 0 to 8761
        Public Sub Initialize()
            ReDim fd(3, 8761)
        End Sub
    End Structure

    Structure f8762_14s
        <VBFixedArray(13, 8761)> Dim fd(,) As Single 'first index 0 to 13; second index 0 to 8761
        Public Sub Initialize()
            ReDim fd(13, 8761)
        End Sub
    End Structure

     Structure f525602_4s
        <VBFixedArray(3, 525601)> Dim fd(,) As Single 'first index 0 to 3; second index 0 to 525601
        Public Sub Initialize()
            ReDim fd(3, 525601)
        End Sub
    End Structure

     Structure f525602_14s
        <VBFixedArray(13, 525601)> Dim fd(,) As Single 'first index 0 to 13; second index 0 to 525601
        Public Sub Initialize()
            ReDim fd(13, 525601)
        End Sub
    End Structure
    
    Structure impdata
        <VBFixedArray(3, 11)> Dim fd(,) As Single 'first index 0 to 3; second index 0 to 11
        Public Sub Initialize()
            ReDim fd(3, 11)
        End Sub
    End Structure


End Class

Public Module quavato_module1
    Dim beginnPT As Short, beginnPG As Short, endPT As Short, endPG As Short

    Public Function get_meteo_m(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal beginnP As Short, ByVal endP As Short, ByVal datapath As String) As f15_14s
        ' new command  y  
        ' replace meteonorm files T-version, G-version

        Dim out As New quavato_class1.f15_14s
        Dim m As Long, j As Long, Jgr As Short

        Try
            out.Initialize()

            ' Every cell starts at -999 as the missing marker. Cells the code never writes keep
            ' it, for example column 13 rows 4 to 13.
            For m = 0 To 13
                For j = 0 To 14
                    out.fd(m, j) = -999
                Next j
            Next m

            datadir = datapath
            outputdir = datadir

            If System.IO.File.Exists(datadir & "dat2005pwv.mdb") = False Then
                ' Status 12 means dat2005pwv.mdb is missing from datapath. Nothing is calculated
                ' and all data cells stay -999.
                out.fd(0, 14) = 12
                get_meteo_m = out
                Exit Function
            End If

            yearx = 2005
            SIndex = 0
            SName = "hott"

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or less means it is unknown, so it is looked up from the
            ' coordinates.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If

            ' A tzone below -12 means it is unknown, so the zone is calculated from the position.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                calc_timezone()
                IZzoneProv = IZZone
            End If

            lokalProv = lage
            STypProv = 5
            ' sonst kein alpha
            SIndexProv = SIndex
            STypProv = STyp

            ' A start year of 1980 or earlier selects the old period, Period_Adaption 0. Any later
            ' year selects the new one.
            If beginnP <= 1980 Then
                Period_Adaption = 0
                Period_AdaptionR = 0            'G-version
            Else
                Period_Adaption = 1
                Period_AdaptionR = 1            'G-version
            End If

            set_location_params()

            ' A status of 0 means Calculate finished. Any other value is the code taken from its
            ' exception.
            out.fd(0, 14) = 0

            Try
                Calculate()
            Catch ex As Exception
                ' Fix converts the exception message to a number, so a status code must be thrown
                ' as numeric text, such as "-1" from read_wmonr and read_cityID. Any other message
                ' gives the generic failure code -1.
                out.fd(0, 14) = If(IsNumeric(ex.Message), Fix(ex.Message), -1)
            End Try

            Jgr = -1
            ' Column m holds index m of each series for m = 0 to 12. Row 12 stores irumon negated.
            For m = 0 To 12
                Jgr = Jgr + 1
                out.fd(0, Jgr) = bgi(m)
                out.fd(1, Jgr) = ddi(m)
                out.fd(2, Jgr) = ffi(m)
                out.fd(3, Jgr) = 0.97 * ffi(m)
                out.fd(4, Jgr) = -999
                out.fd(5, Jgr) = ppi(m)
                out.fd(6, Jgr) = rri(m)
                out.fd(7, Jgr) = tti(m)
                out.fd(8, Jgr) = rhi(m)
                out.fd(9, Jgr) = bkmonth(m)
                If SHF = True Then
                    out.fd(10, Jgr) = dhhmonth(m)
                Else
                    out.fd(10, Jgr) = DhMonth(m)
                End If
                out.fd(11, Jgr) = ghlumm(m)
                out.fd(12, Jgr) = -irumon(m)
                out.fd(13, Jgr) = irdmon(m)
            Next m

            ' Row 13 records the data periods behind the result, as pairs of start and end years.
            If Period_Adaption = 0 Then
                out.fd(0, 13) = 1961
                out.fd(1, 13) = 1990
                out.fd(2, 13) = 1961
                out.fd(3, 13) = 1990
            Else
                out.fd(0, 13) = 1996
                out.fd(1, 13) = 2005
                out.fd(2, 13) = 1980
                out.fd(3, 13) = 2000
            End If

            ' Column 14 uses a different row layout from the month columns. Row 0 is the status,
            ' and rows 1 to 12 hold index 12 of each series. The 0.97 * ffi and the -999 rows are
            ' left out, so rows 3 onward here are shifted up by one compared with the month rows.
            out.fd(1, 14) = bgi(12)
            out.fd(2, 14) = ddi(12)
            out.fd(3, 14) = ffi(12)
            out.fd(4, 14) = ppi(12)
            out.fd(5, 14) = rri(12)
            out.fd(6, 14) = tti(12)
            out.fd(7, 14) = rhi(12)
            out.fd(8, 14) = bkmonth(12)
            If SHF = True Then
                out.fd(9, 14) = dhhmonth(12)
            Else
                out.fd(9, 14) = DhMonth(12)
            End If
            out.fd(10, 14) = ghlumm(12)
            out.fd(11, 14) = -irumon(12)
            out.fd(12, 14) = irdmon(12)

            get_meteo_m = out


        Catch ex As Exception
            get_meteo_m = out
        End Try

    End Function

    Public Function get_meteo_ll(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal fileA As String, ByVal fileB As String, ByVal datapath As String, ByVal temp_gen_type As Integer, ByVal temp_period As Integer) As Integer
        ' new command  ll  
        ' nach ll
        ' neue Temperaturversion v4-Option
        Try

            datadir = datapath
            outputdir = datadir

            If System.IO.File.Exists(datadir & "dat2005pwv.mdb") = False Then
                get_meteo_ll = 12
                Exit Function
            End If

            yearx = 2005
            SIndex = 0
            SName = "fennovo"

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If

            calc_timezone()
            IZzoneProv = IZZone
            STypProv = 5                    ' sonst kein alpha
            SIndexProv = SIndex
            STypProv = STyp

            Period_Adaption = temp_period         '0 für altes Verfahren, 1 für neues Verfahren
            Period_AdaptionR = 1            'G-version

            set_location_params()

            ' neuer Parameter
            tempvariante = temp_gen_type

            get_meteo_ll = 1
            Try
                Calculate()
            Catch ex As Exception
                ' Calculate errors are caught here, so both output files are still written
                ' afterwards. The return value is 1 on success, 12 if the database is missing,
                ' otherwise the numeric code from the exception, or -1 for any other message.
                get_meteo_ll = If(IsNumeric(ex.Message), Fix(ex.Message), -1)
            End Try

            If Len(fileA) = 0 Then
                fileA = "c:\temp\test_A.epw"
            End If
            If Len(fileB) = 0 Then
                fileB = "c:\temp\test_B.txt"
            End If

            FENNOVO_OutputA(fileA)
            FENNOVO_OutputB(fileB)

        Catch ex As Exception
            get_meteo_ll = If(IsNumeric(ex.Message), Fix(ex.Message), -1)
        End Try

    End Function


    Public Function get_meteo(ByVal stationID As String, ByVal fileA As String, ByVal fileB As String, ByVal datapath As String, ByVal temp_gen_type As Integer, ByVal temp_period As Integer) As Integer
        ' new command  y  
        ' replace meteonorm files T-version, G-version
        'stationID : nur gültig für alle CITY 

        Try

            datadir = datapath
            outputdir = datadir

            If System.IO.File.Exists(datadir & "dat2005pwv.mdb") = False Then
                get_meteo = 12
                Exit Function
            End If

            yearx = 2005
            ' read_wmonr reads the period, so it is set before the station is read.
            Period_Adaption = temp_period         '0 für altes Verfahren, 1 für neues Verfahren
            Period_AdaptionR = 1            'G-version
            SIndex = stationID                  '0 : read data from file
            ' IDs below 10000 are looked up in mn50_cities, the rest as wmonr in mn60_stations.
            ' SIndex takes stationID through an implicit conversion, so non-numeric text throws
            ' and is turned into the return code -1 by the outer Catch.
            If stationID < 10000 Then
                read_cityID()
                STypProv = 9                    ' CITY 
            Else
                read_wmonr()
            End If

            ' alles aus den Klimadaten
            'lat, lon, alt, izzone
            'lokal, Sindex, SName
            'daten aus SSIndex
            IZZone = IZzoneProv

            SIndexProv = SIndex

            set_location_params()

            ' neuer Parameter
            tempvariante = temp_gen_type

            get_meteo = 1
            Try
                Calculate()
            Catch ex As Exception
                get_meteo = If(IsNumeric(ex.Message), Fix(ex.Message), -1)
            End Try

            If Len(fileA) = 0 Then
                fileA = "c:\temp\test_A.epw"
            End If
            If Len(fileB) = 0 Then
                fileB = "c:\temp\test_B.txt"
            End If

            FENNOVO_OutputA(fileA)
            FENNOVO_OutputB(fileB)

        Catch ex As Exception
            get_meteo = If(IsNumeric(ex.Message), Fix(ex.Message), -1)
        End Try

    End Function

    Friend Sub read_wmonr()

        Dim command As String, dbP_con As String, cn1 As System.Data.OleDb.OleDbConnection
        Dim myReader As System.Data.OleDb.OleDbDataReader, dbo_command As System.Data.OleDb.OleDbCommand

        command = "SELECT * FROM mn60_stations WHERE [wmonr] = " & SIndex & " and ([STypdb] = 3 or [STypdb] = 10)"
        dbP_con = datadir & "stn2005v.mdb"
        dbP_con = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & dbP_con
        cn1 = New System.Data.OleDb.OleDbConnection(dbP_con)
        Try
            ' öffne die Datenbankverbindung
            cn1.Open()
            ' Erstelle einen OleDbCommand, indem du die auszuführende
            ' Abfrage und die geöffnete Datenbankverbindung übergibst
            dbo_command = New System.Data.OleDb.OleDbCommand(command, cn1)
            ' Führe den Befehl aus
            myReader = dbo_command.ExecuteReader()
            ' Lese die Spalten
            latitude = -999
            ' If several rows match, the last row's values win.
            Do While myReader.Read()
                SName = myReader("snamedb")
                latitude = myReader("lat")
                longitude = myReader("lon")
                altitude = myReader("alt")
                lokalProv = myReader("lokaldb")
                IZzoneProv = -myReader("izzonedb")

                STypProv = myReader("Stypdb")      'nur 3/10 möglich

                ' get_meteo sets Period_Adaption and Period_AdaptionR before calling this sub.
                If Period_Adaption = 0 Then
                    beginnPT = myReader("tyearbeg")
                    endPT = myReader("tyearend")
                Else
                    beginnPT = 1996
                    endPT = 2005
                End If
                If Period_AdaptionR = 0 Then
                    beginnPG = myReader("g1yearbeg")
                    endPG = myReader("g1yearend")
                Else
                    beginnPG = myReader("g2yearbeg")
                    endPG = myReader("g2yearend")
                End If

                Param(0) = myReader("yn_ta1")
                Param(1) = myReader("yn_gh1")
                Param(2) = myReader("yn_ff1")
                Param(3) = myReader("yn_dd")
                Param(4) = myReader("yn_rr1")
                Param(5) = myReader("yn_sd")
                Param(6) = myReader("yn_td1")
                Param(7) = myReader("yn_rd")

                Param(8) = myReader("yn_ta2")
                Param(9) = myReader("yn_gh2")
                Param(10) = myReader("yn_ff2")
                Param(11) = myReader("yn_rr2")
                Param(12) = myReader("yn_td2")

            Loop

            cn1.Close()
            ' latitude stays -999 when no row matched, so this check turns an unknown station into
            ' error "-1".
            If latitude < -90 Then
                Throw New Exception("-1")
            End If


        Catch ex As Exception
            ' Every failure, including open, query and cast errors, is rethrown as "-1" so callers
            ' can read it as a number with Fix.
            Throw New Exception("-1")
        End Try


    End Sub

    Friend Sub read_cityID()

        Dim command As String, dbP_con As String, cn1 As System.Data.OleDb.OleDbConnection
        Dim myReader As System.Data.OleDb.OleDbDataReader, dbo_command As System.Data.OleDb.OleDbCommand

        command = "SELECT * FROM mn50_cities WHERE [SIndexdb] = " & SIndex
        dbP_con = datadir & "stn2005v.mdb"
        dbP_con = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & dbP_con
        cn1 = New System.Data.OleDb.OleDbConnection(dbP_con)
        Try
            ' öffne die Datenbankverbindung
            cn1.Open()
            ' Erstelle einen OleDbCommand, indem du die auszuführende
            ' Abfrage und die geöffnete Datenbankverbindung übergibst
            dbo_command = New System.Data.OleDb.OleDbCommand(command, cn1)
            ' Führe den Befehl aus
            myReader = dbo_command.ExecuteReader()
            ' Lese die Spalten
            latitude = -999
            Do While myReader.Read()
                SName = myReader("snamedb")
                latitude = myReader("lat")
                longitude = myReader("lon")
                altitude = myReader("alt")
                lokalProv = myReader("lokaldb")
                IZzoneProv = -myReader("izzonedb")
            Loop

            cn1.Close()

            If latitude < -90 Then
                Throw New Exception("-1")
            End If

        Catch ex As Exception
            Throw New Exception("-1")
        End Try


    End Sub

End Module
