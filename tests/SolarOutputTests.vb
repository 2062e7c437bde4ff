' Runs get_meteo_ll on the sample data (data/) and checks the monthly text file against the EPW year
' and the radiation globals it leaves behind.
Public Class SolarOutputTests

    <Fact>
    Public Sub MonthlyFileAgreesWithTheHourlyYear()
        STyp = 0
        Dim fileA = TempFile("solar.epw"), fileB = TempFile("solar.txt")
        Assert.Equal(1, get_meteo_ll(40.3, -99.6, 700, fileA, fileB, DataDir(), 0, 1))
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim epw() As String = IO.File.ReadAllLines(fileA)
        Dim monthly() As String = IO.File.ReadAllLines(fileB)
        For m As Integer = 1 To 12
            ' The two RH columns are the means of the EPW hours 1-11 and 12-24 (hours 0-10 and 11-23).
            Dim sum(1) As Double, n(1) As Integer
            For i As Integer = 8 To epw.Length - 1
                Dim f() As String = epw(i).Split(","c)
                If CInt(f(1)) = m Then
                    Dim half As Integer = If(CInt(f(3)) <= 11, 0, 1)
                    sum(half) += Double.Parse(f(8), inv)
                    n(half) += 1
                End If
            Next i
            Dim cols() As String = monthly(m - 1).Split(" "c)
            Assert.Equal(sum(0) / n(0), Double.Parse(cols(4), inv), 0.15)
            Assert.Equal(sum(1) / n(1), Double.Parse(cols(5), inv), 0.15)
        Next m
    End Sub

    <Fact>
    Public Sub BeamOfClearDaysStaysNearTheClearSkyBeam()
        STyp = 0
        Assert.Equal(0.0F, get_meteo_m(40.3, -99.6, 700, -6, 0, 1996, 2005, DataDir()).fd(0, 14))
        ' On days of clearness 0.6 to 1 the hourly beam is at most 1.1 to 1.05 times the clear-sky beam.
        Dim n As Integer = 0
        For dy As Integer = 0 To tnr(13, sy(13)) - 1
            If ktdy(dy) > 0.6 And ktdy(dy) <= 1 Then
                n += 1
                For h As Integer = 0 To 23
                    Assert.True(bkz(dy, h) <= (1.175 - 0.125 * ktdy(dy)) * (Gcs(dy, h) - gdif(dy, h)) + 0.01, dy & " " & h)
                Next h
            End If
        Next dy
        Assert.True(n > 30)
    End Sub

End Class
