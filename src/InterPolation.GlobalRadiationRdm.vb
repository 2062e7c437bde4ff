' Estimates twelve monthly global horizontal irradiation values and their annual mean for the
' current site, and writes them into ghi. Candidate ground stations come from the mn60_stations
' table, filtered through a latitude/longitude box that widens until it holds enough rows. They
' are ranked by a great-circle distance weighted by altitude and latitude, and up to six of the
' nearest are kept. For each month, each station's value is scaled by a row of station_hhor3.txt
' and divided by GetGhex at that station. These values are averaged with inverse-distance weights
' and then multiplied by GetGhex at the site. Far from any station the result is blended with, or
' replaced by, GhInt_Sat, while a site at weighted distance 1 or less from a station takes that
' station's values directly.
Imports System.Math
Imports System.Data.OleDb

Partial Module InterPolation

  Sub GhInterPolGeo_rdm()

    'This is the final version of monthly ghi interpolation
    'for each month GHi  is adjusted relative to the mean ghi value

#Region "TABs"

    ' The arrays with 121 slots hold every station that passes the distance test, in row order;
    ' the six- and seven-slot arrays hold only the chosen nearest stations, at most six.
    Dim stw(120) As Short
    Dim stn(120) As String
    Dim latr(120) As Single
    Dim alt(120) As Short
    Dim dist(120), lonr(120) As Single
    Dim stn_ghi(120) As String
    Dim dist_stn(120), Dialat(120) As Single
    Dim alt_stn(120) As Short
    Dim lam(6), GHi_sat(6), gewicht(120), lon(120) As Single
    Dim dist_sphere As Single
    Dim GHi_stn(5) As Single
    Dim File_Dat As String = datadir & "stn2005v.mdb"
    Dim DB_con As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & File_Dat
    Dim LatLonGrid(11, 10) As Single 'Aray fuer Zuordnung von lat/lon-Koordinaten zu grid-Punkten
    Dim Dat(12) As Single

    Dim lat_stw, lon_stw As Single
    Dim alt_diff As Single
    Dim INEW, Bla, Bla4, intdiass, in_inter, imon, gsum As Short
    Dim faktor_lon, chord As Single
    Dim dist_faktor As Object
    Dim DBstas_n As Short
    Dim latmin, latmax, lonmin, lonmax As Short
    Dim DB_sta, sqldummy, tmp1, tmp2 As String
    Dim dist_alt, dist_alt_2 As Single
    Dim Dat_Bed As Boolean
    Dim dumd As Double
    Dim Fila2, Filb As Short
    Dim coslon_stw, sinlon_stw, sinlon_site, coslon_site, sinlat_stw, coslat_stw, sinlat_site, coslat_site As Single
    Dim usableFlag, interpw, summeee, gesamt, gewicht_point, disti, GHi_sat_2, GHi_me, GHi_mix As Single

    Dim DB As OleDbConnection
    Dim AdAdapter2 As OleDbDataAdapter

#End Region

    ' NotPossFlag is set to -1 only when no station is left for the month loop, and it is checked
    ' at the very end.
    NotPossFlag = 0

    Try

      DB = New OleDbConnection(DB_con)
      DB.Open()

      DB_sta = "SELECT * FROM mn60_stations"
      AdAdapter2 = New OleDbDataAdapter(DB_sta, DB)
      ' The whole station table is loaded once and the connection is closed; every later box
      ' search runs in memory through DataTable.Select.
      Dim Ds_Sta As Object = New DataTable("stations")
      AdAdapter2.Fill(Ds_Sta)
      DB.Close()

      ' ghi(12) starts at 0 because it accumulates the annual sum.
      ghi(12) = 0
      'Construction of a search area

      dist_alt = 200

      latmin = Round(latitude - 2, 0)
      latmax = Round(latitude + 2, 0)

      If Cos(latrad) > 0.01 Then
        ' The longitude half-width is divided by cos(latitude) so the box covers a similar ground
        ' distance both ways; at 60° latitude cos is 0.5, so the 2° box spans 4° of longitude.
        ' Near the poles the half-width is capped at 179.
        faktor_lon = Round((2 / Cos(latrad)), 0)
        If faktor_lon > 179 Then faktor_lon = 179
      Else
        faktor_lon = 179
      End If

      lonmin = Round(longitude - faktor_lon, 0)
      lonmax = Round(longitude + faktor_lon, 0)
      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      ' lonmin > lonmax only after lonmax wrapped past 180 or lonmin past -180, so the box
      ' crosses the 180 degree meridian and both sides are joined with OR.
      If (lonmin > lonmax) Then
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ") and (yn_gh1 = 1 or yn_gh2 = 1)"
      Else
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax & " and (yn_gh1 = 1 or yn_gh2 = 1)"
      End If

      Dim ADResult As DataRow()
      tmp1 = sqldummy : tmp2 = "wmonr DESC"
      ADResult = Ds_Sta.Select(tmp1, tmp2, DataViewRowState.CurrentRows)

      ' More than 10 rows in the 2° box keeps that box, and 2 to 10 rows tries the 3° box. With 0
      ' or 1 row the 3° box is skipped and the search goes straight to 5°. Each later box is kept
      ' once it has more than 10 rows, and the 20° box is kept whatever it returns.
      If ADResult.Length > 1 Then
        If ADResult.Length > 10 Then GoTo dist50
        dist_alt = 300
        'Construction of a search area
        latmin = Round(latitude - 3, 0)
        latmax = Round(latitude + 3, 0)

        If Cos(latrad) > 0.01 Then
          faktor_lon = Round((3 / Cos(latrad)), 0)
          If faktor_lon > 179 Then faktor_lon = 179
        Else
          faktor_lon = 179
        End If

        lonmin = Round(longitude - faktor_lon, 0)
        lonmax = Round(longitude + faktor_lon, 0)
        If lonmax > 180 Then lonmax = lonmax - 360
        If lonmin < -180 Then lonmin = lonmin + 360

        If (lonmin > lonmax) Then
          sqldummy = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ") and (yn_gh1 = 1 or yn_gh2 = 1)"
        Else
          sqldummy = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax & " and (yn_gh1 = 1 or yn_gh2 = 1)"
        End If

        tmp1 = sqldummy : tmp2 = "wmonr DESC"
        ADResult = Ds_Sta.Select(tmp1, tmp2, DataViewRowState.CurrentRows)

        If ADResult.Length > 10 Then GoTo dist50

      End If

' The adr5, adr10 and adr20 labels are also re-entered from the Select Case below when filtering
' keeps no station.
adr5:
      dist_alt = 500
      'Construction of a search area
      latmin = Round(latitude - 5, 0)
      latmax = Round(latitude + 5, 0)

      If Cos(latrad) > 0.01 Then
        faktor_lon = Round((5 / Cos(latrad)), 0)
        If faktor_lon > 179 Then faktor_lon = 179
      Else
        faktor_lon = 179
      End If

      lonmin = Round(longitude - faktor_lon, 0)
      lonmax = Round(longitude + faktor_lon, 0)
      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      If (lonmin > lonmax) Then
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ") and (yn_gh1 = 1 or yn_gh2 = 1)"
      Else
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax & " and (yn_gh1 = 1 or yn_gh2 = 1)"
      End If
      tmp1 = sqldummy : tmp2 = "wmonr DESC"
      ADResult = Ds_Sta.Select(tmp1, tmp2, DataViewRowState.CurrentRows)

      If ADResult.Length > 10 Then GoTo dist50

adr10:
      dist_alt = 1000
      'Construction of a search area
      latmin = Round(latitude - 10, 0)
      latmax = Round(latitude + 10, 0)

      If Cos(latrad) > 0.01 Then
        faktor_lon = Round((10 / Cos(latrad)), 0)
        If faktor_lon > 179 Then faktor_lon = 179
      Else
        faktor_lon = 179
      End If

      lonmin = Round(longitude - faktor_lon, 0)
      lonmax = Round(longitude + faktor_lon, 0)
      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      If (lonmin > lonmax) Then
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ") and (yn_gh1 = 1 or yn_gh2 = 1)"
      Else
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax & " and (yn_gh1 = 1 or yn_gh2 = 1)"
      End If

      tmp1 = sqldummy : tmp2 = "wmonr DESC"
      ADResult = Ds_Sta.Select(tmp1, tmp2, DataViewRowState.CurrentRows)

      If ADResult.Length > 10 Then GoTo dist50

adr20:
      dist_alt = 2000
      'Construction of a search area
      latmin = Round(latitude - 20, 0)
      latmax = Round(latitude + 20, 0)

      If Cos(latrad) > 0.01 Then
        faktor_lon = Round((20 / Cos(latrad)), 0)
        If faktor_lon > 179 Then faktor_lon = 179
      Else
        faktor_lon = 179
      End If

      lonmin = Round(longitude - faktor_lon, 0)
      lonmax = Round(longitude + faktor_lon, 0)
      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      If (lonmin > lonmax) Then
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ") and (yn_gh1 = 1 or yn_gh2 = 1)"
      Else
        sqldummy = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax & " and (yn_gh1 = 1 or yn_gh2 = 1)"
      End If

      tmp1 = sqldummy : tmp2 = "wmonr DESC"
      ADResult = Ds_Sta.Select(tmp1, tmp2, DataViewRowState.CurrentRows)

' A row is kept when its weighted distance is below dist_alt and its first six monthly values are
' not negative.
dist50:
      'filling of arrays with the found stations
      DBstas_n = 0

      If ADResult.Length > 0 Then
        Dim dist3 As Integer
        For dist3 = 0 To ADResult.Length - 1
          ' A row with a null in column 4 keeps usableFlag at -999, so neither test below takes it.
          usableFlag = -999
          If (IsDBNull(ADResult(dist3).Item(4))) Then GoTo adr_out

          lat_stw = CSng(ADResult(dist3).Item("lat")) * DGTORD
          lon_stw = CSng(ADResult(dist3).Item("lon")) * DGTORD

          sinlon_stw = Sin(lon_stw)
          coslon_stw = Cos(lon_stw)
          sinlon_site = Sin(lonrad)
          coslon_site = Cos(lonrad)

          sinlat_stw = Sin(lat_stw)
          coslat_stw = Cos(lat_stw)

          sinlat_site = Sin(latrad)
          coslat_site = Cos(latrad)

          ' The chord is the straight-line distance between the two points as unit-sphere vectors.
          ' 2*Asin(chord/2) turns it into the central angle in radians, which is multiplied by
          ' 6378 below to give kilometres.
          chord = Sqrt((coslat_stw * sinlon_stw - coslat_site * sinlon_site) ^ 2 +
                                      (coslat_stw * coslon_stw - coslat_site * coslon_site) ^ 2 +
                                      (sinlat_stw - sinlat_site) ^ 2)

          dist_sphere = 2 * Asin(chord / 2)
          If dist_sphere < 0 Then dist_sphere = -dist_sphere
          If dist_sphere > PI / 2 Then dist_sphere = dist_sphere - PI / 2

          ' The latitude penalty grows with the latitude offset; for example, a station 2° of
          ' latitude away near the equator gives 1 + 0.3*2*1 = 1.6. Because the (1 + mean sine)
          ' term is larger in the north, equal offsets cost more in the northern hemisphere.
          dist_faktor = 1 + 0.3 * (Abs(latrad - lat_stw)) * RDTODG * (1 + (sinlat_stw + sinlat_site) / 2)

          ' The horizontal kilometres are combined with 0.15 times the altitude difference. For a
          ' station 100 km away and 400 higher, this gives sqrt(100^2 + 60^2) ≈ 116.6 before the
          ' factor is applied.
          dist_alt_2 = dist_faktor * Sqrt((dist_sphere * 6378) ^ 2 + (0.15 * (ADResult(dist3).Item("alt") - altitude)) ^ 2)

          If dist_alt_2 < dist_alt Then
            ' The single-station call fills GHi2 column 0, which the test below reads.
            readsta_gh(1, ADResult(dist3).Item("wmonr"), "", "", "", "", "")
            ' Only months 0 to 5 of this station are checked, and usableFlag becomes -999 if any
            ' of them is negative.
            If GHi2(0, 0) >= 0 And GHi2(1, 0) >= 0 And GHi2(2, 0) >= 0 And GHi2(3, 0) >= 0 And
            GHi2(4, 0) >= 0 And GHi2(5, 0) >= 0 Then
              usableFlag = 1
            Else
              usableFlag = -999
            End If
          End If

adr_out:
          ' A station at weighted distance 1 or less counts as the site itself. It becomes the
          ' only station, and the search is left for the direct-copy path at dist50_2.
          If (dist_alt_2 <= 1 And usableFlag > -990) Then
            stn_ghi(0) = ADResult(dist3).Item("wmonr")
            dist_stn(0) = dist_alt_2
            Dialat(0) = ADResult(dist3).Item("lat")
            alt_stn(0) = ADResult(dist3).Item("alt")
            lam(0) = ADResult(dist3).Item("lon")
            DBstas_n = 1
            GoTo dist50_2
          ElseIf (dist_alt_2 < dist_alt And usableFlag > -990 And DBstas_n < 121) Then
            DBstas_n = DBstas_n + 1
            stn(DBstas_n - 1) = ADResult(dist3).Item("wmonr")
            dist(DBstas_n - 1) = dist_alt_2
            latr(DBstas_n - 1) = ADResult(dist3).Item("lat")
            alt(DBstas_n - 1) = ADResult(dist3).Item("alt")
            lonr(DBstas_n - 1) = ADResult(dist3).Item("lon")
          End If
        Next
      End If

      ' In case that no station is found, relax to the next larger grid
      If DBstas_n = 0 Then
        ' When no station is kept, the search retries with the next larger box. At 2000 no case
        ' matches, so the run continues with DBstas_n = 0 and the months become -999.
        Select Case dist_alt
          Case 200 To 300
            GoTo adr5
          Case 500
            GoTo adr10
          Case 1000
            GoTo adr20
        End Select
      End If

      ' Array.Sort reorders stn_sele together with its distance keys, and IndexOf by station
      ' number then recovers alt, lat and lon from the unsorted arrays. A duplicate station number
      ' always resolves to its first occurrence. Only the six nearest stations are copied on.
      If DBstas_n > 5 Then
        Dim dist_sele(), lat_sele(), lonsta_sele() As Single
        Dim stn_sele() As String
        ReDim dist_sele(DBstas_n - 1), lat_sele(DBstas_n - 1), lonsta_sele(DBstas_n - 1)
        ReDim stn_sele(DBstas_n - 1)
        Array.Copy(dist, dist_sele, DBstas_n)
        Array.Copy(stn, stn_sele, DBstas_n)
        Array.Copy(latr, lat_sele, DBstas_n)
        Array.Copy(lonr, lonsta_sele, DBstas_n)
        Array.Sort(dist_sele, stn_sele)

        For Bla = 0 To DBstas_n - 1
          INEW = Array.IndexOf(stn, stn_sele(Bla))
          alt_stn(Bla) = alt(INEW)
          lat_sele(Bla) = latr(INEW)
          lonsta_sele(Bla) = lonr(INEW)
        Next

        If (DBstas_n > 6) Then
          DBstas_n = 6
        End If

        Array.Copy(dist_sele, dist_stn, DBstas_n)
        Array.Copy(stn_sele, stn_ghi, DBstas_n)
        Array.Copy(lat_sele, Dialat, DBstas_n)
        Array.Copy(lonsta_sele, lam, DBstas_n)

      ElseIf (DBstas_n > 0) Then
        Array.Copy(dist, dist_stn, DBstas_n)
        Array.Copy(stn, stn_ghi, DBstas_n)
        Array.Copy(alt, alt_stn, DBstas_n)
        Array.Copy(latr, Dialat, DBstas_n)
        Array.Copy(lonr, lam, DBstas_n)
      End If

      '        Open the table for the hourly horizon, read in the lines belonging to the found stations and close it again
      Try
        ' Each line holds a station number followed by 12 values, and reading stops at the line
        ' matching stn_ghi(in_inter); in_inter is still 0 here. If no line matches, Dat keeps the
        ' last line read, and Dat scales every station's monthly value in the loop below.
        Fila2 = FreeFile()

        Dat_Bed = False
        FileOpen(Fila2, datadir & "station_hhor3.txt", OpenMode.Input)
        INEW = 0
        Do While Not EOF(Fila2)
          INEW = INEW + 1
          Input(Fila2, dumd)

          For Bla4 = 0 To 11
            Input(Fila2, Dat(Bla4))
          Next
          If dumd = stn_ghi(in_inter) Then
            Dat_Bed = True
            Exit Do
          End If
        Loop
        FileClose(Fila2)
      Catch ex As Exception
        'Zugriff nicht moeglich
        FileClose(Fila2) 'schliesse Datei falls noch geoeffnet
        ' The error is rethrown as a new Exception that carries only the message, and the outer
        ' Catch does the same.
        Throw New Exception(ex.Message)
      End Try

      'read the correct station
      readsta_gh(DBstas_n, stn_ghi(0), stn_ghi(1), stn_ghi(2), stn_ghi(3), stn_ghi(4), stn_ghi(5))

      imon = 0

      'Begin of the main loop over 12 months
      Do
        gsum = 0
        summeee = 0

        ' GHi_stn holds each station's adjusted value, and summeee sums the weights (1-g)^2/g^2
        ' with g = distance/dist_alt. With dist_alt 500, a station at 100 gives g = 0.2 and weight
        ' 16, and one at 250 gives weight 1. Values of -999 and a zero distance add nothing.
        For in_inter = 0 To DBstas_n - 1

          GHi_stn(in_inter) = -999
          If GHi2(imon, in_inter) > -999 Then

            GHi_sat(in_inter) = GetGhex(imon, Dialat(in_inter), lam(in_inter))
            'monthly ghi value

            GHi_stn(in_inter) = Dat(imon) * GHi2(imon, in_inter) / GHi_sat(in_inter)
            'monthly factors (f = GHI* / Ghi_sat)

          Else
            GHi_stn(in_inter) = -999
          End If
          gewicht_point = dist_stn(in_inter) / dist_alt
          If (GHi_stn(in_inter) > -100 And gewicht_point > 0) Then summeee = summeee + (1 - gewicht_point) ^ 2 / gewicht_point ^ 2

        Next

        ' disti ends as the smallest positive station distance, or 10000 if there is none.
        disti = 10000

        For intdiass = 0 To DBstas_n - 1
          If (dist_stn(intdiass) > 0 And dist_stn(intdiass) < disti) Then disti = dist_stn(intdiass)
          'Finding of the nearest station
        Next

        ' alt_diff compares the site altitude with AltitudeX_mr at the site coordinates and sets
        ' how the satellite blend is applied below.
        alt_diff = Abs(altitude - AltitudeX_mr(latitude, longitude))

        If DBstas_n > 0 Then

          gesamt = 0
          INEW = 0

          For in_inter = 0 To DBstas_n - 1
            gewicht_point = dist_stn(in_inter) / dist_alt
            If (GHi_stn(in_inter) > -100 And gewicht_point > 0) Then gesamt = gesamt + GHi_stn(in_inter) * ((1 - gewicht_point) ^ 2 / gewicht_point ^ 2)
          Next

          'estimation interpolated ghi value
          If (dist_stn(0) < 1 And GHi_stn(0) > -80) Then
            interpw = GHi_stn(0)
          ElseIf (summeee > 0) Then
            ' gesamt/summeee is the weighted mean of the station values, and it is rescaled by
            ' GetGhex at the site.
            interpw = (gesamt / summeee) * GetGhex(imon, latitude, longitude)
          Else
            interpw = -999
          End If

        Else

          interpw = -999
          ghi(imon) = -999
          NotPossFlag = -1

        End If

        'GHi is now calculated, but if no data for interpolation are available, take the satellte output instead
        If (disti > 50 Or interpw < -99) Then
          GHi_sat_2 = GhInt_Sat(imon)
          If (disti > 300) Then
            If (GHi_sat_2 >= 0) Then
              ghi(imon) = GHi_sat_2
            Else
              ghi(imon) = Round(interpw, 1)
            End If
          Else ' Merging of intpol and sat
            If GHi_sat_2 >= 0 Then
              GHi_me = Round(interpw, 1)
              If GHi_me >= 0 And GHi_sat_2 >= 0 Then

                GHi_mix = GHi_me * (1 - (disti - 50) / 300) +
                GHi_sat_2 * ((disti - 50) / 300)

                NotPossFlag = 0
                ' An alt_diff from 200 up to 600 shifts the result toward pure interpolation;
                ' alt_diff 400 gives half GHi_mix and half GHi_me. Below 200, and from 600 up,
                ' GHi_mix is used as is.
                If (alt_diff < 200) Then
                  ghi(imon) = GHi_mix
                ElseIf (alt_diff < 600) Then
                  ghi(imon) = GHi_mix * (1 - (alt_diff - 200) / 400) +
                  GHi_me * ((alt_diff - 200) / 400)
                Else
                  ghi(imon) = GHi_mix
                End If
              ElseIf GHi_me >= 0 Then
                ghi(imon) = GHi_me
                NotPossFlag = 0
              ElseIf GHi_sat_2 >= 0 Then
                GHi(imon) = GHi_sat_2
                NotPossFlag = 0
              Else
                GHi(imon) = -999
                ' -11988 is 12 × -999, so the division by 12 yields -999 when nothing else is
                ' added.
                GHi(12) = -11988
              End If
            Else
              ghi(imon) = Round(interpw, 1)
              NotPossFlag = 0
            End If
          End If

        Else

          ghi(imon) = Round(interpw, 1)

        End If

        ' Only valid months are summed; with a missing month the annual value is -999.
        If (ghi(imon) > -99) Then ghi(12) = ghi(12) + ghi(imon)

        imon = imon + 1

      Loop Until imon = 12

      ghi(12) = ghi(12) / 12
      ' IndexOf searches only months 0 to 11 for exactly -999.
      If Array.IndexOf(ghi, -999.0F, 0, 12) >= 0 Then ghi(12) = -999

      ' The sub returns here, so the ZonalMean_GH fallback at the end is reached only after the
      ' single-station path.
      Exit Sub

' The site coincides with one station, whose monthly values are copied unchanged.
dist50_2:
      'read in the lines belonging to the found stations
      Try
        Filb = FreeFile()

        Dat_Bed = False
        FileOpen(Filb, datadir & "station_hhor3.txt", OpenMode.Input)
        INEW = 0
        Do While Not EOF(Filb)
          INEW = INEW + 1
          Input(Filb, dumd)

          For Bla4 = 0 To 11
            Input(Filb, Dat(Bla4))
          Next
          If dumd = stn_ghi(in_inter) Then
            Dat_Bed = True
            Exit Do
          End If
        Loop
        FileClose(Filb)
      Catch ex As Exception
        FileClose(Filb)
        Throw New Exception(ex.Message)
      End Try

      readsta_gh(1, stn_ghi(0), stn_ghi(1), stn_ghi(2), stn_ghi(3), stn_ghi(4), stn_ghi(5))

      For imon = 0 To 11
        If (GHi2(imon, 0) > -999) Then
          ghi(imon) = GHi2(imon, 0)

          ' Once a month is -999, ghi(12) stays -999 and the annual sum stops.
          If ghi(12) > -999 Then ghi(12) = ghi(12) + ghi(imon)
        Else
          ghi(imon) = -999
          ghi(12) = -999
        End If
      Next imon
      If ghi(12) > -999 Then ghi(12) = ghi(12) / 12

    Catch ex As Exception
      ' Before rethrowing, the annual value is marked -999.
      For imon = 0 To 12
        ghi(12) = -999
      Next imon
      Throw New Exception(ex.Message)
    End Try

    ' A nonzero NotPossFlag or a missing annual value hands the site over to ZonalMean_GH.
    If NotPossFlag Or ghi(12) = -999 Then
      ZonalMean_GH()
      Exit Sub
    End If

  End Sub

End Module
