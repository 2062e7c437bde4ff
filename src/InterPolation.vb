Partial Module InterPolation
    ''' <summary>
    ''' Filled by GetLage from lokal and altitude once the location parameters have been copied in.
    ''' </summary>
    Private KaTi As Short

    Private lokal As Short
    Private ti10x(12), ti10n(12) As Single
    Private gh10x(12), gh10n(12) As Single
    Private ghminY, ghmaxY As Single
    Private timinY, timaxY As Single
    ''' <summary>
    ''' Rebuilds all location state from the provisional (Prov) values, then resets the meteo,
    ''' shading and plane settings. SetLocation and SetMeteo run after the region and climate zone
    ''' are chosen, and again once yearx is fixed.
    ''' </summary>
    Public Sub set_location_params()
        STyp = STypProv
        gen_variante = 0
        tempvariante = 0
        timesys = 0
        SIndex = SIndexProv
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SKuerzel = Left(SName, 4)
        DayNrofMonth()
        Monatsname()
        ' LaKoX and LaKoY are computed only near CH. Elsewhere both stay 0, and InOutCH is never
        ' consulted for them.
        If NearCH(longitude, latitude) Then
            GeoKoord2()
        Else
            LaKoY = 0
            LaKoX = 0
        End If
        If STyp = 3 AndAlso NearCH(longitude, latitude) AndAlso InOutCH(LaKoX, LaKoY) Then STypProv = 2
        Dim i As Short
        For i = 0 To 5
            NearestStationGh(i) = CStr(0)
            NearestStationTa(i) = CStr(0)
        Next
        Grossregion = GrossregionProv
        lokal = lokalProv
        IZZone = IZzoneProv
        STyp = STypProv

        dhimp = False
        tl_varied = True
        IZRM = 0
        ' IZRM is 0 here, so IZRS is 0 / 60 = 0.
        IZRS = IZRM / 60.0
        SetYear(yearx)
        SetLocation()
        SetMeteo()
        GHmaxHideEsra()
        For i = 0 To 11
            dhiori(i) = -999
        Next
        ' Inside CH, SRegion and GRegion set the region. Otherwise MNRegion sets MNReg, which
        ' SetClimZone reads next.
        If NearCH(longitude, latitude) Then
            If InOutCH(LaKoX, LaKoY) Then
                SRegion()
                GRegion()
            Else
                MNRegion()
            End If
        Else
            MNRegion()
        End If
        SetClimZone(MNReg)

        SHHF = False
        SHHIF = False
        If SHHF And ((STyp = 2) Or (STyp = 3)) Then SHHIF = True
        If SHHF And SHHIF = False Then
            SHF = False
            SHFGT5 = False
        End If
        Tilt_model = 0

        KaTi = GetLage(lokal, altitude)
        For i = 0 To 11
            tddmin(i) = -999.0
            tddmax(i) = -999.0
            thmini(i) = -999.0
            thmaxi(i) = -999.0
        Next

        yearx = 2005
        SetLocation()
        SetMeteo()
        SIF = 0
        SGF = False
        SHF = False
        SHFGT5 = False
        phpp_type = 1
        gh_extr = 0
        Ta_extr = 0
        RandomSeed = 1

        For i = 0 To 13
            sy(i) = 0
        Next

        tl_nearest = False
        NStatGhFlag = 99
        NStatTaFlag = 99
        NStatTdFlag = 99
        NStatFFFlag = 99
        NStatRRFlag = 99
        NStatSDFlag = 99
        NStatRDFlag = 99
        Fix_Albedo = -999.0
        FlNeigDeg = 0
        FlAziDeg = 0
        ' Both plane angles are 0 when SetPlane is called.
        SetPlane(FlNeigDeg, FlAziDeg)
    End Sub


End Module
