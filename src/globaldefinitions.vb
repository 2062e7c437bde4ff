''' <summary>
''' Holds the program-wide state as public module fields, so any code in the project reads and
''' writes them directly instead of passing arguments. The fields cover directory paths, fixed
''' constants for angle and day conversion, location and station settings, option flags, and large
''' value arrays at minute, hour, day and month resolution. Nothing here initialises or clears the
''' arrays, so whoever fills them must reset them before reuse, and every reader depends on a writer
''' having run first. VB array bounds are upper indices, so a bound of 365 holds 366 entries and a
''' bound of 23 holds 24.
''' </summary>
Module globaldefinitions
    Public datadir As String = ""
    ''' <summary>
    ''' importdir has no initialiser, so it stays Nothing until assigned, unlike the two paths
    ''' beside it.
    ''' </summary>
    Public importdir As String
    Public outputdir As String = ""

    Public horiname As String
    Public CMTabName As String

    ''' <summary>
    ''' monname has an upper bound of 13, while monname1 and monname2 stop at 12, so monname holds
    ''' one more entry (14 against 13).
    ''' </summary>
    Public monname(13) As String
    Public monname1(12) As String
    Public monname2(12) As String
    Public Param(12) As Short

    ''' <summary>
    ''' RDPERDAY equals TWOPI divided by 365.25 to nine decimals (6.2831853 / 365.25 ≈ 0.0172024),
    ''' so multiplying a day count by it gives an angle in radians through the year.
    ''' </summary>
    Public Const RDPERDAY As Double = 0.017202424
    Public Const TWOPI As Double = 6.283185307179586
    Public Const SK As Integer = 1367
    ''' <summary>
    ''' RDTODG is 180 over pi and DGTORD is its reciprocal rounded to seven significant digits, so
    ''' converting 1 degree to radians and back gives about 0.9999999 rather than exactly 1.
    ''' </summary>
    Public Const RDTODG As Double = 57.29577951
    Public Const DGTORD As Double = 1.745329E-02
    Public Const mdbpw As String = "YOUR_MDB_PASSWORD"

    ''' <summary>
    ''' nPar matches the upper bound 38 of ParamX and ParamS, so loops up to nPar stay inside those
    ''' arrays; Param has its own bound of 12.
    ''' </summary>
    Public Const nPar As Short = 38
    Public Const msgtitle As String = "Meteonorm Version 6.1"
    Public mn6_title_orig As String
    Public LoginSucceeded As Boolean

    ''' <summary>
    ''' In a VB.NET declaration the trailing As clause applies to every name before it, so all five
    ''' are Single; the other comma lists in this module follow the same rule.
    ''' </summary>
    Public latitude, latrad, longitude, lonrad, altitude As Single
    Public LaKoX, LaKoY, Equinox As Single
    Public sinhs, d, ws, am, CosPhiSinDec, sinPhicosDec, cosHs, Azs, Zs As Single
    Public sunpart, TL_reduction_factor As Single
    Public STyp, STypProv, WorldPart, MapFlag, Language, Formattyp As Short
    Public SHFGT5, SHF As Boolean
    Public NotPossFlag, SIF As Short
    Public SGF As Boolean, SHHF As Boolean, SHHIF As Boolean
    Public Period_Adaption, Period_AdaptionR As Short

    Public GhMaxF As Boolean
    Public Fix_Albedo As Single
    Public dhimp As Boolean
    Public year_simport As Short

    Public generate_temperature_for_hourlyimportdata, generate_humidity_for_hourlyimportdata As Boolean

    Public man_tab_index As Short
    Public Gh_WiMo, Gh_SoMo, Gh_year As Short
    Public Ta_WiMo, Ta_SoMo, Ta_year As Short
    Public gen_variante As Short
    Public TL_varied As Boolean, TL_nearest As Boolean
    Public Tilt_model As Short

    Public tempvariante As Short
    Public prev_count As Short
    Public gh_extr As Short = 0
    Public Ta_extr As Short = 0

    Public nearestGh, nearestTa As Single
    Public KatI As Short
    Public MNReg, Grossregion, GrossregionProv As Short
    Public groundtype As String
    Public SIndex, SIndexProv As Long

    Public lokal, lokalProv As Short
    Public SName, SKuerzel As String
    Public SMANr, DRYNr As Short
    Public Prn_Strahlungsregion As String
    ''' <summary>
    ''' Each NStat flag starts at 99 rather than the Short default of 0.
    ''' </summary>
    Public NStatGhFlag As Short = 99
    Public NStatTaFlag As Short = 99
    Public NStatTdFlag As Short = 99
    Public NStatFFFlag As Short = 99
    Public NStatRRFlag As Short = 99
    Public NStatSDFlag As Short = 99
    Public NStatRDFlag As Short = 99
    ''' <summary>
    ''' Each array holds six names, indices 0 to 5.
    ''' </summary>
    Public NearestStationTa(5) As String
    Public NearestStationGh(5) As String
    Public plane_incl, plane_azim As Single
    Public RandomSeed As Short
    Public StraMonIndex, StrahlIndex, WindIndex, chkKopfzeilen As Short
    Public StraInvIndex, TempInvIndex, TempIndex, TrennIndex, DruckIndex As Short
    Public StrahlEinh, StraMonEinh, Trennz, DruckEinh, WindEinh, TempEinh As String
    Public HorPt As Short
    Public SnameProvMap, SlatProvMap As String
    Public yearx, timesys As Short

    Public TimeOffSet, Timeshift, IZZone, IZzoneProv, IZRS As Single
    Public IZRM, IZRMProv, gkmin, dkmin As Short
    Public tij10, tij12, tij14, tij18, tijh12, tijh24 As Single
    Public FlAziDeg, FlNeigDeg, maxelmax As Single

    Public dpm, dofm, dofy, hi, month As Short
    Public sindec, cosdec, hs, sinphi, cosphi, tanphi As Single
    Public airmass, hso As Single
    Public cosflneig, sinflneig, flazi As Single
    Public rdiso, rriso, rdiso0, ts, RrIso0 As Single

    ''' <summary>
    ''' AzHor and HHor have 361 entries each, indices 0 to 360.
    ''' </summary>
    Public AzHor(360), HHor(360) As Single
    Public AnzSAu(365) As Int32
    ''' <summary>
    ''' SAU is 31 by 366 Singles, and AnzSAu has one Int32 per day index 0 to 365.
    ''' </summary>
    Public SAU(30, 365) As Single
    Public tnr(13, 1), sy(13) As Short
    ''' <summary>
    ''' Each minute array is 366 by 1440 Shorts, one column per minute of the day (24 × 60 = 1440),
    ''' about 1.05 MB each (527,040 × 2 bytes). Values must fit in whole numbers from -32768 to
    ''' 32767.
    ''' </summary>
    Public ghmi(365, 1439), dhmi(365, 1439), gkmi(365, 1439), dkmi(365, 1439), bemi(365, 1439) As Short
    ''' <summary>
    ''' Hourly arrays index day 0 to 365 and hour 0 to 23, giving 8,784 Singles each.
    ''' </summary>
    Public Gh(365, 23), dh(365, 23), Bm(365, 23), BMh(365, 23), Gkh(365, 23), Dkh(365, 23), Gcs(365, 23), bkz(365, 23) As Single
    Public ta(365, 23), ghmp(365, 23), gdif(365, 23), tatp(365, 23), bew(365, 23), ghhori(365, 23) As Single
    Public ff(365, 23), mx(365, 23), rh(365, 23), prs(365, 23), tatf(365, 23), drr(365, 23), ppt(365, 23) As Single
    Public dd(365, 23), tsurf(365, 23), rbil(365, 23), iru(365, 23), ird(365, 23), irv(365, 23), sd(365, 23) As Single
    Public ghlum(365, 23), dhlum(365, 23), ehx(365, 23), evx(365, 23) As Single
    ''' <summary>
    ''' wet is Int16, not Single like its neighbours, so it holds whole numbers only.
    ''' </summary>
    Public wet(365, 23) As Int16
    Public FFN(365, 23), FFE(365, 23), FFaWh(365, 23), FFaNh(365, 23), FFaEh(365, 23), FFaSh(365, 23) As Single
    Public gn(365, 23), Guva(365, 23), gcuva(365, 23), dcuva(365, 23), gcuvb(365, 23), dcuvb(365, 23), gcuve(365, 23), dcuve(365, 23) As Single
    Public guvi(365, 23), duvi(365, 23) As Single
    Public guvb(365, 23), guve(365, 23), duva(365, 23), duvb(365, 23), duve(365, 23), sdhor(365, 23), ghpar(365, 23) As Single
    ''' <summary>
    ''' GkHel adds a leading dimension of five (0 to 4) over the day and hour grid. gkheld is
    ''' declared As Object, so its elements are boxed and must be converted when read.
    ''' </summary>
    Public GkHel(4, 365, 23), DkHel(365, 23), BnHel(365, 23) As Single, gkheld(4, 365) As Object
    Public ghdm(365), gkday(365), taday(365), GHmaxDy(365), ghexdy(365) As Single

    Public tat(365), dhday(365), bmday(365), tamaxday(365), taminday(365), ktdy(365) As Single
    Public beamdy(365), irudy(365), irddy(365), irvdy(365), rbildy(365), tl_daily(365), rr_dy(365), rhody(365) As Single
    Public rhouva(365) As Single
    Public gcuvad(365), dcuvad(365), gcuvbd(365), dcuvbd(365), gcuved(365), dcuved(365) As Single
    Public guvad(365), duvad(365), guvbd(365), duvbd(365), guved(365), duved(365), Guvid(365), Duvid(365) As Single
    Public ghmonth(12), DhMonth(12), DkMonth(12), BmMonth(12), dhiori(12) As Single
    Public BmhMonth(12), gcsi(12), beammo(12), gkmonth(12) As Single
    Public ghhmonth(12), dhhmonth(12), tli(12), o3dbi(12), wvdbi(12), wvi(12), o3i(12), aoti(12), tti(12), ghi(12) As Single
    Public tamindm(12), tamaxdm(12), ttiori(12), ghiori(12) As Single

    Public ghex(12), ghmme(12), bkmonth(12), dhi(12), bni(12), ghmpi(12), bgi(12), tddmax(12), tddmin(12) As Single

    Public thmini(12), thmaxi(12), minti(12), maxti(12), tdi(12), rhi(12), tsi(12), mxmon(12), tpsi(12), ppi(12) As Single
    Public nti(12), yym(12), ddi(12), rdi(12), sdi(12), rri(12), drrmon(12) As Short

    Public ffi(12), rbilmon(12), irdmon(12), irvmon(12), irumon(12), ghlumm(12), dhlumm(12) As Single
    Public ffei(12), ffni(12), sdic(12), sdich(12), tldbi(12), FFAS(12), FFAW(12), FFAN(12), FFAE(12) As Single
    Public GnMonth(12), Guvam(12) As Single
    ''' <summary>
    ''' The first eight arrays are Int32 and the last four are Long (64-bit), because each As clause
    ''' covers only the names back to the previous As clause.
    ''' </summary>
    Public DJ10(12), JC10(12), DJ12(12), JC12(12), DJ14(12), JC14(12), DJ18(12), JC18(12) As Int32, DJh12(12), JCh12(12), DJh24(12), JCh24(12) As Long
    Public gcuvam(12), dcuvam(12), gcuvbm(12), dcuvbm(12), gcuvem(12), dcuvem(12) As Single
    Public duvam(12), guvbm(12), duvbm(12), guvem(12), duvem(12), Guvim(12), Duvim(12), Guvemm(12) As Single
    Public tt90(12), gh90(12), tt06(12), tt2100(12), gh06(12), rr06(12), rr90(12), rr2100(12) As Single
    Public ghparm(12) As Single
    ''' <summary>
    ''' Each array is 13 by 6, month index 0 to 12 by column 0 to 5.
    ''' </summary>
    Public GHi2(12, 5), TTi2(12, 5), Tdi2(12, 5), RHi2(12, 5), FFi2(12, 5), DDi2(12, 5), RRi2(12, 5), Sdi2(12, 5), Rdi2(12, 5) As Single
    Public GkvJ10(4), GkvJ12(4), GkvJ14(4), GkvJ18(4), GkvJ24(4) As Single

    Public dpmm(12), dpmx(12), dpmi(12), dpmmx(12), dpmmi(12) As Single

    Public InstallTime As Single
    Public TimeCode As Long
    Public daysleft As Short
    Public endtime As Long
    Public firstdatum As Single
    Public securitynumber As Long
    Public MiniTime As Long
    Public LastTime As Single

    Public cdnr2, dummyfill As Single
    Public InstCode, cdnr, xnr As Long
    Public useranz As Short
    Public ParamX(38) As Int32
    Public ParamS(38) As String
    Public prev_type As Short
    Public CMx(4, 251) As Single

    ''' <summary>
    ''' These thresholds default to 12, 20 and 24 and are Short, so they hold whole numbers only.
    ''' </summary>
    Public hdhcrit_low As Short = 12
    Public hdhcrit_up As Short = 20
    Public cdhcrit As Short = 24

    Public nr_hot_days, nr_cold_days As Single
    Public phpp_means_hot, phpp_means_cold As Boolean
    Public taminsiaT, taminsiaS As Single
    Public phpp_type, phpp_runs As Short
    Public snowlast As Single
    Public lastoutputpath As String
    ''' <summary>
    ''' hist_schmiede is 167 by 1230 Singles, 205,410 values or about 822 KB, allocated when the
    ''' module is first accessed.
    ''' </summary>
    Public hist_schmiede(166, 1229) As Single
    Public imp_gh, imp_ta, imp_td, imp_ff As Boolean
    Public ydry(12) As Short
    ''' <summary>
    ''' These four arrays use the same 366 by 24 day-and-hour layout as the hourly arrays above.
    ''' </summary>
    Public epy(365, 23), tgrd(365, 23), ffx(365, 23), albedo(365, 23) As Single
End Module
