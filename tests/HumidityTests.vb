' The library keeps its state in modules and file numbers, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HumidityTests

    <Fact>
    Public Sub RhcalcGivesRelativeHumidityFromDewPoint()
        Assert.Equal(100.0F, mathfunc.rhcalc(20, 20), 3)
        Assert.Equal(52.6F, mathfunc.rhcalc(10, 20), 1)
        Assert.Equal(-999.0F, mathfunc.rhcalc(10, 80))
    End Sub

End Class
