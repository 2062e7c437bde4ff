' Turns a horizon profile into sun-obstruction data for the site and the tilted plane. HoriChoose
' reads azimuth/elevation pairs in degrees and densifies them. It stores radians in the shared
' AzHor/HHor arrays, then computes the diffuse factors with RdZZ_numint and each day's horizon
' crossing times with TaSaSu. CrossHori, SunAbove and SunShine read those times from SAU/AnzSAu to
' give the sunlit fraction of an hour, so HoriChoose must run first. calc_horizonline and
' get_xml_online_file build a horizon file from a local terrain grid or an online service, then
' load it through HoriChoose.
Imports System.IO

Module horizont
    ''' <summary>
    ''' Romberg integration state shared by RdZZ_numint, Trapezoid and Interpolate: Sum accumulates
    ''' integrand values, Spacing is the current step, and Neu and Old hold the current and previous
    ''' rows of extrapolated estimates.
    ''' </summary>
    Private Sum, Spacing, Neu() As Double, Old() As Double
    ''' <summary>
    ''' Nspaces is the number of new midpoints added per refinement; Rep is the refinement level.
    ''' </summary>
    Private Nspaces, Rep As Short
    ''' <summary>
    ''' Holds the coverage text from the online horizon service; it is set to "no" before each
    ''' query.
    ''' </summary>
    Private coverage_yn As String
    ''' <summary>
    ''' Boundaries of the sub-intervals of one hour: its start, the crossings inside it, then its
    ''' end. CrossHori fills it and SunShine reads it.
    ''' </summary>
    Private CrossHr(21) As Single
    ''' <summary>
    ''' Returns the 1-based index of the first horizon point whose azimuth exceeds Azimut, or HorPt
    ''' if none does. This relies on AzHor being in ascending order. Interpolate_Hor then uses this
    ''' point and the one before it.
    ''' </summary>
    Public Function Find_HorAzi(ByVal Azimut As Single) As Integer
        Dim i As Short
        i = 0
        While Azimut >= AzHor(i) And i < HorPt - 1 : i = i + 1 : End While
        Find_HorAzi = i + 1
    End Function

    ''' <summary>
    ''' Uses spherical trigonometry with the site latitude held in sinphi/cosphi to give the
    ''' declination a sun would need to appear at azimuth Azi and elevation ELE, all in radians.
    ''' </summary>
    Public Function FnDK(ByVal Azi As Single, ByVal ELE As Single)
        ' Declination
        Return System.Math.Asin(System.Math.Sin(ELE) * sinphi - System.Math.Cos(ELE) * cosphi * System.Math.Cos(Azi))
    End Function

    ''' <summary>
    ''' Takes the hour angle from the cosine rule and scales it by 3.819718 (12/pi, so pi radians
    ''' become 12 hours). Adding 12 maps the meridian to noon, and the sign of Azi puts negative
    ''' azimuths before noon and positive ones after.
    ''' </summary>
    Public Function FnST(ByVal Azi As Single, ByVal ELE As Single, ByVal dk As Single)
        ' Sun time (rise/set, 0 = midnight)
        Dim u As Single = cosphi * System.Math.Cos(dk)
        ' When cosphi*cos(dk) is zero the elevation term would divide by zero, so only the tan
        ' term is kept.
        If u = 0 Then
            FnST = System.Math.Sign(Azi) * System.Math.Acos(-tanphi * System.Math.Tan(dk)) * 3.819718 + 12
        Else
            FnST = System.Math.Sign(Azi) * System.Math.Acos(System.Math.Sin(ELE) / u - tanphi * System.Math.Tan(dk)) * 3.819718 + 12
        End If
    End Function

    ''' <summary>
    ''' Horizon elevation in radians at an azimuth in radians, found by linear interpolation between
    ''' the bracketing stored points; azimuths below the first point give 0.
    ''' </summary>
    Public Function Hor_To_Azi(ByVal Azimut As Single) As Single
        Dim wi As Short
        wi = Find_HorAzi(Azimut)
        Hor_To_Azi = Interpolate_Hor(wi, Azimut)
    End Function
    ''' <summary>
    ''' Reads azimuth (-180..180) and elevation (0..90) pairs in degrees, expected in ascending
    ''' azimuth. Any out-of-range pair clears the horizon arrays and SHFGT5 and returns without
    ''' recomputing anything. An elevation above 5 degrees sets SHFGT5 and SHF.
    ''' </summary>
    Public Sub HoriChoose(ByRef horiname As String)

        Dim Hoa1, Hoe1 As Single
        Dim horiFile As Short
        Dim Azitmp(), HEtmp(), Ax As Single
        ' Fixed capacity of 361 read points; AzHor and HHor are trimmed to HorPt entries after
        ' densifying.
        ReDim AzHor(360) : ReDim HHor(360)
        ' Up to 26 inserted points per segment; the row index is the segment's end point.
        Dim insertedAzi(360, 25), insertedEle(360, 25)
        Dim Azi2 As Single
        Dim k, n As Short
        Dim Anz(360) As Integer
        ReDim Azitmp(360) : ReDim HEtmp(360)
        Dim NumHor, idx2, idx3, i As Short
        HorPt = 0
        Try
            horiFile = FreeFile()
            FileOpen(horiFile, horiname, OpenMode.Input, OpenAccess.Read)
            Do Until EOF(horiFile)
                Input(horiFile, Hoa1) : Input(horiFile, Hoe1)
                If Hoa1 < -180 Or Hoa1 > 180 Or Hoe1 < 0 Or Hoe1 > 90 Then FileClose(horiFile) : SHFGT5 = False : AzHor = Nothing : HHor = Nothing : Exit Sub
                If Hoe1 > 5 Then
                    SHFGT5 = True
                    SHF = True
                End If

                AzHor(HorPt) = Hoa1 : HHor(HorPt) = Hoe1
                HorPt = HorPt + 1

            Loop
            ' Densifying: a segment from point NumHor-1 to NumHor qualifies when at least one end
            ' is within 140 degrees of zero. It gets a point at every multiple of 10 degrees it
            ' passes, unless that multiple lies within 1 degree of either end or 150 degrees or
            ' more from zero.
            For NumHor = 1 To HorPt - 1
                n = 0
                If (System.Math.Abs(AzHor(NumHor)) <= 140 Or System.Math.Abs(AzHor(NumHor - 1)) <= 140) Then
                    Ax = AzHor(NumHor) - AzHor(NumHor - 1)
                    ' Int floors, so k counts the multiples of 10 crossed. Example: ends at 13 and
                    ' 37 give Int(3.7)-Int(1.3) = 2, so 20 and 30 are candidates. A segment going
                    ' downward gives k <= 0, and nothing is inserted.
                    k = Int(AzHor(NumHor) / 10) - Int(AzHor(NumHor - 1) / 10)
                    If k > 0 Then
                        For idx2 = 0 To k - 1
                            Azi2 = 10 * (Int(AzHor(NumHor - 1) / 10) + idx2 + 1)
                            If (System.Math.Abs(Azi2 - AzHor(NumHor)) >= 1 And System.Math.Abs(Azi2 - AzHor(NumHor - 1)) >= 1 And System.Math.Abs(Azi2) < 150) Then
                                insertedAzi(NumHor, n) = Azi2
                                ' Interpolates linearly back from the end point; Ax is nonzero
                                ' because k > 0 means the azimuths differ. Example: ends (13, 2)
                                ' and (37, 8) give at 20 the value 8 + 17*((2-8)/24) = 3.75.
                                insertedEle(NumHor, n) = HHor(NumHor) + (AzHor(NumHor) - insertedAzi(NumHor, n)) * ((HHor(NumHor - 1) - HHor(NumHor)) / Ax)
                                n = n + 1
                            End If

                        Next
                    End If
                End If
                ' Anz(0) stays 0, as no segment ends at the first point.
                Anz(NumHor) = n
            Next
            ' Rebuild: each original point is preceded by the points inserted into the segment
            ' that ends at it, which keeps azimuth order.
            i = HorPt
            HorPt = 0
            For NumHor = 0 To i - 1
                If Anz(NumHor) > 0 Then
                    For idx2 = 0 To Anz(NumHor) - 1
                        Azitmp(HorPt) = insertedAzi(NumHor, idx2)
                        HEtmp(HorPt) = insertedEle(NumHor, idx2)
                        HorPt = HorPt + 1
                    Next
                End If
                Azitmp(HorPt) = AzHor(NumHor)
                HEtmp(HorPt) = HHor(NumHor)
                HorPt = HorPt + 1
            Next
            ' From here on AzHor and HHor hold radians, which Find_HorAzi, Interpolate_Hor and
            ' TaSaSu expect.
            For idx3 = 0 To HorPt - 1
                AzHor(idx3) = DGTORD * Azitmp(idx3)
                HHor(idx3) = DGTORD * HEtmp(idx3)
            Next
            FileClose(horiFile)
        Catch ex As Exception
            FileClose(horiFile)
            ' The file is closed before the exception is rethrown with only its message.
            Throw New Exception(ex.Message)
        End Try
        If HorPt > 0 Then
            ReDim Preserve AzHor(HorPt - 1)
            ReDim Preserve HHor(HorPt - 1)
            ' rdiso and rriso belong to the current plane orientation (flazi, sinflneig,
            ' cosflneig).
            rdiso = RdZZ_numint()
            rriso = 1 - rdiso
            ' rdiso0 and RrIso0 are the same integral for a horizontal plane. A plane that is
            ' already horizontal reuses the first result. Otherwise the orientation globals, which
            ' ZZ reads directly, are set to horizontal, integrated and then restored.
            If flazi = 0 And sinflneig = 0 Then
                rdiso0 = rdiso
                RrIso0 = rriso
            Else
                Dim singa, flaziSav, cosgaSav As Single
                flaziSav = flazi
                singa = sinflneig
                cosgaSav = cosflneig
                flazi = 0 : sinflneig = 0 : cosflneig = 1
                rdiso0 = RdZZ_numint()
                RrIso0 = 1 - rdiso0
                flazi = flaziSav
                sinflneig = singa : cosflneig = cosgaSav
            End If
            ' Crossing times depend on the densified radian arrays, so this runs last.
            Call TaSaSu()

        Else
            ' An empty file leaves no horizon: the arrays are released and HorPt is 0.
            SHFGT5 = False
            HorPt = 0
            AzHor = Nothing
            HHor = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Richardson step of Romberg's method: each column removes the next error term using the
    ''' factor 4^idx. Example: at idx 1, Neu(1) = (4*Neu(0) - Old(0))/3, which is Simpson's rule
    ''' built from two trapezoid estimates.
    ''' </summary>
    Private Sub Interpolate()
        'Interpolates recursively the new point array which is to be
        'evaluated.  Deletes points from the array when they are
        'no longer needed.  Can usually reduce the number of points
        'by a factor of 2 or better compared to trapezoid with the
        'same accuracy

        Dim denom As Single
        Dim idx As Short

        Try

            denom = 1.0
            For idx = 1 To Rep
                denom = 4 * denom
                Neu(idx) = (denom * Neu(idx - 1) - Old(idx - 1)) / (denom - 1)
            Next idx
        Catch ex As Exception
            Throw New Exception(ex.Message & " (Interpolate)")
        End Try
    End Sub
    ''' <summary>
    ''' HorNr comes from Find_HorAzi, and points HorNr-2 and HorNr-1 bracket the azimuth; X holds
    ''' elevations and Y azimuths. Example: points (0, 0.1) and (pi, 0) give 0.1 - 0.1*0.5/pi ≈
    ''' 0.084 at azimuth 0.5. Past the last point, the last segment is extended.
    ''' </summary>
    Public Function Interpolate_Hor(ByVal HorNr As Short, ByVal AziRad As Single) As Single
        Dim X1, Y1, X2, Y2, Y As Single

        If HorNr > 1 Then
            X1 = HHor(HorNr - 2) : Y1 = AzHor(HorNr - 2)
            X2 = HHor(HorNr - 1) : Y2 = AzHor(HorNr - 1)
            Y = X1 + ((X2 - X1) / (Y2 - Y1)) * (AziRad - Y1)

        Else
            ' HorNr of 1 or less means the azimuth lies below the first stored point, so there is
            ' no segment and 0 is returned.
            Y = 0
        End If
        Return Y

    End Function
    ''' <summary>
    ''' Mean of ZZ over azimuth -pi..pi: a Romberg integral divided by 2*pi. It needs AzHor/HHor
    ''' loaded, because ZZ interpolates the horizon.
    ''' </summary>
    Public Function RdZZ_numint() As Single

        ReDim Old(98) : ReDim Neu(98)
        Rep = 0 : Nspaces = 1 : Spacing = 2 * pi
        ' ZZ is periodic in azimuth, so -pi and pi are the same point and the first trapezoid is
        ' 2*pi times one end value.
        Sum = ZZ(pi)
        Old(0) = Spacing * Sum

        Do
            Rep = Rep + 1
            Trapezoid()
            Interpolate()
            For I As Short = 0 To Rep
                Old(I) = Neu(I)
            Next

        Loop Until ((System.Math.Abs(Neu(Rep - 1) - Neu(Rep)) <= 0.0000063 And Rep > 5) Or Rep >= 99)
        RdZZ_numint = Neu(Rep) / (2 * pi)
        ' The arrays are released here; the next call re-creates them.
        Neu = Nothing : Old = Nothing
    End Function

    ''' <summary>
    ''' For each day of the year, finds the times at which the sun's path crosses the horizon line.
    ''' For each horizon point, FnDK gives the declination needed to stand there and FnST the time.
    ''' sp1 is the day's declination d (set by Declination) minus that value, so its sign tells
    ''' which side of the point the path passes.
    ''' </summary>
    Public Sub TaSaSu()
        Dim Azi, Ele, dk, sp1(HorPt), sp2(HorPt) As Single
        Dim dmL As Single
        Dim i, mof, mon, lh As Short
        lh = -1
        For mon = 0 To 11
            mof = DaysPerMonth(mon)
            For dofm = 0 To mof - 1
                dofy = dofm + tnr(mon + 1, sy(mon + 1))
                Call Declination(dofy)
                For i = 0 To HorPt - 1
                    Azi = AzHor(i) : Ele = HHor(i) ' Tested with error messages in FNST (Vb) 
                    dk = FnDK(Azi, Ele)
                    sp2(i) = FnST(Azi, Ele, dk)
                    sp1(i) = d - dk
                Next
                ' Closes the ring: the last point is followed by the first again, so the segment
                ' across ±180 degrees is tested too.
                sp2(HorPt) = sp2(0) : sp1(HorPt) = sp1(0)
                AnzSAu(dofy) = 0
                For i = 0 To HorPt - 1
                    ' A sign change between neighbours means the path crosses that segment.
                    ' Math.Sign of 0 is 0, so a point lying exactly on the path also counts.
                    If System.Math.Sign(sp1(i)) <> System.Math.Sign(sp1(i + 1)) Then
                        AnzSAu(dofy) = AnzSAu(dofy) + 1
                        ' Finds the time where sp1 is zero by linear interpolation. Example: sp1 =
                        ' 0.02 and -0.01 at times 7.0 and 7.5 give 7.0 - 0.02*(-0.5)/0.03 ≈ 7.33.
                        SAU(AnzSAu(dofy) - 1, dofy) = sp2(i) - (sp1(i) * (sp2(i) - sp2(i + 1)) / (sp1(i) - sp1(i + 1)))
                        ' Only the newest two crossings are swapped into ascending order; SunAbove
                        ' counts crossings and assumes ascending times.
                        If AnzSAu(dofy) > 1 Then
                            If SAU(AnzSAu(dofy) - 1, dofy) < SAU(AnzSAu(dofy) - 2, dofy) Then
                                dmL = SAU(AnzSAu(dofy) - 1, dofy)
                                SAU(AnzSAu(dofy) - 1, dofy) = SAU(AnzSAu(dofy) - 2, dofy)
                                SAU(AnzSAu(dofy) - 2, dofy) = dmL
                            End If
                        End If
                    End If
                Next
            Next

        Next
        sp1 = Nothing : sp2 = Nothing
        Exit Sub
        lh = 0
        Resume Next
    End Sub
    ''' <summary>
    ''' Adds Nspaces midpoints of the current intervals, then halves Spacing. Example: the first
    ''' call, with Spacing 2*pi, evaluates azimuth 0; the second, with pi, evaluates -pi/2 and pi/2.
    ''' Neu(0) becomes the refined trapezoid value Spacing*Sum.
    ''' </summary>
    Private Sub Trapezoid()
        'incremental evaluation of fp from point a to b
        'If both a and b are known, the sum returned is just the
        'interval over the integral between the two points

        'to begin with nspaces is 1, then 2,4,8
        'All odd multiples of pi/(2**k)

        Dim j As Short

        Try

            For j = 1 To Nspaces
                Sum = Sum + ZZ((j - 0.5) * Spacing - pi)
            Next

            Spacing = 0.5 * Spacing
            Neu(0) = Spacing * Sum
            Nspaces = 2 * Nspaces

        Catch ex As Exception
            Throw New Exception(ex.Message & " (Trapezoid)")
        End Try
    End Sub

    ''' <summary>
    ''' Integrand at azimuth A in radians. At is the higher of the horizon elevation and the angle
    ''' AtanS returns from the tilt terms, and the expression weights it by the plane tilt. For a
    ''' horizontal plane (sinflneig 0, cosflneig 1) it reduces to cos(At)^2.
    ''' </summary>
    Private Function ZZ(ByVal A As Single) As Double
        Dim CosAmDfl As Single
        Dim At As Double
        Try
            CosAmDfl = System.Math.Cos(A - flazi)

            ' Near-perpendicular directions are snapped to 0, so the tilt term vanishes there
            ' exactly.
            If System.Math.Abs(CosAmDfl) < 0.0001 Then CosAmDfl = 0
            At = System.Math.Max(Hor_To_Azi(A), AtanS(cosflneig, -sinflneig * CosAmDfl))
            Return (cosflneig * System.Math.Pow(System.Math.Cos(At), 2) - sinflneig * (At + 0.5 * System.Math.Sin(2 * At)) * CosAmDfl)
        Catch ex As Exception
            Throw New Exception(ex.Message & " (ZZ)")
        End Try
    End Function

    ''' <summary>
    ''' Derives a horizon from a local terrain grid around latitude/longitude and writes it to
    ''' outputdir as a .hor file of whole-degree azimuth/elevation pairs. The file is then loaded
    ''' through HoriChoose. If the grid file is missing, get_xml_online_file is used instead.
    ''' </summary>
    Public Sub calc_horizonline()
        Dim kx As Short

        Dim xres, vxres As Short
        Dim xpix As Short
        Dim ScanAngle, elevationDiff, maxElevation As Single
        Dim elm0S(360) As Integer
        Dim tmp(360) As Integer
        Dim EledumO() As Integer
        Dim steepestDist As Short
        Dim elevationA1() As Short
        Dim radPerDeg As Single

        Dim xpStart, xpEnd, ypStart, ypEnd As Short
        Dim xpda As Short
        Dim xwStart As Short

        Dim xwi, ywi As Short
        Dim horizDist As Single
        Dim CArray(,)
        Dim stationAlt As Single
        Dim fname As String

        Dim Mdatlat, Mdatlon, lat, lon As Single
        Dim swlat, swlon As String

        Try
            maxelmax = 0.0
            fname = ""

            ' The tile name uses odd whole degrees. Example: latitude 47.3 gives 2*Int(23.9)-1 =
            ' 45 and longitude 8.2 gives 2*Int(4.35)-1 = 7, padded to "07", so the file is
            ' dtm3_45_07.
            Mdatlat = 2 * Int((latitude + 0.5) / 2) - 1
            swlat = CType(Mdatlat, Integer)
            If Len(swlat) = 1 Then swlat = "0" + swlat

            Mdatlon = 2 * Int((longitude + 0.5) / 2) - 1
            swlon = CType(Mdatlon, Integer)
            If Len(swlon) = 1 Then swlon = "0" + swlon

            fname = "dtm3_" + swlat + "_" + swlon
            ' Columns per row shrink with the cosine of the tile latitude plus one; 57.296 is
            ' degrees per radian. Example: tile 45 gives Fix(3601*cos 46°) = 2501. Each row holds
            ' xres 2-byte values, which sets the record length below.
            xres = Fix(3601 * System.Math.Cos((Mdatlat + 1) / 57.296))
            ReDim elevationA1(xres)
            If Not File.Exists(datadir + fname + ".rdm") Then
                get_xml_online_file()
                If coverage_yn = "no" Then
                    MsgBox("Order file " + fname + ".rdm at www.weather-services.example from Example Weather Services (office at weather-services.example)", MsgBoxStyle.OkOnly, "Meteonorm Version 6.1")
                End If
                ' Exits whatever the coverage, since the online path writes and loads its own
                ' horizon.
                Exit Sub
            End If

            If fname <> "" Then
                '  get DEM-array from tested dem-matrix                                 
                lon = longitude : lat = latitude : stationAlt = altitude
                ' Window of 300 cells on each side of the site; the rays below start from index kx
                ' = 300 in both directions of CArray.
                xwStart = 300
                kx = xwStart
                radPerDeg = 0.017453292
                ' Column and row of the site, counting xres/3 columns and 1200.3 rows per degree
                ' from the tile origin. Example: latitude 47.3 in tile 45 gives row
                ' Int(2.3*1200.3) = 2760, so rows 2460 to 3059 are read.
                xpStart = Int((lon - Mdatlon) * (xres / 3)) - xwStart
                xpEnd = Int((lon - Mdatlon) * (xres / 3)) + xwStart

                ypStart = Int((lat - Mdatlat) * 1200.3) - xwStart
                ypEnd = Int((lat - Mdatlat) * 1200.3) + xwStart
                If xpStart < 0 Then xpStart = 0
                If ypStart < 0 Then ypStart = 0
                If xpEnd >= xres Then xpEnd = xres
                If ypEnd >= 3600 Then xpEnd = 3600

                ReDim CArray(xpEnd - xpStart - 1, ypEnd - ypStart - 1)

                Dim y1, infile As Short
                Dim x1, x2, y2 As Short

                Try
                    infile = FreeFile()
                    ' Random access with one record per grid row; record numbers are 1-based,
                    ' hence y1 + 1.
                    FileOpen(infile, datadir + fname + ".rdm", OpenMode.Random, OpenAccess.Read, , xres * 2)
                    For y1 = ypStart To ypEnd - 1
                        If y1 > 0 Then
                            FileGet(infile, elevationA1, y1 + 1, False)
                        Else
                            FileGet(infile, elevationA1, 1, False)
                        End If
                        If y1 >= 3600 Then FileGet(infile, elevationA1, 3600) ' otherwise elevationA1(3600) is crazy.
                        x2 = ypEnd - ypStart - (y1 - ypStart) - 1
                        For x1 = xpStart To xpEnd - 1
                            If x1 < xres Then
                                CArray(x1 - xpStart, y1 - ypStart) = elevationA1(x1)
                            Else
                                CArray(x1 - xpStart, x2) = elevationA1(xres - 2)
                            End If
                        Next
                    Next y1
                    FileClose(infile)
                Catch ex As Exception
                    FileClose(infile)
                    Throw New Exception(ex.Message)
                End Try
                'smoothing 
                For y2 = ypStart + 1 To ypEnd - 2
                    For x2 = xpStart + 1 To xpEnd - 2
                        ' Removes single-cell spikes that stand more than 300 above both
                        ' neighbours, replacing them with the neighbours' mean. This runs first
                        ' along rows, then along columns.
                        If (CArray(x2 - xpStart, y2 - ypStart) - CArray(x2 - xpStart - 1, y2 - ypStart) > 300) And (CArray(x2 - xpStart, y2 - ypStart) - CArray(x2 - xpStart + 1, y2 - ypStart) > 300) Then
                            CArray(x2 - xpStart, y2 - ypStart) = 0.5 * (CArray(x2 - xpStart - 1, y2 - ypStart) + CArray(x2 - xpStart + 1, y2 - ypStart))
                        End If
                    Next
                Next
                For x2 = xpStart + 1 To xpEnd - 2
                    For y2 = ypStart + 1 To ypEnd - 2
                        If (CArray(x2 - xpStart, y2 - ypStart) - CArray(x2 - xpStart, y2 - ypStart - 1) > 300) And (CArray(x2 - xpStart, y2 - ypStart) - CArray(x2 - xpStart, y2 - ypStart + 1) > 300) Then
                            CArray(x2 - xpStart, y2 - ypStart) = 0.5 * (CArray(x2 - xpStart, y2 - ypStart - 1) + CArray(x2 - xpStart, y2 - ypStart + 1))
                        End If
                    Next
                Next
                'smoothing end
                'altitude station and point
                stationAlt = CArray(kx, kx)
                ' The observer is never placed below the grid surface at the site.
                If altitude > stationAlt Then stationAlt = altitude
                'Turning angle
                vxres = 360
                maxElevation = 0.0
                ' One ray per whole degree, keeping the steepest elevation angle in degrees.
                ' Starting from 0 keeps the horizon non-negative; steepestDist is the distance
                ' in cells to that point, 0 if nothing rises.
                For xpda = 0 To vxres - 1
                    ScanAngle = xpda * radPerDeg
                    maxElevation = 0.0
                    steepestDist = 0
                    'finding elevationDif between station and surrounding points
                    For xpix = 1 To kx - 1
                        xwi = System.Math.Round(xpix * System.Math.Sin(ScanAngle) + kx)
                        ywi = System.Math.Round(xpix * System.Math.Cos(ScanAngle) + kx)
                        'distance between station and current point / horizontal distance in meter
                        horizDist = 92.6 * System.Math.Sqrt(((xwi - 300) ^ 2) + ((ywi - 300) ^ 2))
                        ' Ray cells beyond the last column or row are clamped to the window edge.
                        ' The distance uses 92.6 per cell, and the elevation angle is atan(height
                        ' difference / distance), converted to degrees.
                        If xwi <= xpEnd - xpStart - 1 Then
                            If ywi <= ypEnd - ypStart - 1 Then
                                elevationDiff = System.Math.Atan((CArray(xwi, ywi) - stationAlt) / (horizDist)) / radPerDeg
                            Else
                                'ausserhalb unterer Rand
                                elevationDiff = System.Math.Atan((CArray(xwi, ypEnd - ypStart - 1) - stationAlt) / (horizDist)) / radPerDeg
                            End If
                        Else
                            If ywi <= ypEnd - ypStart - 1 Then
                                'ausserhalb rechter Rand
                                elevationDiff = System.Math.Atan((CArray(xpEnd - xpStart - 1, ywi) - stationAlt) / (horizDist)) / radPerDeg
                            Else
                                'ausserhalb untere Ecke
                                elevationDiff = System.Math.Atan((CArray(xpEnd - xpStart - 1, ypEnd - ypStart - 1) - stationAlt) / (horizDist)) / radPerDeg
                            End If
                        End If

                        If elevationDiff > maxElevation Then
                            maxElevation = elevationDiff
                            steepestDist = xpix
                        End If

                    Next
                    ' Rounded to whole degrees; tmp keeps the distance in cells to the steepest
                    ' point for the smoothing below.
                    elm0S(xpda) = System.Math.Round(maxElevation)
                    tmp(xpda) = steepestDist
                Next
                ReDim EledumO(360)
                ' A copy, so the averages below read elm0S and not their own results.
                Array.Copy(elm0S, EledumO, elm0S.Length)
                ' Despiking passes over the 360 rays flatten runs of 1, 2, 3, 4, then 5 rays that
                ' stand more than 2, 3, 4, 5, then 6 degrees above both sides. The same passes
                ' then run in reverse order. Each pass works in place on EledumO.
                For xpda = 1 To vxres - 2
                    If EledumO(xpda) - EledumO(xpda - 1) > 2 And EledumO(xpda) - EledumO(xpda + 1) > 2 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 1))

                    End If
                Next
                For xpda = 1 To vxres - 3
                    If EledumO(xpda) - EledumO(xpda - 1) > 3 And EledumO(xpda + 1) - EledumO(xpda - 1) > 3 And EledumO(xpda) - EledumO(xpda + 2) > 3 And EledumO(xpda + 1) - EledumO(xpda + 2) > 3 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)

                        ' After a replacement, xpda skips past the flattened run; the For step
                        ' adds one more.
                        xpda = xpda + 1
                    End If
                Next
                For xpda = 1 To vxres - 4
                    If EledumO(xpda) - EledumO(xpda - 1) > 4 And EledumO(xpda + 1) - EledumO(xpda - 1) > 4 And EledumO(xpda + 1) - EledumO(xpda + 3) > 4 And EledumO(xpda + 2) - EledumO(xpda + 3) > 4 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)
                        EledumO(xpda + 2) = EledumO(xpda)
                        xpda = xpda + 2
                    End If
                Next
                For xpda = 1 To vxres - 4
                    If EledumO(xpda) - EledumO(xpda - 1) > 5 And EledumO(xpda + 1) - EledumO(xpda - 1) > 5 And EledumO(xpda + 2) - EledumO(xpda + 4) > 5 And EledumO(xpda + 3) - EledumO(xpda + 4) > 5 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)
                        EledumO(xpda + 2) = EledumO(xpda)
                        EledumO(xpda + 3) = EledumO(xpda)
                        xpda = xpda + 3
                    End If
                Next
                For xpda = 1 To vxres - 5
                    If EledumO(xpda) - EledumO(xpda - 1) > 6 And EledumO(xpda + 1) - EledumO(xpda - 1) > 6 And EledumO(xpda + 2) - EledumO(xpda - 1) > 6 And EledumO(xpda + 2) - EledumO(xpda + 5) > 6 And EledumO(xpda + 3) - EledumO(xpda + 5) > 6 And EledumO(xpda + 4) - EledumO(xpda + 5) > 6 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)
                        EledumO(xpda + 2) = EledumO(xpda)
                        EledumO(xpda + 3) = EledumO(xpda)
                        EledumO(xpda + 4) = EledumO(xpda)
                        xpda = xpda + 4
                    End If
                Next
                For xpda = 1 To vxres - 4
                    If EledumO(xpda) - EledumO(xpda - 1) > 5 And EledumO(xpda + 1) - EledumO(xpda - 1) > 5 And EledumO(xpda + 2) - EledumO(xpda + 4) > 5 And EledumO(xpda + 3) - EledumO(xpda + 4) > 5 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)
                        EledumO(xpda + 2) = EledumO(xpda)
                        EledumO(xpda + 3) = EledumO(xpda)
                        xpda = xpda + 3
                    End If
                Next
                For xpda = 1 To vxres - 4
                    If EledumO(xpda) - EledumO(xpda - 1) > 4 And EledumO(xpda + 1) - EledumO(xpda - 1) > 4 And EledumO(xpda + 1) - EledumO(xpda + 3) > 4 And EledumO(xpda + 2) - EledumO(xpda + 3) > 4 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)
                        EledumO(xpda + 2) = EledumO(xpda)

                        xpda = xpda + 2
                    End If
                Next
                For xpda = 1 To vxres - 3
                    If EledumO(xpda) - EledumO(xpda - 1) > 3 And EledumO(xpda + 1) - EledumO(xpda - 1) > 3 And EledumO(xpda) - EledumO(xpda + 2) > 3 And EledumO(xpda + 1) - EledumO(xpda + 2) > 3 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 2))
                        EledumO(xpda + 1) = EledumO(xpda)

                        xpda = xpda + 1
                    End If
                Next
                For xpda = 1 To vxres - 2
                    If EledumO(xpda) - EledumO(xpda - 1) > 2 And EledumO(xpda) - EledumO(xpda + 1) > 2 Then
                        EledumO(xpda) = 0.5 * (EledumO(xpda - 1) + EledumO(xpda + 1))

                    End If
                Next
                For xpda = 0 To vxres - 1
                    elm0S(xpda) = EledumO(xpda)
                Next
                ' Distance-dependent moving average over elm0S, where a closer steepest point gets
                ' a wider window: 1 cell → 11 rays, 2 → 9, 3-4 → 7, 5-8 → 5, 9-12 → 3. Farther
                ' points, or 0, stay unchanged. Rays 1-5 and 354-358 use only a 3-ray mean, for
                ' distances below 9. Results are assigned to Integer and so rounded.
                For xpda = 1 To vxres - 2
                    If xpda > 5 And xpda < vxres - 6 Then
                        If tmp(xpda) = 1 Then
                            EledumO(xpda) = (elm0S(xpda - 5) + elm0S(xpda - 4) + elm0S(xpda - 3) + elm0S(xpda - 2) + elm0S(xpda - 1) + elm0S(xpda) + elm0S(xpda + 1) + elm0S(xpda + 2) + elm0S(xpda + 3) + elm0S(xpda + 4) + elm0S(xpda + 5)) / (11)
                        End If
                        If tmp(xpda) > 1 And tmp(xpda) <= 2 Then
                            EledumO(xpda) = (elm0S(xpda - 4) + elm0S(xpda - 3) + elm0S(xpda - 2) + elm0S(xpda - 1) + elm0S(xpda) + elm0S(xpda + 1) + elm0S(xpda + 2) + elm0S(xpda + 3) + elm0S(xpda + 4)) / (9)
                        End If
                        If tmp(xpda) <= 4 And tmp(xpda) > 2 Then
                            EledumO(xpda) = (elm0S(xpda - 3) + elm0S(xpda - 2) + elm0S(xpda - 1) + elm0S(xpda) + elm0S(xpda + 1) + elm0S(xpda + 2) + elm0S(xpda + 3)) / (7)
                        End If
                        If tmp(xpda) <= 8 And tmp(xpda) > 4 Then
                            EledumO(xpda) = (elm0S(xpda - 2) + elm0S(xpda - 1) + elm0S(xpda) + elm0S(xpda + 1) + elm0S(xpda + 2)) / (5)
                        End If
                        If tmp(xpda) <= 12 And tmp(xpda) > 8 Then
                            EledumO(xpda) = (elm0S(xpda - 1) + elm0S(xpda) + elm0S(xpda + 1)) / (3)
                        End If
                    Else
                        If tmp(xpda) < 9 Then
                            EledumO(xpda) = (elm0S(xpda - 1) + elm0S(xpda) + elm0S(xpda + 1)) / (3)
                        End If
                    End If

                Next
                For xpda = 0 To vxres - 1
                    elm0S(xpda) = EledumO(xpda)
                    If elm0S(xpda) > maxelmax Then maxelmax = elm0S(xpda)
                Next
                EledumO = Nothing
                ' A horizon of 2 degrees or less is written as flat zero.
                If maxelmax > 2 Then

                    Try
                        infile = FreeFile()
                        FileOpen(infile, outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor", OpenMode.Output, , , -1)
                        For xpda = 0 To 359
                            ' Interior rays are written only where a neighbour differs, so flat
                            ' runs collapse to their end points; the first and last rays are
                            ' always written.
                            If xpda > 0 And xpda < 359 Then
                                If elm0S(xpda - 1) <> elm0S(xpda) Or elm0S(xpda) <> elm0S(xpda + 1) Then PrintLine(infile, xpda - 180, elm0S(xpda))
                            Else
                                PrintLine(infile, xpda - 180, elm0S(xpda))

                            End If

                        Next

                        ' Closing point at 180 takes the -180 value, so the profile wraps for
                        ' HoriChoose.
                        PrintLine(infile, " 180", elm0S(0))
                        FileClose(infile)
                    Catch ex As Exception
                        FileClose(infile)
                        Throw New Exception(ex.Message)
                    End Try

                    HoriChoose(outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor")
                Else
                    ' Flat horizon: seven points at 60-degree steps from -180 to 180, all 0.
                    Try
                        infile = FreeFile()
                        FileOpen(infile, outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor", OpenMode.Output, , , -1)
                        For xpda = 0 To 5
                            PrintLine(infile, xpda * 60 - 180, "0")
                        Next
                        PrintLine(infile, " 180", "0")
                        FileClose(infile)
                    Catch ex As Exception
                        FileClose(infile)
                        Throw New Exception(ex.Message)
                    End Try
                    HoriChoose(outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor")
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Splits the hour MidHr-0.5..MidHr+0.5 of day jouranee at every stored crossing strictly
    ''' inside it, fills CrossHr, and returns the number of sub-intervals. Example: MidHr 7.5 with a
    ''' crossing at 7.33 gives CrossHr = 7.0, 7.33, 8.0 and returns 2. An hour without crossings
    ''' returns 1; a day with no crossings at all returns 0.
    ''' </summary>
    Public Function CrossHori(ByVal MidHr As Single, ByVal jouranee As Short) As Integer
        Dim i, ij As Short
        Dim HrD1, HrD2 As Single
        HrD1 = MidHr - 0.5 : HrD2 = MidHr + 0.5
        i = 0
        CrossHr(0) = HrD1
        If AnzSAu(jouranee) > 0 Then
            For ij = 0 To AnzSAu(jouranee) - 1
                If SAU(ij, jouranee) > HrD1 And SAU(ij, jouranee) < HrD2 Then
                    i = i + 1
                    CrossHr(i) = SAU(ij, jouranee)

                End If
            Next
            i = i + 1 : CrossHr(i) = HrD2
        Else
            CrossHori = 0 : Exit Function
        End If
        Return i
    End Function
    ''' <summary>
    ''' Counts the crossings of day jour earlier than heur. An odd count means the sun has passed
    ''' above the horizon line, and -1 (True) is returned; an even count gives 0. Example: with
    ''' crossings at 7.33 and 17.8, hour 12 has one earlier crossing and gives -1.
    ''' </summary>
    Public Function SunAbove(ByVal heur, ByVal jour) As Integer
        Dim HrX As Short
        If AnzSAu(jour) = 0 Then
            Return 0
        End If
        HrX = 0

        While heur > SAU(HrX, jour) And HrX <= AnzSAu(jour) - 1
            HrX = HrX + 1
        End While
        HrX = HrX + 1

        If HrX Mod 2 = 0 Then
            Return -1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Sunlit fraction of the hour centred on MidStd. A day without crossings gives 0. When no
    ''' crossing falls in the hour, the SunAbove state at mid-hour is used. Otherwise it is the
    ''' summed length of sub-intervals whose midpoint is above the line, capped at 1. Example: 7.0,
    ''' 7.33, 8.0 gives 0.67.
    ''' </summary>
    Public Function SunShine(ByVal MidStd, ByVal tagja) As Single
        Dim ik, cros As Short
        Dim shp, avsh As Single
        avsh = 0.0
        cros = CrossHori(MidStd, tagja)
        If cros = 0 Then
            Return 0.0
        ElseIf cros = 1 Then
            If SunAbove(MidStd, tagja) Then Return 1 Else Return 0.0
        Else
            For ik = 1 To cros
                shp = CrossHr(ik) - CrossHr(ik - 1)
                Dim abov As Short = SunAbove(CrossHr(ik - 1) + shp / 2, tagja)
                If abov Then avsh = avsh + shp
            Next
            If avsh > 1 Then avsh = 1
        End If
        Return avsh
    End Function
    ''' <summary>
    ''' Asks the online horizon service for the site, writes the answer to outputdir as a .hor file
    ''' and loads it through HoriChoose. It sets coverage_yn from the "coverage" element, which
    ''' calc_horizonline checks afterwards.
    ''' </summary>
    Public Sub get_xml_online_file()

        Dim x(360), y(360) As Short
        Dim latlon As String
        Dim jjx, elewi, kx0, cntr As Short
        'horizon line of the online horizon service:
        latlon = KoTrm(latitude, 3) + "," + KoTrm(longitude, 3)
        Dim url = "http://horizon.weather-services.example/mn_horizon/mn_horizon.aspx?latlon=" + latlon + "&altitude=" + Format(altitude, "0")
        coverage_yn = "no"
        Dim reader = New Xml.XmlTextReader(url)
        reader.DtdProcessing = System.Xml.DtdProcessing.Ignore
        reader.WhitespaceHandling = System.Xml.WhitespaceHandling.Significant
        ' Azimuth and elevation values are collected separately, each capped at 360 entries, and
        ' later paired by position; each value passes through Val and is converted to Short.
        Do While reader.Read()
            If reader.Name = "coverage" Then coverage_yn = reader.ReadString()
            If reader.Name = "value_azimuth" Then

                If kx0 < x.GetUpperBound(0) Then
                    x(kx0) = CType(Val(reader.ReadString()), Short) : kx0 += 1
                End If
            End If
            If reader.Name = "value_elevation" Then
                If cntr < y.GetUpperBound(0) Then
                    y(cntr) = CType(Val(reader.ReadString()), Short) : cntr += 1
                End If
            End If
        Loop

        elewi = cntr

        reader.Close()
        ' With more than three elevations, the values are written as azimuth/elevation lines. If
        ' the last azimuth is below 180, a closing point at 180 with the first elevation wraps the
        ' profile.
        If elewi > 3 And coverage_yn = "yes" Then
            Try
                jjx = FreeFile()
                FileOpen(jjx, outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor", OpenMode.Output, , , -1)
                For cntr = 0 To elewi - 1
                    PrintLine(jjx, x(cntr), y(cntr))
                Next
                If x(cntr - 1) < 180 Then PrintLine(jjx, " 180", y(0))
                FileClose(jjx)
                HoriChoose(outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor")
            Catch ex As Exception
                FileClose(jjx)
                Throw New Exception(ex.Message)
            End Try
        End If
        ' Covered but with three values or fewer: a flat zero horizon is written. Without "yes",
        ' nothing is written or loaded.
        If elewi <= 3 And coverage_yn = "yes" Then
            Try
                jjx = FreeFile()
                FileOpen(jjx, outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor", OpenMode.Output, , , -1)
                For cntr = 0 To 5
                    PrintLine(jjx, (cntr * 60) - 180, "0")
                Next
                PrintLine(jjx, " 180", "0")
                FileClose(jjx)
            Catch ex As Exception
                FileClose(jjx)
                Throw New Exception(ex.Message)
            End Try
            HoriChoose(outputdir + "dtmh_" + Format(latitude, "0.000") + "_" + Format(longitude, "0.000") + ".hor")

        End If

    End Sub

End Module
