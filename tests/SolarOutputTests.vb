' Runs get_meteo_m on the sample data (data/) and checks the hourly beam it leaves behind.
Public Class SolarOutputTests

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
