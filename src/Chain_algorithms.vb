' Builds a year of generated weather data for one site. chain_interpolation fills the monthly
' input arrays (ghi, tti, ffi, ddi, rri, sdi, rhi, rdi, entries 0 to 12) from dry files, from
' station reads or by geographic interpolation, chosen by STyp and the Param switches. Calculate
' clears the hourly arrays through reset_params and runs that step. It then calls the generators
' in a fixed order, checking the shared NotPossFlag after most of them. Failures reach the caller
' as exceptions whose message is a negative code.
Imports telravik.mngen
Imports telravik.globaldefinitions
Imports System.Math

Module Chain_algorithms

    Public Sub chain_interpolation()
        If STyp = 1 Or STyp = 11 _
                    Or STyp = 12 Then
            ' DRYNr below 23 runs DRYm and reads the ry2 file. Otherwise the dry3 file is read,
            ' sunshine is interpolated, and rain days and rain density are interpolated as well
            ' when rri(12) is negative.
            If DRYNr < 23 Then
                DRYm()    'fill dry before adaption
                ReadDry(datadir + SKuerzel + "ry2.rdm")
            Else
                ReadDry3(datadir + SKuerzel + "dry3.rdm")
                SdInterPolGeo()
                If rri(12) < 0 Then
                    RRInterPolGeo()
                    RDInterPolGeo()
                End If
            End If
        ElseIf STyp = 11 Or STyp = 12 Then
            ReadDry3(datadir + SKuerzel + "dry3.rdm")
            SdInterPolGeo()
        ElseIf Not SIF Then
            If STyp = 2 Or STyp = 3 _
               Or STyp = 10 Then
                ' And binds tighter than Or, so radiation is read when (Param(1)=1 and
                ' Period_AdaptionR=0) or (Param(9)=1 and Period_AdaptionR=1), and SHHIF is False.
                ' For example, Param(1)=1 with Period_AdaptionR=1 and Param(9)=0 falls through to
                ' interpolation.
                If (Param(1) = 1 And Period_AdaptionR = 0 _
                    Or Param(9) = 1 And Period_AdaptionR = 1) And SHHIF = False Then
                    ReadSta(1, 1) 'Read Radiation
                    Dim GHiNone As Boolean = False
                    ' A single value below -998 among the 13 marks the station radiation as
                    ' incomplete, and the whole set is then replaced by interpolation.
                    For i As Int16 = 0 To 12
                        ghi(i) = GHi2(i, 1)
                        If ghi(i) < -998.0F Then GHiNone = True
                    Next
                    If GHiNone = True Then
                        GhInterPolGeo()
                    End If
                Else
                    GhInterPolGeo()
                End If

                If Param(0) = 1 And Period_Adaption = 0 _
                        Or Param(8) = 1 And Period_Adaption = 1 Then
                    ReadSta(1, 3) 'Read Temperature
                    For i As Int16 = 0 To 12
                        tti(i) = TTi2(i, 1)
                    Next
                Else
                    TaInterPolGeo()
                End If
                If Param(2) = 1 And Period_Adaption = 0 _
                        Or Param(10) = 1 And Period_Adaption = 1 Then
                    ReadSta(1, 4) 'Read Windspeed
                    For i As Int16 = 0 To 12
                        ffi(i) = FFi2(i, 1)
                    Next
                Else
                    FFInterPolGeo()
                End If
                If Param(3) = 1 Then
                    ReadSta(1, 5) 'Read Windirection
                    For i As Int16 = 0 To 12
                        ddi(i) = CShort(DDi2(i, 1))
                    Next
                Else
                    DDInterPolGeo()
                End If
                If Param(4) = 1 And Period_Adaption = 0 _
                        Or Param(11) = 1 And Period_Adaption = 1 Then
                    ReadSta(1, 6) 'Read Raindays
                    For i As Int16 = 0 To 12
                        rri(i) = CShort(RRi2(i, 1))
                    Next
                Else
                    RRInterPolGeo()
                End If
                If Param(5) = 1 And SHHIF = False Then

                    ReadSta(1, 7) 'Read Suni
                    For i As Int16 = 0 To 12
                        sdi(i) = CShort(Sdi2(i, 1))
                    Next
                Else
                    SdInterPolGeo()
                End If
                If Param(6) = 1 And Period_Adaption = 0 _
                        Or Param(12) = 1 And Period_Adaption = 1 Then
                    ReadSta(1, 8) 'Read Relh
                    For i As Int16 = 0 To 12
                        tdi(i) = Tdi2(i, 1)
                        ' Relative humidity is derived from dew point and tti, so the temperature
                        ' block above must run before this one.
                        rhi(i) = mathfunc.rhcalc(tdi(i), tti(i))
                    Next
                Else
                    TdInterPolGeo()
                End If
                If Param(7) = 1 Then
                    ReadSta(1, 9) 'Read Raindensity
                    For i As Int16 = 0 To 12
                        rdi(i) = CShort(Rdi2(i, 1))
                    Next
                Else
                    RDInterPolGeo()
                End If

                ' STyp 10 always ends with interpolated radiation, overwriting any station values
                ' read above.
                If STyp = 10 Then GhInterPolGeo()

                ' Fallback: a negative entry 12 (below -990 for temperature) is taken as a missing
                ' set, and that parameter is interpolated again.
                If ghi(12) < 0.0! Then GhInterPolGeo()
                If tti(12) < -990.0! Then TaInterPolGeo()
                If ffi(12) < 0.0! Then FFInterPolGeo()
                If rhi(12) < 0.0! Then TdInterPolGeo()
                If rri(12) < 0 Then RRInterPolGeo()
                If sdi(12) < 0 Then SdInterPolGeo()
                If rdi(12) < 0 Then RDInterPolGeo()
                If ddi(12) < 0 Then DDInterPolGeo()

            Else
                ' For STyp 6, each set imp_ flag keeps that imported parameter. Every other type
                ' interpolates all eight parameters, and radiation is followed by GHmaxMaxEsra2.
                If Not (STyp = 6 And imp_gh) Then
                    GhInterPolGeo()
                    GHmaxMaxEsra2()
                End If
                If Not (STyp = 6 And imp_ta) Then TaInterPolGeo()
                If Not (STyp = 6 And imp_td) Then TdInterPolGeo()
                If Not (STyp = 6 And imp_ff) Then FFInterPolGeo()
                DDInterPolGeo()
                RRInterPolGeo()
                RDInterPolGeo()
                SdInterPolGeo()
            End If

        End If

        ' Assigning -1 to a Boolean stores True.
        SIF = -1

        ' After extremes are handled, radiation passes through GHmaxMaxEsra2 again when gh_extr is
        ' positive.
        If gh_extr > 0 Or Ta_extr > 0 Then
            handle_extremes()
            If gh_extr > 0 Then
                GHmaxMaxEsra2()
            End If
        End If
    End Sub

    Public Sub Calculate()
        reset_params()
        chain_interpolation()

        For L As Int16 = 0 To 11
            ' Saves months 0 to 11 of tti as they stand after interpolation, before any generator
            ' runs.
            ttiori(L) = tti(L)
        Next

        ' Needs a usable radiation input. This check sits outside the Try, so NotPossFlag is not
        ' reset when "-2" is thrown.
        If (NotPossFlag Or (ghi(5) <= 0 And ghi(1) <= 0)) Then
            Throw New Exception("-2")
        End If

        Try

            CMTabName = datadir + "cmtable.rdm"

            CM_read()


            ' Marks all 366 day slots with the -999 sentinel before daily generation.
            For dofy = 0 To 365
                taday(dofy) = -999.0!
            Next dofy
            KTdGenCs()

            If NotPossFlag Then Throw New Exception("-7")

            Call KThGenSODA_mp_v2()
            Call KThGenSODA_hv_v2()

            ' In VB a True flag equals -1, so this tests whether the previous step set
            ' NotPossFlag.
            If NotPossFlag = -1 Then
                Throw New Exception("-8")
            End If

            Call DiffuseBeam2()
            If NotPossFlag = -1 Then
                Throw New Exception("-9")
            End If

            Call CloudFactor()
            If NotPossFlag = -1 Then
                Throw New Exception("-10")
            End If

            ' tempvariante 0 selects TaGenDay2; any other value selects TaGenDay3.
            If tempvariante = 0 Then
                Call TaGenDay2()
            Else
                Call TaGenDay3()
            End If
            If NotPossFlag = -1 Then
                Throw New Exception("-11")
            End If


            Call TaGenHour2()
            If NotPossFlag = -1 Then
                Throw New Exception("-12")
            End If

            Call WindGen()
            Call WindDir()
            If NotPossFlag = -1 Then
                Throw New Exception("-14")
            End If


            Call rainmaker()
            Call wetdry()
            If NotPossFlag = -1 Then
                ' Code -13 is shared by the rain, humidity, longwave and sunshine checks.
                Throw New Exception("-13")
            End If


            Call HumidGen()
            If NotPossFlag = -1 Then
                Throw New Exception("-13")
            End If

            Call LWaveGen()
            If NotPossFlag = -1 Then
                Throw New Exception("-13")
            End If

            Call SkyLuminance()
            Call sunshine_Gen()
            If NotPossFlag = -1 Then
                Throw New Exception("-13")
            End If

        Catch ex As Exception
            ' Clears the flag and rethrows only the message, so the caller keeps the numeric code
            ' but loses the original exception type and stack trace.
            NotPossFlag = 0
            Throw New Exception(ex.Message)
        End Try

    End Sub

    Sub reset_params()
        For m As Int16 = 0 To 11
            dpm = DaysPerMonth(m)
            ' dpm, dofm, dofy and hi are not declared here, so these loops overwrite shared
            ' variables, which keep their last values afterwards.
            For dofm = 0 To dpm - 1
                ' dofy adds the day of the month to the offset read from tnr, giving the
                ' day-of-year row.
                dofy = dofm + tnr(m + 1, sy(m + 1))
                For hi = 0 To 23
                    ta(dofy, hi) = -999.0!
                    tatp(dofy, hi) = -999.0
                    rh(dofy, hi) = -999.0!
                    dh(dofy, hi) = -999.0!
                    Gh(dofy, hi) = -999.0!
                    rh(dofy, hi) = -999.0!
                    wet(dofy, hi) = 0
                    epy(dofy, hi) = -999.0!
                    ffx(dofy, hi) = -999.0!
                    tgrd(dofy, hi) = -999.0!
                    If Formattyp = 98 Then
                        For mi As Int16 = 0 To 59
                            ' The minute index is hi*60+mi. For example, 13:05 gives 785, so each
                            ' day clears 1440 minute slots.
                            ghmi(dofy, hi * 60 + mi) = 0
                            dhmi(dofy, hi * 60 + mi) = 0
                            gkmi(dofy, hi * 60 + mi) = 0
                        Next mi
                    End If
                Next hi
            Next
            ' Stamps every month with the same yearx.
            ydry(m) = yearx
        Next m
        SGF = False


    End Sub


End Module
