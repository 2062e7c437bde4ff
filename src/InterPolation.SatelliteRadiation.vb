' Interpolates a radiation value at the module-level latitude and longitude from monthly gridded
' files of 16-bit integers, with one record per grid row. GhInt_Sat reads a global third-degree
' grid, blends the four nodes around the point by distance weighting and clamps the result against
' gcsi for the month. GhInt_Sat_hr reads one cell from a finer fortieth-degree grid and divides it
' by a month-dependent factor. Both use -999 as the no-data value.
Partial Module InterPolation

    ' open binary record of 16 bit integers
    Function GhInt_Sat(ByVal mo) As Single
        Dim Dt As Short, ix As Short
        Dim iy As Short, ptot As Single
        Dim ptlst(3) As Single, wghtlist(3) As Single, pint As Single
        Dim latb As Single, lonb As Single
        Dim monthname As String
        ' Holds one record: 1080 columns of a third-degree row around the globe, which is 2160
        ' bytes and matches the record length passed to FileOpen.
        Dim fresh(1079) As Short
        Dim nsa As Single
        Dim ifrontback As Short

        nsa = 0.4716
        ' Stays -1 unless a node lies at zero distance from the point, in which case it holds that
        ' node's index.
        ifrontback = -1
        Try
            'only if latitude > -61 (below that band is blank in ghsat images of 1999)
            If Math.Abs(latitude) < 61 Then
                ' Record numbers are 1-based from the 62 degree edge. For example, latitude 50.1
                ' gives Int(35.7)+1 = 36, and longitude 10.1 gives column Int(570.3) = 570.
                ix = Int((62 - latitude) * 3) + 1
                iy = Int((180 + longitude) * 3)
                monthname = monname1(mo)
                Dt = FreeFile()
                FileOpen(Dt, datadir & "gSat_" & monthname & "_all_i_v9.rdm", OpenMode.Random, OpenAccess.Read, , 2160)
                FileGet(Dt, fresh, ix)
                ' For the example, latb = 50.1667 and lonb = 10.1667. The point lies south and
                ' west of this node, so the ixbot and iylft branch is taken.
                latb = 62 - ix / 3 + 1 / 6
                lonb = iy / 3 - 180 + 1 / 6
                Dim ixbot As Single = (62 - (ix + 1) / 3 + 1 / 6)
                Dim ixtop As Single = (62 - (ix - 1) / 3 + 1 / 6)
                Dim iylft As Single = ((iy - 1) / 3 - 180 + 1 / 6)
                Dim iyrgt As Single = ((iy + 1) / 3 - 180 + 1 / 6)
                ' The columns go round the globe, so the neighbours of 0 and 1079 wrap.
                Dim iyr As Short = (iy + 1) Mod 1080, iyl As Short = (iy + 1079) Mod 1080
                ' Each branch saves the two values from the current row before the second FileGet,
                ' because that call overwrites fresh with the neighbouring row.
                If (longitude >= lonb And longitude < iyrgt) Then
                    If (latitude >= latb And latitude < ixtop) Then
                        wghtlist(0) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - lonb) ^ 2)
                        wghtlist(1) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - iyrgt) ^ 2)
                        wghtlist(2) = Math.Sqrt((latitude - ixtop) ^ 2 + (longitude - iyrgt) ^ 2)
                        wghtlist(3) = Math.Sqrt((latitude - ixtop) ^ 2 + (longitude - lonb) ^ 2)
                        ptlst(0) = fresh(iy)
                        ptlst(1) = fresh(iyr)
                        FileGet(Dt, fresh, ix - 1)
                        ptlst(2) = fresh(iyr)
                        ptlst(3) = fresh(iy)
                    Else
                        wghtlist(0) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - lonb) ^ 2)
                        wghtlist(1) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - iyrgt) ^ 2)
                        wghtlist(2) = Math.Sqrt((latitude - ixbot) ^ 2 + (longitude - iyrgt) ^ 2)
                        wghtlist(3) = Math.Sqrt((latitude - ixbot) ^ 2 + (longitude - lonb) ^ 2)
                        ptlst(0) = fresh(iy)
                        ptlst(1) = fresh(iyr)
                        FileGet(Dt, fresh, ix + 1)
                        ptlst(2) = fresh(iyr)
                        ptlst(3) = fresh(iy)
                    End If
                Else
                    If (latitude >= latb And latitude < ixtop) Then
                        wghtlist(0) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - lonb) ^ 2)
                        wghtlist(1) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - iylft) ^ 2)
                        wghtlist(2) = Math.Sqrt((latitude - ixtop) ^ 2 + (longitude - iylft) ^ 2)
                        wghtlist(3) = Math.Sqrt((latitude - ixtop) ^ 2 + (longitude - lonb) ^ 2)
                        ptlst(0) = fresh(iy)
                        ptlst(1) = fresh(iyl)
                        FileGet(Dt, fresh, ix - 1)
                        ptlst(2) = fresh(iyl)
                        ptlst(3) = fresh(iy)

                    Else
                        wghtlist(0) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - lonb) ^ 2)
                        wghtlist(1) = Math.Sqrt((latitude - latb) ^ 2 + (longitude - iylft) ^ 2)
                        wghtlist(2) = Math.Sqrt((latitude - ixbot) ^ 2 + (longitude - iylft) ^ 2)
                        wghtlist(3) = Math.Sqrt((latitude - ixbot) ^ 2 + (longitude - lonb) ^ 2)
                        ptlst(0) = fresh(iy)
                        ptlst(1) = fresh(iyl)
                        FileGet(Dt, fresh, ix + 1)
                        ptlst(2) = fresh(iyl)
                        ptlst(3) = fresh(iy)
                    End If
                End If

                'do distance weighted interpolation with nsa as fixed distance in the formula woi=(1-d^2/nsa^2)/(d^2/nsa^2)
                Dim iweight As Short
                For iweight = 0 To 3
                    If wghtlist(iweight) > 0 Then
                        ' With r = d/nsa, the weight (1-r^2)/r^2 grows without bound as d nears
                        ' zero and is zero at d = nsa. A zero distance leaves the loop before this
                        ' division is reached.
                        ptot = ptot + ((1 - (wghtlist(iweight) / nsa) ^ 2) / ((wghtlist(iweight) / nsa) ^ 2))
                    Else
                        ptot = 0
                        ifrontback = iweight
                        Exit For
                    End If
                Next iweight
                If ptot > 0 And ifrontback = -1 Then
                    For iweight = 0 To 3
                        pint = pint + (ptlst(iweight) * (1 - (wghtlist(iweight) / nsa) ^ 2) / (wghtlist(iweight) / nsa) ^ 2)
                    Next iweight
                    pint = pint / ptot
                Else
                    ' When the point sits exactly on a node, that node's value is returned
                    ' unweighted.
                    pint = ptlst(ifrontback)
                End If
                FileClose(Dt)
            Else
                pint = -999
            End If
            'upper and lower limits for images for output in w m-2 sr-1
            'Do separate check on gs routine because Dt_downscaling uses internal limits
            If (pint > -999 AndAlso (pint = 0 Or pint < 0.2 * gcsi(mo) Or pint > 1.1 * gcsi(mo))) Then
                If (pint > 1.1 * gcsi(mo) And pint < 1.15 * gcsi(mo)) Then
                    pint = 1.1 * gcsi(mo)
                Else
                    If (pint > 0.15 * gcsi(mo) And pint < 0.2 * gcsi(mo)) Then
                        pint = 0.2 * gcsi(mo)
                    Else
                        pint = -999
                    End If
                End If
            End If
        Catch ex As Exception
            ' Closes the file and throws a new exception that carries only the original message.
            FileClose(Dt)
            pint = -999
            Throw New Exception(ex.Message)
        End Try
        Return pint
    End Function

    Function GhInt_Sat_hr(ByVal mo) As Single
        Dim Dt As Short
        Dim pint As Single, prad As Single
        Dim monthname As String
        Dim fresh(1079) As Short, fresh2(1919) As Short
        Dim ir As Short, ic As Short

        ' The grid starts at 62.95 N and 19.0625 W. For example, latitude 50 and longitude 10 give
        ' row 519 and column Int(1162.5) = 1162, and points outside the accepted row and column
        ' ranges return -999 without opening the file.
        ir = Int((62.95 - latitude) * 40) + 1
        ic = Int((longitude + 19.0625) * 40)
        pint = -999
        If (ir > 0 And ir < 1440 And ic > 0 And ic < 1920) Then
            monthname = monname2(mo)
            Dt = FreeFile()
            Try
                FileOpen(Dt, datadir & "gh_ms8_" & monthname & "corr_latlon_eu2.rdm", OpenMode.Random, OpenAccess.Default, , 3840)
                FileGet(Dt, fresh2, ir)
                FileClose(Dt)
                prad = fresh2(ic)
                ' The divisor depends on the zero-based month index: 0.744 for indices 0, 2, 4, 6,
                ' 7, 9 and 11, 0.672 for index 1, and 0.72 for the rest.
                If (mo = 0 Or mo = 2 Or mo = 4 Or mo = 6 Or mo = 7 Or mo = 9 Or mo = 11) Then
                    pint = prad / 0.744
                Else
                    If (mo = 1) Then
                        pint = prad / 0.672
                    Else
                        pint = prad / 0.72
                    End If
                End If
                ' A zero reading marks that month's ghi entry as -999, but the function still
                ' returns 0.
                If (pint = 0) Then
                    ghi(mo) = -999
                End If
                FileClose(Dt)
            Catch Ex As Exception
                ' Any failure while reading is caught here and reported as -999 instead of being
                ' rethrown.
                FileClose(Dt)
                pint = -999
            End Try
        End If
        Return pint
    End Function

End Module
