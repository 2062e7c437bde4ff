Module Turbidity

    ''' <summary>
    ''' Returns Linke turbidity for the site at 1/12 degree. month 0 to 11 picks one monthly block
    ''' and 12 gives the mean of all twelve. The module-level altitude must be set before the call,
    ''' because the grid is scaled from cell height to site height.
    ''' </summary>
    Function TLxx(ByVal month, ByVal Lat, ByVal Lon) As Single
        Dim z, z0, zi, tl_file, i, terrainRow(), tldata9() As Short, TL As Single, TLa As Single

        'reads turbidity data from a random access file and selects the corresponding ones to the lat-lon pair
        ReDim terrainRow(4319) 'the number of points, from -90 to 90 with 1/12 degrees = 2160, from -180 to 180 with 1/12 degrees = 4320
        ReDim tldata9(4319)

        'reads height from the terrain datafile
        tl_file = FreeFile()

        Try
            FileOpen(tl_file, datadir & "topo_8d.rdm", OpenMode.Random, OpenAccess.Read, , 8640)
            'FileOpen opens the specified file number for random access. It's not specificed if it opens
            'the file for reading, but trying to write to it will lead to an error. Some limitation of
            'the VB random access file. The open mode determines the offset so that the first record is 1,
            'limiting the record to 8640 bytes.
            'Write into the zone buffer

            z0 = Int(Lon * 12) + 1 '12 values per degree lat-lon, in the longuitude direction 360/12
            ' The terrain grid starts at 0 degrees longitude and has row 1 at the north pole. For
            ' Lat 45, Lon -10 this gives zi = 541 and z0 = -119, which wraps to 4201.
            zi = Int((90 - Lat) * 12) + 1 '90 because it is latitude

            ' Wraps the column into 1 to 4320. Row zi is clamped only at the top, because Lat =
            ' -90 would give 2161.
            If z0 < 1 Then z0 = z0 + 4320
            If z0 > 4320 Then z0 = z0 - 4320
            If zi > 2160 Then zi = 2160

            ' A record is 8640 bytes, which is 4320 Shorts: one latitude row with one height per
            ' 1/12 degree of longitude.
            FileGet(tl_file, terrainRow, zi)
            'FileGet gets the specificed record from the random access file and reads is into a specified 
            'variable. Here it reads zi into terr_zone and converts it to the variables type.

            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            ' Callers get a plain Exception that carries only the message text. The original
            ' exception type is not passed on.
            Throw New Exception(ex.Message)

        End Try

        z = terrainRow(z0 - 1)
        If z < 0 Then z = 0
        zi = CShort(System.Math.Round(altitude))
        ' Scale-height correction from the cell height to the site height. For a cell at 500 and a
        ' site at 1500, exp(-1000/8435.2) is about 0.888, so turbidity drops by about 11%.
        TLa = System.Math.Exp(CShort(z - zi) / 8435.2)

        ' GETS AVERAGE VALUE OF TL FOR COEFF CALL
        tl_file = FreeFile()

        Try
            FileOpen(tl_file, datadir & "tldata3.rdm", OpenMode.Random, OpenAccess.Read, , 8640)

            'Write into the zone buffer
            z0 = Int((Lon + 180) * 12) + 1 '12 values per degree lat-lon, in the longuitude direction 360/12
            ' The turbidity grid runs from -180 degrees longitude and has row 1 at the south pole,
            ' unlike the terrain grid above. The two index pairs must not be swapped.
            zi = Int((90 + Lat) * 12) + 1 '90 because it is latitude

            If z0 < 1 Then z0 = z0 + 4320
            If z0 > 4320 Then z0 = z0 - 4320
            If zi > 2160 Then zi = 2160 'drop all latitudes beyond here in the turbidity file

            ' Each month is a block of 2160 rows, so month m uses record zi + m*2160. The annual
            ' case reads all twelve blocks.
            If month = 12 Then
                TL = 0
                For i = 0 To 11
                    FileGet(tl_file, tldata9, zi + i * 2160)
                    'FileGet gets the specificed record from the random access file and reads is into a specified 
                    'variable. Here it reads zi into terr_zone and converts it to the variables type.
                    'one record block per month, so here a loop is used and zi+i*2160
                    tli(i) = System.Math.Round(tldata9(z0 - 1) / 100 * TLa, 3)
                    ' Example: TL 3.0 gives a factor of 0.933, so the value becomes 2.80.
                    TL_reduction_factor = 1.133 - 0.0667 * tli(i) 'Linke 1999
                    tli(i) = tli(i) * TL_reduction_factor
                    TL = TL + tli(i)
                Next
                TL = TL / 12
                ' After the loop i is 12, so this writes element 12. tli must hold at least 13
                ' entries.
                tli(i) = TL

            Else
                TL = 0
                FileGet(tl_file, tldata9, zi + month * 2160)
                'FileGet gets the specificed record from the random access file and reads is into a specified 
                'variable. Here it reads zi into terr_zone and converts it to the variables type.

                TL = System.Math.Round(tldata9(z0 - 1) / 100 * TLa, 3)
                TL_reduction_factor = 1.133 - 0.0667 * TL
                TL = TL * TL_reduction_factor
            End If

            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)

        End Try

        Return TL

    End Function

    Function O3X(ByVal month, ByVal Lat, ByVal Lon) As Integer

        Dim z0, i, o3data_file As Short, o3data(359) As Short, O3 As Integer, zi As Short
        o3data_file = FreeFile()
        Try
            FileOpen(o3data_file, datadir & "o3data.rdm", OpenMode.Random, OpenAccess.Read, , 720)
            'WRITE INTO THE ZONE BUFFER
            z0 = Int(Lon + 180) + 1
            ' Int floors the value, so Lat -0.5 gives row 90 and Lat 0.5 gives row 91. Lat 90
            ' gives 181, which the next line clamps.
            zi = Int(Lat) + 91
            If zi > 180 Then zi = 180
            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360
            If month = 12 Then
                O3 = 0
                For i = 0 To 11
                    FileGet(o3data_file, o3data, zi + i * 180)
                    O3 = O3 + CInt(o3data(z0 - 1))
                    o3dbi(i) = CSng(o3data(z0 - 1))
                Next
                O3 = CInt((O3) / 12)
                ' i is 12 here, so o3dbi(12) holds the rounded annual mean and elements 0 to 11
                ' hold the months.
                o3dbi(i) = O3
            Else
                O3 = 0
                FileGet(o3data_file, o3data, zi + month * 180)
                O3 = CInt(o3data(z0 - 1))

            End If
            FileClose(o3data_file)

            ' Values from 1 to 169 are raised to 170 and values above 450 are capped. A zero value
            ' passes through unchanged.
            If O3 < 170 And O3 > 0 Then O3 = 170
            If O3 > 450 Then O3 = 450 'vey large ozone values twice the Trop\

        Catch ex As Exception

            FileClose(o3data_file)
            Throw New Exception(ex.Message)

        End Try

        Return O3

    End Function

    Function WvX(ByVal month, ByVal Lat, ByVal Lon) As Integer

        Dim Wv As Integer, z, z0, zi, i, h As Short
        Dim Wvdata(359) As Short, wvc As Object
        'Adjust altitude map if you want to use WV turbidity model

        Dim topo_100_file As Int16

        topo_100_file = FreeFile()

        Try
            FileOpen(topo_100_file, datadir & "topo_100s5.rdm", OpenMode.Random, OpenAccess.Read, , 720)

            'Get the altitude
            z0 = Int(Lon + 180) + 1
            ' topo_100s5 runs from -180 degrees longitude and has row 1 at the south pole.
            ' Floor(Lat+90)+1 equals the Int(Lat)+91 used for the water vapour file.
            zi = Int(Lat + 90) + 1
            If zi > 180 Then zi = 180
            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360

            FileGet(topo_100_file, wvdata, zi)
            z = wvdata(z0 - 1)
            If z < 0 Then z = 0 'to avoid problems
            ' standard case is 0 - 5000 altitude
            h = System.Math.Round(altitude)
            ' Water vapour uses a 4000 scale height. For a site 1000 above the cell, exp(-0.25) is
            ' about 0.78.
            wvc = System.Math.Exp((z - h) / 4000)
            FileClose(topo_100_file)
        Catch ex As Exception
            FileClose(topo_100_file)
            Throw New Exception(ex.Message)
        End Try

        Dim wvdata_file As Int16

        Try

            wvdata_file = FreeFile()

            FileOpen(wvdata_file, datadir & "wvdata.rdm", OpenMode.Random, OpenAccess.Read, , 720)

            'WRITE INTO THE ZONE BUFFER
            z0 = Int(Lon + 180) + 1
            zi = Int(Lat) + 91
            If zi > 180 Then zi = 180
            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360
            If month = 12 Then

                Wv = 0

                For i = 0 To 11
                    FileGet(wvdata_file, wvdata, zi + i * 180)
                    ' The annual value sums the rounded monthly values and then rounds their mean.
                    Wv = Wv + System.Math.Round(wvdata(z0 - 1) * wvc, 0) 'Must be floating 
                    wvdbi(i) = System.Math.Round(wvdata(z0 - 1) * wvc, 0) 'Must be floating 
                Next i

                Wv = System.Math.Round(Wv / 12, 0)
                wvdbi(i) = Wv

            Else
                Wv = 0
                FileGet(wvdata_file, wvdata, zi + month * 180)
                Wv = System.Math.Round(wvdata(z0 - 1) * wvc, 0)
            End If

            'STORE THE GPC ZONE AND AVERAGE VALUES IN ANOTHER BUFFER
            FileGet(wvdata_file, wvdata, 100)
            FileGet(wvdata_file, wvdata, 200)
            FileGet(wvdata_file, wvdata, 500)

            FileClose(wvdata_file)

            ' Keeps water vapour within 1 to 1000 in the file's units for both the monthly and the
            ' annual result.
            If Wv < 1 Then Wv = 1
            If Wv > 1000 Then Wv = 1000

        Catch ex As Exception

            FileClose(wvdata_file)
            Throw New Exception(ex.Message)

        End Try

        Return Wv

    End Function

    Function BeX(ByVal tl, ByVal W) As Single

        'calculates coefficient in linear model on transmission
        'single wl only
        '20-3-2001  SMALL MODIFICATION SO THAT WORKS ON AOT ALSO, W TO BE AOT

        'modifications suggested by comparison of srb exp model with more sophisticated model
        '8/2002 in particular, modifications for h= 15-20 km and 10-15 km, K1 for 20-15 km, and 5 -0 km same
        '15 cm water per line of sb1

        Dim k1, k2, k3, k4, temp, A, B As Object

        If W > 0 And tl > 0 Then

            ' This ratio is 1 at sea level and about 0.55 at 5000. It scales every coefficient
            ' below.
            temp = System.Math.Exp(-altitude / 8435.2) '% to 20,000 meters

            '% to 10,000 meters
            '% to 20,000 meters
            '% following "exact" calculations from Matlab fits in terms of
            '% T (scale factor) and W effective precipitable water
            '% where B and K2 adjust total tl, A and K1 adjust tl of O2

            k1 = 15.814 * temp ^ (-0.7174) '%!! effective, see below
            k2 = 2.1435 * temp ^ (-0.4077)
            A = 0.030617 + 0.0006 * temp
            B = 0.3523 - 0.1994 * temp

            k3 = k2 * W ^ (B)
            k4 = k1 * W ^ (A)

            BeX = (tl - (1.8494 + 0.2425 * W - 0.0203 * W ^ 2)) / (15.427 + 0.3153 * W - 0.0254 * W ^ 2)
            ' This value replaces the line above. At sea level with W = 2: k3 is about 2.383, k4
            ' is about 16.16, and tl = 3 gives about 0.038.
            BeX = (tl - k3) / k4
        Else
            BeX = -999
        End If

        'altitude dependence !! k2 from matlab fit, k1 effective
        ' case of maximum altitude 19,000 m
        ' k2(scale_height) = 17796.8016
        ' k1(scale_height) = 3200.282
        ' ((dk = deltak) for 5000 m ~ 1 % k2 , k1 effective
        ' dK1 = -.0755 *(ALTITUDE-500) ==> W = 2 ~ 19 %, W = 5 ~ 8.5 % trends ok
        'decreased coefficient sensitivity to precip water vapor above 5 km
        If BeX < 0.005 Then BeX = 0.005
        ' Together with the lower bound above, the result always lies between 0.005 and 1. The
        ' -999 set when W or tl is not positive is raised to 0.005.
        If BeX > 1 Then BeX = 1

    End Function

    Function TLxx_mr(ByVal month, ByVal Lat, ByVal Lon) As Single

        Dim z, z0, zi, tl_file, i, terrainRow() As Short, TL As Single, TLa As Single

        'reads turbidity data from a random access file and selects the corresponding ones to the lat-lon pair
        ReDim terrainRow(719)

        'reads height from the terrain datafile
        tl_file = FreeFile()

        Try
            FileOpen(tl_file, datadir & "topo_30.rdm", OpenMode.Random, OpenAccess.Read, , 1440)
            'FileOpen opens the specified file number for random access. It's not specificed if it opens
            'the file for reading, but trying to write to it will lead to an error. Some limitation of
            'the VB random access file. The open mode determines the offset so that the first record is 1,
            'limiting the record to 1440 bytes.
            'Write into the zone buffer

            z0 = Int((180 + Lon) * 2) + 1 '2 values per degree lat-lon, in the longuitude direction 360/2
            ' 0.5 degree grid, 720 Shorts in a 1440-byte record. Both longitude and latitude start
            ' at -180 and -90 here.
            zi = Int((90 + Lat) * 2) + 1 '90 because it is latitude

            If z0 < 1 Then z0 = z0 + 720
            If z0 > 720 Then z0 = z0 - 720
            If zi > 360 Then zi = 360

            FileGet(tl_file, terrainRow, zi)
            'FileGet gets the specificed record from the random access file and reads is into a specified 
            'variable. Here it reads zi into terr_zone and converts it to the variables type.

            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)


        End Try

        z = terrainRow(z0 - 1)
        If z < 0 Then z = 0
        zi = CShort(System.Math.Round(altitude))
        TLa = System.Math.Exp(CShort(z - zi) / 8435.2)


        Dim tldata9(4319) As Short

        tl_file = FreeFile()

        Try
            ' tldata3 has the 1/12 degree layout TLxx reads: 8640-byte rows, 2160 rows a month.
            FileOpen(tl_file, datadir & "tldata3.rdm", OpenMode.Random, OpenAccess.Read, , 8640)

            'Write into the zone buffer
            z0 = Int((Lon + 180) * 12) + 1 '12 values per degree lat-lon, in the longuitude direction 360/12
            zi = Int((90 + Lat) * 12) + 1 '90 because it is latitude

            If z0 < 1 Then z0 = z0 + 4320
            If z0 > 4320 Then z0 = z0 - 4320
            If zi > 2160 Then zi = 2160 'drop all latitudes beyond here in the turbidity file


            ' Monthly blocks are 2160 rows apart. This version applies no reduction factor.
            If month = 12 Then

                TL = 0
                For i = 0 To 11
                    FileGet(tl_file, tldata9, zi + i * 2160)
                    'FileGet gets the specificed record from the random access file and reads is into a specified 
                    'variable. Here it reads zi into terr_zone and converts it to the variables type.
                    'one record block per month, so here a loop is used and zi+i*2160

                    TL = TL + System.Math.Round(tldata9(z0 - 1) / 100 * TLa, 3)
                    tli(i) = System.Math.Round(tldata9(z0 - 1) / 100 * TLa, 3)

                Next
                TL = TL / 12
                tli(i) = TL

            Else

                TL = 0
                FileGet(tl_file, tldata9, zi + month * 2160)
                'FileGet gets the specificed record from the random access file and reads is into a specified 
                'variable. Here it reads zi into terr_zone and converts it to the variables type.
                TL = System.Math.Round(tldata9(z0 - 1) / 100 * TLa, 3)
            End If

            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)


        End Try

        Return TL

    End Function

    Function TLxx_lr(ByVal month, ByVal Lat, ByVal Lon) As Single

        Dim z, z0, zi, tl_file, i, terrainRow() As Short, TL As Single, TLa As Single, TLm As Single

        'reads turbidity data from a random access file and selects the corresponding ones to the lat-lon pair
        ReDim terrainRow(360 - 1)

        'reads height from the terrain datafile
        tl_file = FreeFile()

        Try
            FileOpen(tl_file, datadir & "topo_100.rdm", OpenMode.Random, OpenAccess.Read, , 720)

            ' topo_100 starts at 0 degrees longitude and has row 1 at the north pole, while
            ' tldata7 below starts at -180 and at the south pole.
            z0 = Int(Lon) + 1
            zi = Int(90 - Lat) + 1

            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360
            If zi > 180 Then zi = 180

            FileGet(tl_file, terrainRow, zi)
            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)

        End Try

        z = terrainRow(z0 - 1)
        If z < 0 Then z = 0
        zi = CShort(System.Math.Round(altitude))
        ' This version uses a 6000 scale height, unlike the 8435.2 used by the other turbidity
        ' readers.
        TLa = System.Math.Exp(CShort(z - zi) / 6000)

        Dim tldata9(359) As Single

        tl_file = FreeFile()

        Try
            ' tldata7 holds Singles, 360 x 4 = 1440 bytes per row, already in turbidity units, so
            ' there is no division by 100.
            FileOpen(tl_file, datadir & "tldata7.rdm", OpenMode.Random, OpenAccess.Read, , 1440)

            'Write into the zone buffer
            z0 = Int(Lon + 180) + 1
            zi = Int(90 + Lat) + 1

            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360

            If zi > 180 Then zi = 180

            If month = 12 Then

                TL = 0

                For i = 0 To 11

                    FileGet(tl_file, tldata9, zi + i * 180)
                    TLm = System.Math.Round(tldata9(z0 - 1) * TLa, 3)
                    TL_reduction_factor = 1.133 - 0.0667 * TLm
                    ' Bounding the factor to 0.8 to 1.05 leaves values untouched below TL about
                    ' 1.24 (factor 1.05). Above TL about 4.99 the factor stays at 0.8.
                    TL_reduction_factor = System.Math.Max(TL_reduction_factor, 0.8)
                    TL_reduction_factor = System.Math.Min(TL_reduction_factor, 1.05)
                    tli(i) = TLm * TL_reduction_factor
                    TL = TL + TLm * TL_reduction_factor

                Next

                TL = TL / 12
                ' Element 12 of tli holds the annual mean of the reduced monthly values.
                tli(i) = TL

            Else

                TL = 0
                FileGet(tl_file, tldata9, zi + month * 180)
                TL = System.Math.Round(tldata9(z0 - 1) * TLa, 3)
                TL_reduction_factor = 1.133 - 0.0667 * TL
                TL_reduction_factor = System.Math.Max(TL_reduction_factor, 0.8)
                TL_reduction_factor = System.Math.Min(TL_reduction_factor, 1.05)
                TL = TL * TL_reduction_factor

            End If

            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)

        End Try

        Return TL

    End Function

    Function Get_Altitude(ByVal Lat, ByVal Lon) As Single

        Dim z, z0, zi, Terrain_file, terr_zone() As Short, Altitude As Single

        'reads the terrain data from a random access file and selects the corresponding
        'zone buffer for the longitude-latitude pair

        'z0 is a longitude dimension, from -180 to 180 with 1/12 degrees = 4320
        'zi is a latitude dimension, from -90 to 90 with 1/12 degrees = 2160

        'make an array of 4320 items
        ReDim terr_zone(4319)

        'reads height from the terrain datafile
        Terrain_file = FreeFile()

        Try

            FileOpen(Terrain_file, datadir & "topo_8d.rdm", OpenMode.Random, OpenAccess.Read, , 8640)
            'FileOpen opens the specified file number for random access. It's not specificed if it opens
            'the file for reading, but trying to write to it will lead to an error. Some limitation of
            'the VB random access file. The open mode determines the offset so that the first record is 1,
            'limiting the record to 8640 bytes.
            'Write into the zone buffer

            z0 = Int(Lon * 12) + 1
            zi = Int((90 - Lat) * 12) + 1
            If z0 < 1 Then z0 = z0 + 4320
            If z0 > 4320 Then z0 = z0 - 4320
            If zi > 2160 Then zi = 2160

            FileGet(Terrain_file, terr_zone, zi)
            'FileGet gets the specificed record from the random access file and reads is into a specified 
            'variable. Here it reads zi into terr_zone and converts it to the variables type.

            FileClose(Terrain_file)

        Catch ex As Exception

            FileClose(Terrain_file)
            Throw New Exception(ex.Message)

        End Try

        z = terr_zone(z0 - 1)

        ' Negative cells are set to 0 so that sea points return sea level.
        If z < 0 Then z = 0

        Altitude = z

        Return Altitude

    End Function

    Function Get_altitude_srtm(ByVal lat, ByVal lon) As Single

        ' This function gets the altitude from the SRTM model, via the many points set-up in a file, i.e. not even globally
        ' but small scale only at the moment

        Dim Altitude As Single

        ' The lookup returns -999 when the service fails or has no coverage, and that arrives here
        ' as -999.0.
        Altitude = get_xml_online_altitude(lat, lon)

        Return Altitude

    End Function

    Function aotxx(ByVal month, ByVal Lat, ByVal Lon) As Single

        Dim z, z0, zi, tl_file, i, terrainRow() As Short, TL As Single, TLa As Single

        'reads turbidity data from a random access file and selects the corresponding ones to the lat-lon pair
        ReDim terrainRow(360 - 1)

        'reads height from the terrain datafile
        tl_file = FreeFile()

        Try
            FileOpen(tl_file, datadir & "topo_100.rdm", OpenMode.Random, OpenAccess.Read, , 720)

            z0 = Int(Lon) + 1
            zi = Int(90 - Lat) + 1

            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360
            If zi > 180 Then zi = 180

            FileGet(tl_file, terrainRow, zi)
            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)

        End Try

        z = terrainRow(z0 - 1)
        If z < 0 Then z = 0
        zi = CShort(System.Math.Round(altitude))
        TLa = System.Math.Exp(CShort(z - zi) / 8435.2)


        ' aotdata4 holds Singles in the same 1 degree layout as tldata7.
        Dim tldata2(359) As Single

        tl_file = FreeFile()

        Try
            FileOpen(tl_file, datadir & "aotdata4.rdm", OpenMode.Random, OpenAccess.Read, , 1440)

            'Write into the zone buffer
            z0 = Int(Lon + 180) + 1
            zi = Int(90 + Lat) + 1

            If z0 < 1 Then z0 = z0 + 360
            If z0 > 360 Then z0 = z0 - 360

            If zi > 180 Then zi = 180

            If month = 12 Then

                TL = 0

                For i = 0 To 11

                    FileGet(tl_file, tldata2, zi + i * 180)
                    aoti(i) = System.Math.Round(tldata2(z0 - 1) * TLa, 3)
                    TL = TL + aoti(i)

                Next

                TL = TL / 12
                ' Monthly values go to aoti(0 to 11) and the annual mean to aoti(12).
                aoti(i) = TL

            Else

                TL = 0
                FileGet(tl_file, tldata2, zi + month * 180)
                TL = System.Math.Round(tldata2(z0 - 1) * TLa, 3)

            End If

            FileClose(tl_file)

        Catch ex As Exception

            FileClose(tl_file)
            Throw New Exception(ex.Message)

        End Try

        Return TL

    End Function

#Region "xml_online"

    Function get_xml_online_altitude(ByVal lat As Single, ByVal lon As Single)

        ' We take global lat and lon, like in r.sun after a horizont map was determined
        Dim coords As String = KoTrm(latitude, 3) + "," + KoTrm(longitude, 3)
        Dim strFilename As String = "http://horizon-service.example/mn_horizon/mn_horizon.aspx?latlon=" + coords
        Dim srtm_altitude As Integer

        ' -999 stays the result on any failure, on an empty value or on no coverage.
        srtm_altitude = -999

        Try

            Dim reader As New Xml.XmlTextReader(strFilename) 'searches for it online and reads it
            reader.WhitespaceHandling = Xml.WhitespaceHandling.Significant
            reader.DtdProcessing = Xml.DtdProcessing.Ignore

            Dim srtm_altitude_str As String
            Dim srtm_coverage_str As String

            Do While reader.Read
                If reader.Name = "value" Then
                    srtm_altitude_str = reader.ReadString()
                    If srtm_altitude_str.Length > 0 Then
                        ' Val reads only a leading number and gives 0 for text that does not start
                        ' with one.
                        srtm_altitude = Val(srtm_altitude_str) 'converts it from string to integer value
                    Else
                        srtm_altitude = -999
                    End If
                End If
                ' The loop stops at the coverage element, so a value element placed after it is
                ' never read.
                If reader.Name = "coverage" Then
                    srtm_coverage_str = reader.ReadString()
                    If srtm_coverage_str <> "no" Then
                        'it has coverage
                        Exit Do
                    Else
                        'it has no coverage, exit srtm to the other altitude model
                        srtm_altitude = -999

                        Exit Do
                    End If
                End If
            Loop
            reader.Close()
        Catch ex As Exception
            'could not access to file but has no coverage and will go to the altitude transform anayway
            srtm_altitude = -999

        End Try

        Return (srtm_altitude)

    End Function
#End Region

End Module
