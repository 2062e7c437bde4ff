Module mathfunc


    ''' <summary>
    ''' Returns terrain height from the first source with data: the tile file
    ''' dtm3_&lt;lat&gt;_&lt;lon&gt;.rdm, else Get_altitude_srtm, else topo_8d.rdm when the SRTM
    ''' result is below -998. A file error closes the open file and is rethrown as a plain Exception
    ''' carrying only the message. Both ByRef arguments are read but not changed.
    ''' </summary>
    Public Function AltitudeX(ByRef latitude As Single, ByRef longitude As Single) As Short
        ' **************************************************************************************************************
        ' * Bestimmt die Gelaendehoehe
        ' **************************************************************************************************************
        Dim AltitudeX_Loc As Short
        Dim lat_koeff As Single
        Dim lon_koeff As Single
        Dim lat_tile As String
        Dim lon_tile As String
        Dim tile_name As String
        Dim bf_ref As Short
        Dim zeichen As Single
        Dim zeilen As Single
        Dim tile_file As Short
        Dim ind_datei As Short
        ' Snaps to an odd integer. Latitude 46.3 gives Int(23.4) = 23, so 45. Latitude 47.4 also
        ' gives 45, and 47.5 gives 47, so tile 45 serves latitudes from 45.5 to just under 47.5.
        lat_koeff = 2 * Int((latitude + 0.5) / 2) - 1
        lat_tile = CInt(lat_koeff)
        ' The CInt result is stored as text. Single digits get a leading zero (7 becomes "07"),
        ' while "-1" is already two characters and stays unpadded.
        If Len(lat_tile) = 1 Then lat_tile = "0" + lat_tile
        lon_koeff = 2 * Int((longitude + 0.5) / 2) - 1
        lon_tile = CInt(lon_koeff)
        If Len(lon_tile) = 1 Then lon_tile = "0" + lon_tile
        tile_name = "dtm3_" + lat_tile + "_" + lon_tile
        ' Shorts per record, shrinking with the cosine of latitude lat_koeff + 1 (dividing by
        ' 57.296 turns degrees into radians). For lat_koeff 45, Fix(3601 × cos 46°) = 2501.
        ' FileOpen gets twice this as the record length in bytes.
        ind_datei = Fix(3601 * System.Math.Cos(((lat_koeff + 1) / 57.296)))
        Dim di_tmp(ind_datei) As Short

        If IO.File.Exists(datadir + tile_name + ".rdm") Then
            Try
                tile_file = FreeFile()
                FileOpen(tile_file, datadir + tile_name + ".rdm", OpenMode.Random, OpenAccess.Read, , ind_datei * 2)
                ' There are ind_datei / 3 columns per degree past lon_koeff. Longitude 8.2 gives
                ' lon_koeff 7, and with ind_datei 2501 the column is Int(1.2 × 833.67) = 1000.
                zeichen = Int((longitude - lon_koeff) * (ind_datei / 3))
                ' Rows run at 1200.3 per degree past lat_koeff. Latitude 46.3 with lat_koeff 45
                ' gives 1560, read below as record 1561 because record numbers start at 1.
                zeilen = Int((latitude - lat_koeff) * 1200.3)
                ' False reads di_tmp as a fixed array, with no length descriptor in front of the
                ' data.
                FileGet(tile_file, di_tmp, zeilen + 1, False)
                AltitudeX_Loc = di_tmp(zeichen)
                FileClose(tile_file)
            Catch ex As Exception
                ' The tile is closed before rethrowing. The new Exception keeps the message but
                ' not the original type or stack.
                FileClose(tile_file)
                Throw New Exception(ex.Message)
            End Try

        Else
            ' Reached when no tile file exists. A result below -998 means the SRTM source had no
            ' value, and only then is the global raster read.
            AltitudeX_Loc = Get_altitude_srtm(latitude, longitude)
            If AltitudeX_Loc < -998 Then
                Try
                    Dim step_Long As Short
                    Dim step_lat As Short
                    Dim lineread As f4320i
                    bf_ref = FreeFile()
                    ' topo_8d.rdm has 4320 Shorts (8640 bytes) per record, one record per row of
                    ' 1/12-degree cells, read into the f4320i layout.
                    FileOpen(bf_ref, datadir + "topo_8d.rdm", OpenMode.Random, OpenAccess.Read, , 4320 * 2)
                    If (longitude >= -180.0 And longitude <= 180.0 And latitude >= -90 And latitude <= 90) Then
                        ' Berechnung der Koordenten zum Aufrufen der Topo.8d.rdm (=Title)
                        step_Long = Int(longitude * 12)
                        ' Records count from the north. Latitude 46.3 gives Int(43.7 × 12) + 1 =
                        ' 525, and longitude 8.2 gives column 98. Latitude -90 would give 2161, so
                        ' the row is capped at 2159.
                        step_lat = Int((90 - latitude) * 12) + 1
                        If (step_lat > 2159) Then step_lat = 2159
                        ' Int floors, so western longitudes come out negative and wrap into
                        ' 0–4319: -10.5 gives -126 + 4320 = 4194.
                        If (step_Long < 0) Then step_Long = step_Long + 4320
                        If (step_Long > 4319) Then step_Long = step_Long - 4320

                        'Zeile mit actuellen Koordenten auslesen und hoehe auslesen
                        FileGet(bf_ref, lineread, step_lat)
                        AltitudeX_Loc = lineread.fd(step_Long) ' Hoehe im Punkte aus datei lesen
                        ' Negative raster values are reported as 0.
                        If (AltitudeX_Loc < 0) Then AltitudeX_Loc = 0
                    Else
                        ' Coordinates outside the degree ranges return 0 without reading a record.
                        AltitudeX_Loc = 0
                    End If
                    FileClose(bf_ref)
                Catch ex As Exception
                    FileClose(bf_ref)
                    Throw New Exception(ex.Message)
                End Try
            End If

        End If

        AltitudeX = AltitudeX_Loc
    End Function

    ''' <summary>
    ''' Reads a coarse height from topo_30.rdm, which has 1440-byte records of 720 Shorts. Each
    ''' column is half a degree of longitude, and each record is a half-degree latitude band counted
    ''' from the south. Lat and Lon are Object, so the arithmetic is late-bound.
    ''' </summary>
    Public Function AltitudeX_mr(ByVal Lat As Object, ByVal Lon As Object) As Single
        ' **************************************************************************************************************
        ' * Bestimmt die Gelaendehoehe
        ' **************************************************************************************************************

        Dim bf_ref As Short
        Dim step_Long As Short ' entspricht Zeichen in einer Datei
        Dim step_lat As Short
        Dim lineread(719) As Short

        bf_ref = FreeFile()

        Try
            FileOpen(bf_ref, datadir + "topo_30.rdm", OpenMode.Random, OpenAccess.Read, , 1440)

            ' Both indices are 1-based. Lat 46.3, Lon 8.2 give step_Long Int(376.4) + 1 = 377 and
            ' step_lat Int(272.6) + 1 = 273. Lon 180 gives 721, which wraps to 1, and Lat 90 gives
            ' 361, capped at 360.
            step_Long = Int((180 + Lon) * 2) + 1
            step_lat = Int((90 + Lat) * 2) + 1
            If step_Long < 1 Then step_Long = step_Long + 720
            If step_Long > 720 Then step_Long = step_Long - 720
            If (step_lat > 360) Then step_lat = 360


            ' The file is closed right after the read; the array lookup happens after End Try.
            FileGet(bf_ref, lineread, step_lat)
            FileClose(bf_ref)

        Catch ex As Exception
            FileClose(bf_ref)
            Throw New Exception(ex.Message)
        End Try

        ' step_Long is 1-based and the array 0-based, hence the minus one; 377 reads
        ' lineread(376).
        AltitudeX_mr = lineread(step_Long - 1)

    End Function

    ''' <summary>
    ''' Returns -1 (VB True) when 5.55 ≤ X ≤ 11 and 45 ≤ Y &lt; 48, and 0 otherwise. Y = 48 counts
    ''' as outside, X = 11 as inside.
    ''' </summary>
    Public Function NearCH(ByRef X As Single, ByRef Y As Single) As Short
        Dim NearCH_Loc As Short
        NearCH_Loc = -1
        If (X > 11.0 Or X < 5.55 Or Y < 45.0 Or Y >= 48.0) Then NearCH_Loc = 0
        NearCH = NearCH_Loc
    End Function

    ''' <summary>
    ''' Tests grid coordinates against the SRegRast.rdm mask. It returns -1 when the 5-unit cell
    ''' holding (X, Y) is nonzero, and 0 when the cell is zero or the point lies outside the 480–840
    ''' by 75–300 box. X and Y are untyped, so comparisons are late-bound.
    ''' </summary>
    Public Function InOutCH(ByVal X, ByVal Y) As Integer
        Dim InOutCH_Loc As Integer

        Dim bf_ref As Short
        Dim i As Short
        Dim j As Short
        Dim zeile_einlesen As f72i


        InOutCH_Loc = -1

        If (X < 480 Or X >= 840 Or Y < 75 Or Y >= 300) Then
            InOutCH_Loc = 0
            ' Exit Function leaves InOutCH unassigned, so the caller gets the default 0, the same
            ' as outside.
            Exit Function

        End If

        ' Raster rows run from north to south as records 1 to 45. Y just below 300 gives record
        ' 1, and Y = 75 gives record 45.
        i = 45 - Int((Y - 75) / 5) ' spaltenmittel
        ' Column 0–71 for the 72 Shorts of an f72i row. X = 600, Y = 200 gives j = 24 and i = 45 −
        ' 25 = 20.
        j = Int((X - 480) / 5)

        If (i >= 1 And i <= 45) Then
            bf_ref = FreeFile()
            ' This changes the process-wide current directory as a side effect.
            ChDir(datadir)

            Try
                ' A record length of 144 bytes is 72 Shorts, matching f72i.
                FileOpen(bf_ref, datadir + "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, , 144)
                FileGet(bf_ref, zeile_einlesen, i)
                Dim k As Short = zeile_einlesen.fd(j)
                ' Any nonzero mask value keeps the initial -1.
                If k = 0 Then InOutCH_Loc = 0
                FileClose(bf_ref)
            Catch ex As Exception
                ' The file is closed and the error passed on with its message.
                FileClose(bf_ref)
                Throw New Exception(ex.Message)
            End Try
        Else
            InOutCH_Loc = 0 'Ausserhalb CH-Rastermatrix
        End If

        InOutCH = InOutCH_Loc


    End Function

    ''' <summary>
    ''' Converts the latitude and longitude globals (degrees) into LaKoY and LaKoX in kilometres,
    ''' using the polynomial approximation of the Swiss national grid. Degrees become arc-seconds,
    ''' are offset from a reference point and divided by 10000. The metre results are then divided
    ''' by 1000.
    ''' </summary>
    Public Sub GeoKoord2()

        Dim GeoX As Double
        Dim GeoY As Double
        GeoY = (latitude * 3600 - 169028.66) / 10000
        GeoX = (longitude * 3600 - 26782.5) / 10000

        ' At the reference point (latitude 169028.66/3600 ≈ 46.9524, longitude 26782.5/3600 ≈
        ' 7.4396) both offsets are 0, so LaKoY becomes 200.14707 and LaKoX 600.07237.
        LaKoY = CSng(200147.07 + 308807.95 * GeoY + 3745.25 * GeoX ^ 2 + 76.63 * GeoY ^ 2 - 194.56 * GeoX ^ 2 * GeoY + 119.79 * GeoY ^ 3)
        LaKoY = LaKoY / 1000
        LaKoX = CSng(600072.37 + 211455.93 * GeoX - 10938.51 * GeoX * GeoY - 0.36 * GeoX * GeoY ^ 2 - 44.54 * GeoX ^ 3)
        LaKoX = LaKoX / 1000

    End Sub
    ''' <summary>
    ''' Formats X by StraMonIndex. Index 1 converts with Unitkwhd and shows two decimals (200 gives
    ''' "4.80"), and index 2 rounds X to an integer. Other indices assign nothing, so the result is
    ''' Nothing. Values at or below -998 are printed unconverted.
    ''' </summary>
    Public Function UniRax(ByVal X) As String
        If X > -998 Then
            Select Case StraMonIndex
                Case 1
                    UniRax = Format(Unitkwhd(X), "0.00")
                Case 2
                    UniRax = Format(X, "0")
                Case Else
            End Select
        Else
            UniRax = Format(X, "0")

        End If
    End Function
    ''' <summary>
    ''' Same selection as UniRax but finer. Index 1 shows 1000 × Unitkwhd(X), i.e. 24 × X, with one
    ''' decimal (200 gives "4800.0"), and index 2 shows two decimals.
    ''' </summary>
    Public Function UniRax2(ByVal X) As String
        If X > -998 Then
            Select Case StraMonIndex
                Case 1
                    UniRax2 = Format(1000 * Unitkwhd(X), "0.0")
                Case 2
                    UniRax2 = Format(X, "0.00")
                Case Else
            End Select
        Else
            UniRax2 = Format(X, "0.00")

        End If
    End Function
    ''' <summary>
    ''' Like UniRax2, with two decimals for index 1 and three for index 2 and for values at or below
    ''' -998.
    ''' </summary>
    Public Function UniRax3(ByVal X) As String
        If X > -998 Then
            Select Case StraMonIndex
                Case 1
                    UniRax3 = Format(1000 * Unitkwhd(X), "0.00")
                Case 2
                    UniRax3 = Format(X, "0.000")
                Case Else
            End Select
        Else
            UniRax3 = Format(X, "0.000")
        End If
    End Function

    ''' <summary>
    ''' Multiplies by 0.024 (24/1000), so 250 becomes 6. The marker -999 is returned unchanged.
    ''' </summary>
    Public Function Unitkwhd(ByVal X) As Single
        If (X <> -999) Then
            Unitkwhd = 0.024 * X
        Else
            Unitkwhd = X
        End If
    End Function

    ''' <summary>
    ''' Returns a standard normal value from two Rnd draws by the Box–Muller transform, sqrt(-2 ln
    ''' x1) × cos(2π x2).
    ''' </summary>
    Public Function Gauss() As Single
        Dim sw As Short = -1
        Dim x1 As Double
        Dim x2 As Double
        Dim w As Double
        x1 = 0.0
        x2 = 0.0
        w = 0.0
        If (sw) Then
            x1 = Rnd()
            x2 = Rnd()
            ' Rnd can return 0, and Log(0) is minus infinity. The floor of 0.001 caps the
            ' magnitude at about 3.72.
            If x1 <= 0.0 Then x1 = 0.001
            w = System.Math.Sqrt(-2 * System.Math.Log(x1))
            Gauss = w * System.Math.Cos(2 * System.Math.PI * x2)
            sw = 0
        Else
            Gauss = w * System.Math.Sin(2 * System.Math.PI * x2)
            sw = -1
        End If
    End Function


    ''' <summary>
    ''' Interpolates linearly in table aa, where aa(z) belongs to X = 1 + z/10. When z falls outside
    ''' 1–28 (X below 1.1, or 3.9 and up), it returns 1 / factor(1 / X) instead.
    ''' </summary>
    Public Function gamma_k(ByVal X) As Single

        Dim f As Single
        Dim f0 As Single
        Dim f1 As Single
        Dim aa(29) As Single
        Dim z As Short

        aa(0) = 1.0
        aa(1) = 1.036
        aa(2) = 1.063
        aa(3) = 1.083
        aa(4) = 1.097
        aa(5) = 1.108
        aa(6) = 1.115
        aa(7) = 1.121
        aa(8) = 1.124
        aa(9) = 1.127
        aa(10) = 1.128
        aa(11) = 1.129
        aa(12) = 1.129
        aa(13) = 1.129
        aa(14) = 1.128
        aa(15) = 1.127
        aa(16) = 1.126
        aa(17) = 1.125
        aa(18) = 1.123
        aa(19) = 1.121
        aa(20) = 1.12
        aa(21) = 1.118
        aa(22) = 1.117
        aa(23) = 1.115
        aa(24) = 1.113
        aa(25) = 1.111
        aa(26) = 1.11
        aa(27) = 1.108
        aa(28) = 1.106
        aa(29) = 1.105


        ' f is the fraction between table points. X = 1.55 gives 5.5, so z = 5, f = 0.5, and the
        ' result is 0.5 × 1.108 + 0.5 × 1.115 = 1.1115.
        f = (X - 1) * 10 - Int((X - 1) * 10)

        z = Int((X - 1) * 10)
        ' The upper limit 28 keeps aa(z + 1) inside the table's last index, 29.
        If (z < 1 Or z > 28) Then
            gamma_k = 1 / factor(1 / X)
        Else
            f0 = aa(z)
            f1 = aa(z + 1)
            gamma_k = (1 - f) * f0 + f * f1
        End If
    End Function

    ''' <summary>
    ''' Stirling-type approximation of X factorial: sqrt(2πX) × X^X × e^(−X + 0.9/(12X)).
    ''' </summary>
    Public Function factor(ByVal X) As Single
        factor = System.Math.Sqrt(2 * System.Math.PI * X) * X ^ X * System.Math.Exp(-X + 0.9 / (12 * X))
    End Function

    ''' <summary>
    ''' Four-quadrant arctangent of Y/X in radians, from −π to π, the same as Math.Atan2(Y, X). X =
    ''' 0 gives ±π/2 by the sign of Y, or 0 when both are 0. Y = 0 gives π for negative X, and 0
    ''' otherwise.
    ''' </summary>
    Public Function AtanS(ByVal X As Single, ByVal Y As Single) As Single
        If X = 0 Then
            AtanS = System.Math.Sign(Y) * Ord(Y <> 0) * 0.5 * System.Math.PI
        ElseIf Y = 0 Then
            AtanS = Ord(X < 0) * System.Math.PI
        Else
            ' Atan only spans −π/2 to π/2, so negative X shifts the result by π. X = −1, Y = −1
            ' gives π/4 − π = −3π/4.
            AtanS = System.Math.Atan(Y / X) - Ord(X < 0 And Y < 0) * System.Math.PI + Ord(X < 0 And Y > 0) * System.Math.PI
        End If
    End Function

    ''' <summary>
    ''' Maps a true value to 1 and a false one to 0, unlike CInt(True), which is -1.
    ''' </summary>
    Public Function Ord(ByVal Bool) As Integer
        If Bool Then
            Ord = 1
        Else
            Ord = 0
        End If
    End Function

    ''' <summary>
    ''' Reads A as degrees.minutes, with the fraction holding minutes, and scales by DGTORD. 46.30
    ''' gives 0.30 / 0.6 = 0.5, so 46.5 before scaling. -7.30 gives −7.5 because Fix and the
    ''' fraction share the sign.
    ''' </summary>
    Public Function DegToRad(ByVal A As Single) As Single
        DegToRad = DGTORD * ((A - Fix(A)) / 0.6 + Fix(A))
    End Function

    ''' <summary>
    ''' Builds a short key from a name. It keeps the trimmed first 8 characters, removes spaces,
    ''' dots, apostrophes and parentheses, replaces the listed lowercase accented vowels, and
    ''' returns 4 characters. "St. Gallen" becomes "St. Gall", then "StGall", then "StGa". Uppercase
    ''' accented letters pass through.
    ''' </summary>
    Public Function FileString(ByVal String1 As String) As String
        Dim FilStr As String
        Dim Filstr1 As String
        Dim iPosi As Short

        Filstr1 = Trim(Left(String1, 8))
        iPosi = InStr(Filstr1, " ")
        ' Each pass cuts out the first occurrence by joining the text before and after it, then
        ' searches again from the start; every loop below works this way.
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, " ")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, ".")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, ".")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "'")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "'")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "(")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "(")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, ")")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, ")")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ä")
        Do While iPosi > 0
            ' From here on characters are replaced rather than removed, so the length no longer
            ' changes.
            FilStr = Left(Filstr1, iPosi - 1) + "a" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ä")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ö")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "o" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ö")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ü")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "u" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ü")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "à")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "a" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "à")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "é")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "e" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "é")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "è")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "e" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "è")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ò")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "o" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ò")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ó")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "o" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ó")
            Filstr1 = FilStr
        Loop

        FileString = Left(Filstr1, 4)
    End Function

    ''' <summary>
    ''' Replaces the same accented vowels as FileString in the trimmed first 30 characters, but
    ''' keeps spaces and punctuation.
    ''' </summary>
    Public Function clear_specialsigns(ByVal String1 As String) As String
        Dim FilStr As String
        Dim Filstr1 As String
        Dim iPosi As Short

        Filstr1 = Trim(Left(String1, 30))

        iPosi = InStr(Filstr1, "ä")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "a" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ä")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ö")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "o" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ö")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ü")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "u" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ü")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "à")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "a" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "à")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "é")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "e" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "é")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "è")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "e" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "è")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ò")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "o" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ò")
            Filstr1 = FilStr
        Loop

        iPosi = InStr(Filstr1, "ó")
        Do While iPosi > 0
            FilStr = Left(Filstr1, iPosi - 1) + "o" + Right(Filstr1, Len(Filstr1) - iPosi)
            iPosi = InStr(FilStr, "ó")
            Filstr1 = FilStr
        Loop

        clear_specialsigns = Left(Filstr1, 30)

    End Function

    ''' <summary>
    ''' Formats X by StraMonIndex: 0 raw, 1 UnitMJm2m1, 2 UnitkJh, 3 UnitBtu, 4 UnitkWh, 5 UnitWh, 6
    ''' Unitkwhd with two decimals. The others are rounded to integers. m is 0–11 for a month, 12,
    ''' or negative in the month-aware conversions. Other indices give Nothing.
    ''' </summary>
    Public Function UniGX(ByVal X As Single, ByVal m As Short) As String
        If (X <> -999) Then
            Select Case StraMonIndex + 1
                Case 1
                    UniGX = Format(X, "0")
                Case 2
                    UniGX = Format(UnitMJm2m1(X, m), "0")
                Case 3
                    UniGX = Format(UnitkJh(X), "0")
                Case 4
                    UniGX = Format(UnitBtu(X), "0")
                Case 5
                    UniGX = Format(UnitkWh(X, m), "0")
                Case 6
                    UniGX = Format(UnitWh(X, m), "0")
                Case 7
                    UniGX = Format(Unitkwhd(X), "0.00")
                Case Else
            End Select
        Else
            UniGX = Format(X, "0")
        End If
    End Function

    ''' <summary>
    ''' Formats by TempIndex: 0 with one decimal, 1 tenfold as an integer, 2 through UnitF rounded
    ''' to one decimal. The marker prints as "-999.0".
    ''' </summary>
    Public Function UniTX(ByVal X As Single) As String
        If (X <> -999) Then
            Select Case TempIndex + 1
                Case 1
                    UniTX = Format(X, "0.0")
                Case 2
                    UniTX = Format(Unit10m1(X), "0")
                Case 3
                    UniTX = Format(System.Math.Round(UnitF(X), 1), "0.0")
                Case Else
            End Select
        Else
            UniTX = Format(X, "0.0")
        End If
    End Function

    ''' <summary>
    ''' For m 0–11 the factor is 0.0864 × DaysPerMonth(m), so 100 in a 31-day month gives 267.84. m
    ''' = 12 uses 31.5 (≈ 0.0864 × 365), and negative m uses 0.0036. An m above 12 leaves the result
    ''' 0.
    ''' </summary>
    Public Function UnitMJm2m1(ByVal X As Single, ByVal m As Short) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then
                UnitMJm2m1 = X * 0.0864 * DaysPerMonth(m)
            ElseIf m = 12 Then
                UnitMJm2m1 = X * 31.5
            ElseIf m < 0 Then
                UnitMJm2m1 = X * 0.0036
            End If
        Else
            UnitMJm2m1 = X
        End If
    End Function

    Public Function UnitkJh(ByVal X As Single) As Single
        If X <> -999 Then
            UnitkJh = 3.6 * X
        Else
            UnitkJh = X
        End If
    End Function

    ''' <summary>
    ''' Scales by 2.9528 for UniPX.
    ''' </summary>
    Public Function UnitHg(ByVal X As Single) As Single
        If X <> -999 Then
            UnitHg = 2.9528 * X
        Else
            UnitHg = X
        End If
    End Function

    ''' <summary>
    ''' Scales by 0.317; UnitBtuInv divides back.
    ''' </summary>
    Public Function UnitBtu(ByVal X As Single) As Single
        If X <> -999 Then
            UnitBtu = 0.317 * X
        Else
            UnitBtu = X
        End If
    End Function

    ''' <summary>
    ''' Month-aware like UnitMJm2m1 with 0.024 per day, so 100 in a 30-day month gives 72. m = 12
    ''' uses 8.76 (0.024 × 365) and negative m 0.001.
    ''' </summary>
    Public Function UnitkWh(ByVal X As Single, ByVal m As Short) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then
                UnitkWh = X * 0.024 * DaysPerMonth(m)
            ElseIf m = 12 Then
                UnitkWh = X * 8.76
            ElseIf m < 0 Then
                UnitkWh = X * 0.001
            End If
        Else
            UnitkWh = X
        End If
    End Function

    ''' <summary>
    ''' UnitkWh × 1000: 24 per day, 8760 for m = 12, and X unchanged for negative m.
    ''' </summary>
    Public Function UnitWh(ByVal X As Single, ByVal m As Short) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then
                UnitWh = X * 24 * DaysPerMonth(m)
            ElseIf m = 12 Then
                UnitWh = X * 8760
            ElseIf m < 0 Then
                UnitWh = X
            End If
        Else
            UnitWh = X
        End If
    End Function
    Public Function Unit10m1(ByVal X As Single) As Single
        If (X <> -999) Then
            Unit10m1 = X * 10
        Else
            Unit10m1 = X
        End If
    End Function
    ''' <summary>
    ''' Celsius to Fahrenheit: 20 gives 68.
    ''' </summary>
    Public Function UnitF(ByVal X) As Single
        If (X <> -999) Then
            UnitF = X * 1.8 + 32

        Else
            UnitF = X * 1.8 + 32
        End If
    End Function

    ''' <summary>
    ''' Formats X with Y decimals (0–3) and swaps the first comma for a dot, so output always uses a
    ''' dot; "3,14" becomes "3.14". A Y outside 0–3 leaves the result Nothing.
    ''' </summary>
    Public Function KoTrm(ByVal X As Single, ByVal Y As Short) As String
        Select Case Y
            Case 0
                KoTrm = Format(X, "0")
            Case 1
                KoTrm = Format(X, "0.0")
            Case 2
                KoTrm = Format(X, "0.00")
            Case 3
                KoTrm = Format(X, "0.000")
        End Select

        Dim KPosi As Short
        KPosi = InStr(KoTrm, ",")
        If KPosi > 0 Then
            KoTrm = Left(KoTrm, KPosi - 1) + "." + Right(KoTrm, Len(KoTrm) - KPosi)
        End If
    End Function

    Public Function HMS(ByVal X As Single) As Single
        Dim HMS_Place As Object
        HMS_Place = System.Math.Round((Fix(X) + (X - Fix(X)) * 0.6), 2)
        If (X - Fix(X)) * 0.6 >= 0.595 Then HMS_Place = Fix(HMS_Place) + 1
        HMS = HMS_Place
    End Function
    Public Function RadToDeg(ByVal A) As Single
        RadToDeg = (A * RDTODG - Fix(A * RDTODG)) * 0.6 + Fix(A * RDTODG)
    End Function

    ''' <summary>
    ''' Pads with zeros to width Y, counting a minus sign that stays in front: "7" with Y = 3 gives
    ''' "007", and "-5" gives "-05". The pad must be at most 6 characters, the size of co.
    ''' </summary>
    Public Function LnTrm0(ByVal X As String, ByVal Y As Short) As String
        Static co(6) As String
        co(0) = ""
        co(1) = "0"
        co(2) = "00"
        co(3) = "000"
        co(4) = "0000"
        co(5) = "00000"
        co(6) = "000000"

        X = Trim(X)
        Dim Len_X As Short
        Len_X = Len(X)
        If Val(X) >= 0 Then
            If Len_X < Y Then X = co(Y - Len_X) + X
        Else
            If Len_X < Y Then X = "-" + co(Y - Len_X) + Right(X, Len_X - 1)
        End If
        LnTrm0 = X
    End Function

    ''' <summary>
    ''' Inverse of UniGX selected by StraInvIndex, dividing by the matching factors. Index 5 divides
    ''' UnitkWhInv by 1000, undoing UnitWh = 1000 × UnitkWh. The marker prints as "-999.0".
    ''' </summary>
    Public Function UniGXInv(ByVal X As Single, ByVal m As Short) As String
        If (X <> -999) Then
            Select Case StraInvIndex + 1
                Case 1
                    UniGXInv = Format(X, "0")
                Case 2
                    UniGXInv = Format(UnitMJm2m1Inv(X, m), "0")
                Case 3
                    UniGXInv = Format(UnitkJhInv(X), "0")
                Case 4
                    UniGXInv = Format(UnitBtuInv(X), "0")
                Case 5
                    UniGXInv = Format(UnitkWhInv(X, m), "0")
                Case 6
                    UniGXInv = Format(UnitkWhInv(X, m) / 1000, "0")
                Case 7
                    UniGXInv = Format(UnitkWhd_inv(X), "0.00")
                Case Else
            End Select
        Else
            UniGXInv = Format(X, "0.0")
        End If
    End Function

    ''' <summary>
    ''' Inverse of UniTX by TempInvIndex: index 1 divides by 10, and index 2 converts back with
    ''' UnitFInv.
    ''' </summary>
    Public Function UniTXInv(ByVal X As Single) As String
        If (X <> -999) Then
            Select Case TempInvIndex + 1
                Case 1
                    UniTXInv = Format(X, "0.0")
                Case 2
                    UniTXInv = Format(Unit10m1Inv(X), "0")
                Case 3
                    UniTXInv = Format(System.Math.Round(UnitFInv(X), 1), "0.0")
                Case Else
            End Select
        Else
            UniTXInv = Format(X, "0.0")
        End If
    End Function

    ''' <summary>
    ''' Divides by the factors UnitMJm2m1 multiplies by, so 267.84 in a 31-day month gives 100.
    ''' </summary>
    Public Function UnitMJm2m1Inv(ByVal X As Single, ByVal m As Short) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then
                UnitMJm2m1Inv = X / (0.0864 * DaysPerMonth(m))
            ElseIf m = 12 Then
                UnitMJm2m1Inv = X / 31.5
            ElseIf m < 0 Then
                UnitMJm2m1Inv = X / 0.0036
            End If
        Else
            UnitMJm2m1Inv = X
        End If
    End Function

    Public Function UnitkJhInv(ByVal X As Single) As Single
        If X <> -999 Then
            UnitkJhInv = X / 3.6
        Else
            UnitkJhInv = X
        End If
    End Function

    Public Function UnitBtuInv(ByVal X As Single) As Single
        If X <> -999 Then
            UnitBtuInv = X / 0.317
        Else
            UnitBtuInv = X
        End If
    End Function

    ''' <summary>
    ''' Inverse of UnitkWh: 72 in a 30-day month gives 100.
    ''' </summary>
    Public Function UnitkWhInv(ByVal X As Single, ByVal m As Short) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then
                UnitkWhInv = X / (0.024 * DaysPerMonth(m))
            ElseIf m = 12 Then
                UnitkWhInv = X / 8.76
            ElseIf m < 0 Then
                UnitkWhInv = X / 0.001
            End If
        Else
            UnitkWhInv = X
        End If
    End Function

    Public Function Unit10m1Inv(ByVal X As Single) As Single
        If (X <> -999) Then
            Unit10m1Inv = X / 10
        Else
            Unit10m1Inv = X
        End If
    End Function
    ''' <summary>
    ''' (X − 32) / 1.8, so 68 gives 20.
    ''' </summary>
    Public Function UnitFInv(ByVal X As Single) As Single
        If X <> -999 Then
            UnitFInv = (X - 32) / 1.8
        Else
            UnitFInv = X
        End If
    End Function

    ''' <summary>
    ''' Returns 100 × ep(tdx) / ep(ttx) when tdx lies strictly between -80 and 50 and ttx between
    ''' -80 and 70, else -999. Equal arguments give 100.
    ''' </summary>
    Public Function rhcalc(ByVal tdx As Single, ByVal ttx As Single) As Single
        If (tdx > -80 And tdx < 50 And ttx > -80 And ttx < 70) Then
            rhcalc = 100 * ep(tdx) / ep(ttx)
        Else
            rhcalc = -999
        End If
    End Function

    Public Function UnitkWhd_inv(ByVal X As Single) As Single
        ' 41.6667 ≈ 1/0.024, undoing Unitkwhd: 6 gives about 250.
        If X <> -999 Then UnitkWhd_inv = X * 41.6667 ' 1 / 0.024
    End Function

    ''' <summary>
    ''' Like UniGXInv without a month: index 1 uses UnitMJm2m1_hInv and index 4 UnitkWh_hInv.
    ''' Indices from 5 give Nothing.
    ''' </summary>
    Public Function UniGX_hInv(ByVal X As Single) As String
        If (X <> -999) Then
            Select Case StraInvIndex + 1
                Case 1
                    UniGX_hInv = Format(X, "0")
                Case 2
                    UniGX_hInv = Format(UnitMJm2m1_hInv(X), "0")
                Case 3
                    UniGX_hInv = Format(UnitkJhInv(X), "0")
                Case 4
                    UniGX_hInv = Format(UnitBtuInv(X), "0")
                Case 5
                    UniGX_hInv = Format(UnitkWh_hInv(X), "0")
                Case Else
            End Select
        Else
            UniGX_hInv = Format(X, "0.0")
        End If
    End Function

    Public Function UnitMJm2m1_hInv(ByVal X As Single) As Single
        If X <> -999 Then
            ' 1000/3.6 ≈ 277.8, the same as dividing by 0.0036 in UnitMJm2m1Inv with negative m.
            UnitMJm2m1_hInv = 1000 * X / 3.6
        Else
            UnitMJm2m1_hInv = X
        End If
    End Function

    Public Function UnitkWh_hInv(ByVal X As Single) As Single
        If X <> -999 Then
            UnitkWh_hInv = X * 1000
        Else
            UnitkWh_hInv = X
        End If
    End Function

    ''' <summary>
    ''' Inverse of GeoKoord2: turns LaKoX and LaKoY back into the latitude and longitude globals and
    ''' refreshes latrad and lonrad through DGTORD. GeoY is the offset from LaKoX 600 and GeoX from
    ''' LaKoY 200, both in thousands of kilometres.
    ''' </summary>
    Public Sub chkoord2()

        Dim GeoX As Double
        Dim GeoY As Double
        Dim GeoLon As Double
        Dim GeoLat As Double
        GeoY = (LaKoX * 1000 - 600000) / 1000000
        GeoX = (LaKoY * 1000 - 200000) / 1000000

        GeoLon = 2.6779094 + 4.728982 * GeoY + 0.791484 * GeoY * GeoX _
            + 0.1306 * GeoY * GeoX ^ 2 - 0.0436 * GeoY ^ 3

        GeoLat = 16.9023892 + 3.238272 * GeoX - 0.270978 * GeoY ^ 2 _
        - 0.002528 * GeoX ^ 2 - 0.0447 * GeoY ^ 2 * GeoX - 0.014 * GeoX ^ 3

        ' The polynomial yields units of 10000 arc-seconds, so × 100 / 36 gives degrees. LaKoX
        ' 600, LaKoY 200 give about 46.9511° and 7.4386°.
        latitude = (GeoLat * 100) / 36
        longitude = (GeoLon * 100) / 36
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD

    End Sub

    ''' <summary>
    ''' Right-aligns X in width Y with up to 8 spaces, then swaps the first comma for a dot: "3,5"
    ''' with Y = 5 gives "  3.5".
    ''' </summary>
    Public Function LnTrm(ByVal X As String, ByVal Y As Short) As String

        Static cp(8) As String
        Dim cp_i As Short
        cp(0) = ""
        cp(1) = " "
        cp(2) = "  "
        cp(3) = "   "
        cp(4) = "    "
        cp(5) = "     "
        cp(6) = "      "
        cp(7) = "       "
        cp(8) = "        "

        X = Trim(X)
        cp_i = Len(X)
        If cp_i < Y Then X = cp(Y - cp_i) + X
        LnTrm = X
        cp_i = InStr(LnTrm, ",")
        If cp_i > 0 Then LnTrm = Left(LnTrm, cp_i - 1) + "." + Right(LnTrm, Len(LnTrm) - cp_i)
    End Function

    ''' <summary>
    ''' Right-aligns X in width Y (up to 4 spaces) and appends a dot only when padding was added.
    ''' "12" with Y = 4 gives "  12.", while a string already Y long comes back without the dot.
    ''' </summary>
    Public Function LnTrP(ByVal X As String, ByVal Y As Short) As String
        Static cp(4) As String
        Dim cp_i As Short
        cp(0) = ""
        cp(1) = " "
        cp(2) = "  "
        cp(3) = "   "
        cp(4) = "    "
        X = Trim(X)
        LnTrP = X
        cp_i = Len(X)
        If cp_i < Y Then LnTrP = cp(Y - cp_i) + X + "."

    End Function

    Public Function Unitkn(ByVal X As Single) As Single
        If X <> -999 Then
            ' 1.944 converts metres per second to knots.
            Unitkn = X * 1.944
        Else
            Unitkn = X
        End If
    End Function

    ''' <summary>
    ''' Formats by WindIndex: 0 as is, 1 tenfold as an integer, 2 Unitkn, 3 Unitkmh. Other indices
    ''' give Nothing.
    ''' </summary>
    Public Function UniFX(ByVal X As Single) As String
        If X <> -999 Then
            Select Case WindIndex + 1
                Case 1
                    UniFX = Format(X, "0.0")
                Case 2
                    UniFX = Format(Unit10m1(X), "0")
                Case 3
                    UniFX = Format(Unitkn(X), "0.0")
                Case 4
                    UniFX = Format(Unitkmh(X), "0.0")
            End Select
        Else
            UniFX = Format(X, "0.0")
        End If
    End Function

    Public Function Unitkmh(ByVal X As Single) As Single
        If X <> -999 Then
            Unitkmh = X * 3.6
        Else
            Unitkmh = X
        End If
    End Function

    ''' <summary>
    ''' Prints X unchanged when it is -999 or Not DruckIndex is true. Otherwise it prints UnitHg(X),
    ''' so 1013 gives "2991".
    ''' </summary>
    Public Function UniPX(ByVal X As Single) As String
        If Not DruckIndex Or X = -999 Then
            UniPX = Format(X, "0")
        ElseIf DruckIndex <> 0 Then
            UniPX = Format(UnitHg(X), "0")
        End If
    End Function

    ''' <summary>
    ''' Left-aligns X in width Y with up to 6 trailing spaces, then swaps the first comma for a dot:
    ''' "2,5" with Y = 5 gives "2.5  ".
    ''' </summary>
    Public Function LnTrmLeft(ByVal X As String, ByVal Y As Short) As String
        Static cp(6) As String
        Dim cp_i As Short
        cp(0) = ""
        cp(1) = " "
        cp(2) = "  "
        cp(3) = "   "
        cp(4) = "    "
        cp(5) = "     "
        cp(6) = "      "

        X = Trim(X)
        cp_i = Len(X)
        If cp_i < Y Then
            X = X + cp(Y - cp_i)
        End If
        LnTrmLeft = X
        cp_i = InStr(LnTrmLeft, ",")
        If cp_i > 0 Then LnTrmLeft = Left(LnTrmLeft, cp_i - 1) + "." + Right(LnTrmLeft, Len(LnTrmLeft) - cp_i)
    End Function

    ''' <summary>
    ''' Record layout for FileGet. VBFixedArray(4320) gives fd indices 0–4320, and AltitudeX indexes
    ''' fd by step_Long from 0.
    ''' </summary>
    Public Structure f4320i
        <VBFixedArray(4320)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(4320)
        End Sub
    End Structure

    ''' <summary>
    ''' One SRegRast.rdm row for InOutCH: indices 0–71, which is 72 Shorts, the 144-byte record
    ''' length.
    ''' </summary>
    Public Structure f72i
        <VBFixedArray(71)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(71)
        End Sub
    End Structure

    Public Structure f1412i
        <VBFixedArray(1412)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(1412)
        End Sub
    End Structure

    Public Structure f1927i
        <VBFixedArray(1927)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(1927)
        End Sub
    End Structure

    ''' <summary>
    ''' Upper bound 2501, the ind_datei AltitudeX derives for lat_koeff 45 (3601 × cos 46°).
    ''' </summary>
    Public Structure f2501i
        <VBFixedArray(2501)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(2501)
        End Sub
    End Structure

    ''' <summary>
    ''' Upper bound 3118, the ind_datei for lat_koeff 29 (3601 × cos 30°).
    ''' </summary>
    Public Structure f3118i
        <VBFixedArray(3118)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(3118)
        End Sub
    End Structure

    ''' <summary>
    ''' Upper bound 2590, the ind_datei for lat_koeff 43 (3601 × cos 44°).
    ''' </summary>
    Public Structure f2590i
        <VBFixedArray(2590)> Public fd() As Short
        Public Sub Initialize()
            ReDim fd(2590)
        End Sub
    End Structure


End Module
