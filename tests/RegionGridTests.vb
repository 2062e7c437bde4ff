' The grids read row by row: the Swiss region raster and the high-resolution radiation grid.
Public Class RegionGridTests

    <Fact>
    Public Sub SwissRegionIsReadFromTheSitesOwnRasterRow()
        ' A site in the Lower Engadine: its own cell holds region 8 (sub-region 6), the cell to the
        ' north is outside Switzerland.
        STyp = 0
        get_meteo_m(46.9, 10.3, -999, -99, 0, 1996, 2005, DataDir())
        Assert.Equal(6S, MNReg)
    End Sub

    <Fact>
    Public Sub HighResolutionRadiationRowIsReadWhole()
        ' A high-resolution January grid whose last row holds the site: 15 kWh/m2 in every cell.
        Dim lat As Single = 60.06F, lon As Single = 10.06F
        Dim dir As String = DataWith("stn2005v.mdb")
        Dim grid As String = dir & "gh_ms8_Jancorr_latlon_eu2.rdm"
        IO.File.Delete(grid)
        Using w As New IO.BinaryWriter(IO.File.Create(grid))
            For i As Integer = 1 To (Int((62.95 - lat) * 40) + 1) * 1920
                w.Write(15S)
            Next
        End Using
        STyp = 0
        get_meteo_m(lat, lon, -999, -99, 0, 1996, 2005, dir)
        ' No station within 300: the grid's value alone, 15 kWh over the 744 hours of January.
        Assert.Equal(15 / 0.744F, ghi(0), 2)
    End Sub

End Class
