' The three public functions as a caller runs them on the sample data, then their error paths.
Public Class PublicFunctionTests

    ''' <summary>
    ''' Calls get_meteo_m, get_meteo_ll and get_meteo on the sample data and checks their results.
    ''' get_meteo_m returns a table whose cell fd(0, 14) holds the status, and the other two return
    ''' an integer status and write an EPW file and a monthly text file. The EPW test links the two
    ''' files by recomputing the monthly half-day humidity means from the hourly lines.
    ''' </summary>
    <Fact>
    Public Sub MonthlyTableIsFilledForEveryMonthAndTheYear()
        ' STyp is module state that earlier calls may leave set, so it is reset first.
        STyp = 0
        Dim table = get_meteo_m(46.9, 8.1, 860, 1, 0, 1980, 1990, DataDir())
        ' Zero is the success status; the last test reads 12 from this cell.
        Assert.Equal(0.0F, table.fd(0, 14))
        ' Row 4 is always -999; every other row holds the twelve months, and the year in column 12.
        Dim low() As Single = {0, 0, 0.3, 0.3, -999, 850, 1, -15, 30, 0, 0, 0, 150, 150}
        Dim high() As Single = {8, 360, 15, 15, -999, 1050, 400, 30, 100, 400, 300, 200000, 500, 450}
        ' For row 4 both bounds are -999, so InRange demands exactly -999.
        For row As Integer = 0 To 13
            For col As Integer = 0 To 11
                Assert.InRange(table.fd(row, col), low(row), high(row))
            Next col
            If row <> 4 Then Assert.NotEqual(-999.0F, table.fd(row, 12))
        Next row
        ' Only rows 1 to 12 are checked because row 0 of column 14 holds the status.
        For row As Integer = 1 To 12
            Assert.NotEqual(-999.0F, table.fd(row, 14))
        Next row
        Assert.Equal(New Single() {1961, 1990, 1961, 1990}, {table.fd(0, 13), table.fd(1, 13), table.fd(2, 13), table.fd(3, 13)})
        ' Asked for 2000-2005, the same site gets 1996-2005 and 1980-2000 in column 13, so those
        ' cells follow the requested span.
        table = get_meteo_m(46.9, 8.1, 860, 1, 0, 2000, 2005, DataDir())
        Assert.Equal(New Single() {1996, 2005, 1980, 2000}, {table.fd(0, 13), table.fd(1, 13), table.fd(2, 13), table.fd(3, 13)})
    End Sub

    <Fact>
    Public Sub HourlyYearIsWrittenAsEpwAndMonthlyFile()
        Dim fileA = TempFile("us.epw"), fileB = TempFile("us.txt")
        Assert.Equal(1, get_meteo_ll(40.3, -99.6, 700, fileA, fileB, DataDir(), 0, 1))
        Dim lines() As String = IO.File.ReadAllLines(fileA)
        ' Eight header lines, then 365 × 24 = 8760 hourly lines.
        Assert.Equal(8 + 8760, lines.Length)
        Assert.StartsWith("LOCATION,", lines(0))
        Assert.StartsWith("DATA PERIODS,", lines(7))
        Dim inv = Globalization.CultureInfo.InvariantCulture
        ' RH sums of each month over the EPW hours 1-11 and 12-24 (hours 0-10 and 11-23).
        Dim rhSum(11, 1) As Double, rhHours(11, 1) As Integer
        For i As Integer = 8 To lines.Length - 1
            Dim f() As String = lines(i).Split(","c)
            Assert.Equal(32, f.Length)
            Dim v = Function(k As Integer) Double.Parse(f(k), inv)
            Assert.Equal((i - 8) Mod 24 + 1, CInt(v(3)))
            Assert.InRange(v(6), -40, 45)                ' dry bulb
            Assert.InRange(v(7), -50, v(6) + 0.1)        ' dew point
            Assert.InRange(v(8), 1, 100)                 ' relative humidity
            ' Month 1 fills index 0; hour 11 goes to half 0 and hour 12 to half 1.
            rhSum(CInt(v(1)) - 1, If(v(3) <= 11, 0, 1)) += v(8)
            rhHours(CInt(v(1)) - 1, If(v(3) <= 11, 0, 1)) += 1
            Assert.InRange(v(9), 85000, 105000)          ' pressure in Pa
            Assert.InRange(v(12), 100, 550)              ' long-wave from the sky
            For k As Integer = 13 To 15                  ' global, beam normal, diffuse
                Assert.True(v(k) >= 0 And (v(10) > 0 Or v(k) = 0), lines(i))
            Next k
            Assert.InRange(v(21), 0, 40)                 ' wind speed
            Assert.InRange(v(22), 0, 10)                 ' total cloud cover in tenths
        Next i
        Dim monthly() As String = IO.File.ReadAllLines(fileB)
        Assert.Equal(12, monthly.Length)
        For m As Integer = 0 To 11
            Dim numbers() As String = monthly(m).Split(" "c)
            Assert.Equal(8, numbers.Length)
            Assert.All(numbers, Sub(s) Double.Parse(s, inv))
            ' The two RH columns are the means of the two half days.
            Assert.Equal(rhSum(m, 0) / rhHours(m, 0), Double.Parse(numbers(4), inv), 0.15)
            ' Columns 4 and 5 of each monthly line must match those half-day means within 0.15.
            Assert.Equal(rhSum(m, 1) / rhHours(m, 1), Double.Parse(numbers(5), inv), 0.15)
        Next m
    End Sub

    <Fact>
    Public Sub StationIdBelow10000IsACityAndUnknownGivesMinusOne()
        Dim fileA = TempFile("id.epw"), fileB = TempFile("id.txt")
        ' Deleting first shows that the files counted below were written by this call.
        IO.File.Delete(fileA)
        IO.File.Delete(fileB)
        Assert.Equal(1, get_meteo("1003", fileA, fileB, DataDir(), 1, 1))
        Assert.Equal(8 + 8760, IO.File.ReadAllLines(fileA).Length)
        Assert.Equal(12, IO.File.ReadAllLines(fileB).Length)
        Assert.Equal(-1, get_meteo("99999", fileA, fileB, DataDir(), 0, 1))
    End Sub

    <Fact>
    Public Sub DataDirectoryWithoutDatabaseGivesTwelve()
        Dim empty As String = IO.Directory.CreateTempSubdirectory("telravik").FullName & "/"
        Dim table = get_meteo_m(46.9, 8.1, 860, 1, 0, 1980, 1990, empty)
        ' Without a database every cell of rows and columns 0 to 13 stays -999.
        Assert.Equal(12.0F, table.fd(0, 14))
        For row As Integer = 0 To 13
            For col As Integer = 0 To 13
                Assert.Equal(-999.0F, table.fd(row, col))
            Next col
        Next row
        Assert.Equal(12, get_meteo_ll(46.9, 8.1, 860, TempFile("x.epw"), TempFile("x.txt"), empty, 0, 1))
        Assert.Equal(12, get_meteo("66600", TempFile("x.epw"), TempFile("x.txt"), empty, 0, 1))
    End Sub

End Class
