''' <summary>
''' Profile and general curvature, Euclidean distance, direction and allocation, weighted Voronoi,
''' cost distance and allocation from sources (PrivoViaRun.CurvatureAndDistance.vb): each job's
''' input checks and licence refusal, then its engine behind the gate on small inputs with values
''' worked out by hand, and the rules the engines rest on.
''' </summary>
Public Class DistanceTests
    Private Const ND As Double = -9999
    Private ReadOnly Sq2 As Double = Math.Sqrt(2)

    ''' <summary>
    ''' Two points, at the bottom-left and the top-right corner of their 40 x 30 m extent, so that
    ''' with 10 m cells they stand on cells (2,0) and (0,3) of a 4 x 3 grid. Fields: V the value,
    ''' W the Voronoi weight, S the start cost.
    ''' </summary>
    Private Function Sources(ByVal sDir As String) As String
        Return TestData.MakeLayer(IO.Path.Combine(sDir, "src.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
                                  New String() {"POINT (500000 4000000)", "POINT (500040 4000030)"},
                                  New String() {"V", "W", "S"}, New Double()() {New Double() {7, 1, 0}, New Double() {9, 2, 5}})
    End Function

    Private Function EmptyLayer(ByVal sDir As String) As String
        Return TestData.MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {}, New String() {"V", "W", "S"}, New Double()() {})
    End Function

    ''' <summary>
    ''' The checks every feature job here makes: a missing or empty layer and an existing output are
    ''' refused, and valid inputs are refused by the licence, writing nothing.
    ''' </summary>
    Private Sub AssertFeatureJobRefused(ByVal job As Func(Of String, String, Integer), ByVal sDir As String)
        Dim sOut As String = IO.Path.Combine(sDir, "refused.tif")
        Assert.Equal(1, job(IO.Path.Combine(sDir, "none.shp"), sOut))
        Assert.Equal(1, job(EmptyLayer(sDir), sOut))
        OutputThenLicenceRefused(job, Sources(sDir), sOut)
    End Sub

    ''' <summary>
    ''' The curvature jobs' checks: a missing input throws (1000098), a geographic input and an
    ''' existing output are refused, valid inputs are refused by the licence.
    ''' </summary>
    Private Sub AssertCurvatureJobRefused(ByVal job As Func(Of String, String, Integer), ByVal sDem As String, ByVal sDir As String)
        Dim sOut As String = IO.Path.Combine(sDir, "refused.tif")
        Dim sGeo As String = TestData.MakeRaster(IO.Path.Combine(sDir, "geo.tif"), 3, 3, CurvatureDem, 0.001, 10, 50, ND, 4326)
        Assert.Equal(1000098, job(IO.Path.Combine(sDir, "none.tif"), sOut))
        Assert.Equal(1, job(sGeo, sOut))
        OutputThenLicenceRefused(job, sDem, sOut)
    End Sub

    ''' <summary>
    ''' With 10 m cells: D = ((14 + 8) / 2 - 10) / 100 = 0.01, E = 0, F = (10 + 13 - 15 - 7) / 400
    ''' = 0.0025, G = (8 - 14) / 20 = -0.3, H = (11 - 9) / 20 = 0.1.
    ''' </summary>
    Private ReadOnly CurvatureDem As Double() = {15, 11, 10,
                                                 14, 10, 8,
                                                 13, 9, 7}

    <Fact>
    Public Sub RasterProfileCurvature()
        Dim sDir As String = TestData.NewFolder()
        Dim sDem As String = TestData.MakeRaster(IO.Path.Combine(sDir, "dem.tif"), 3, 3, CurvatureDem)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertCurvatureJobRefused(AddressOf job.RasterProfileCurvature, sDem, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "profile.tif")
        Assert.True(RasterOperations.Curvature(New RasterFile(sDem), sOut, "Profile").CloseDS())
        ' -2 (D G^2 + E H^2 + F G H) / (G^2 + H^2) * 100 = -2 (0.0009 - 0.000075) / 0.1 * 100.
        AssertGrid({ND, ND, ND, ND, -1.65, ND, ND, ND, ND}, sOut)
    End Sub

    <Fact>
    Public Sub RasterGeneralCurvature()
        Dim sDir As String = TestData.NewFolder()
        Dim sDem As String = TestData.MakeRaster(IO.Path.Combine(sDir, "dem.tif"), 3, 3, CurvatureDem)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertCurvatureJobRefused(AddressOf job.RasterGeneralCurvature, sDem, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "general.tif")
        Assert.True(RasterOperations.Curvature(New RasterFile(sDem), sOut, "general").CloseDS())
        ' -2 (D + E) * 100.
        AssertGrid({ND, ND, ND, ND, -2, ND, ND, ND, ND}, sOut)
    End Sub

    <Fact>
    Public Sub CurvatureOptionsFlatsAndGaps()
        Dim sDir As String = TestData.NewFolder()
        Dim dem As New RasterFile(TestData.MakeRaster(IO.Path.Combine(sDir, "dem.tif"), 4, 3, New Double() {5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, ND}))
        ' The job passes a hidden string; the engine knows only its own names.
        Assert.Null(RasterOperations.Curvature(dem, IO.Path.Combine(sDir, "hidden.tif"), ResourceLoader.GetString(57156)))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "hidden.tif")))
        ' A flat cell has profile curvature 0; a window with a gap gives no data.
        RasterOperations.Curvature(dem, IO.Path.Combine(sDir, "flat.tif"), "Profile").CloseDS()
        Dim values As Double() = TestData.ReadRaster(IO.Path.Combine(sDir, "flat.tif"))
        Assert.Equal(New Double() {0, ND}, New Double() {values(5), values(6)})
        ' A hilltop is convex upward: positive general curvature.
        Dim hill As New RasterFile(TestData.MakeRaster(IO.Path.Combine(sDir, "hill.tif"), 3, 3, New Double() {0, 0, 0, 0, 1, 0, 0, 0, 0}))
        RasterOperations.Curvature(hill, IO.Path.Combine(sDir, "hillc.tif"), "General").CloseDS()
        Assert.Equal(4.0, TestData.ReadRaster(IO.Path.Combine(sDir, "hillc.tif"))(4), 6)
    End Sub

    <Fact>
    Public Sub EucledeanDistance()
        Dim sDir As String = TestData.NewFolder()
        Dim job As New PelmeVik.PrivoViaRun()
        AssertFeatureJobRefused(Function(sIn, sOut) job.EucledeanDistance(sIn, sOut, 10), sDir)

        Dim sOut2 As String = IO.Path.Combine(sDir, "dist.tif")
        Assert.True(EuclideanTools.EuclideanDistance(OgrLayerInfo.OpenInFC(Sources(sDir), String.Empty, False), sOut2, 10).CloseDS())
        AssertGrid({20, 20, 10, 0,
                    10, 10 * Sq2, 10 * Sq2, 10,
                    0, 10, 20, 20}, sOut2)
        Dim width, height As Integer
        TestData.ReadRaster(sOut2, width, height)
        Assert.Equal(New Integer() {4, 3}, New Integer() {width, height})
    End Sub

    <Fact>
    Public Sub EucledeanDirection()
        Dim sDir As String = TestData.NewFolder()
        Dim job As New PelmeVik.PrivoViaRun()
        AssertFeatureJobRefused(Function(sIn, sOut) job.EucledeanDirection(sIn, sOut, 10), sDir)

        Dim sOut2 As String = IO.Path.Combine(sDir, "dir.tif")
        Assert.True(EuclideanTools.EuclideanDirection(OgrLayerInfo.OpenInFC(Sources(sDir), String.Empty, False), sOut2, 10).CloseDS())
        ' Degrees clockwise from north towards the nearest source; due north is 360, a source 0.
        AssertGrid({180, 90, 90, 0,
                    180, 225, 45, 360,
                    0, 270, 270, 360}, sOut2)
    End Sub

    <Fact>
    Public Sub EucledeanAllocation()
        Dim sDir As String = TestData.NewFolder()
        Dim job As New PelmeVik.PrivoViaRun()
        AssertFeatureJobRefused(Function(sIn, sOut) job.EucledeanAllocation(sIn, sOut, 10, "V"), sDir)
        Assert.Equal(1, job.EucledeanAllocation(Sources(sDir), IO.Path.Combine(sDir, "x.tif"), 10, "NOFIELD"))

        Dim sOut2 As String = IO.Path.Combine(sDir, "alloc.tif")
        Assert.True(EuclideanTools.EuclideanAllocation(OgrLayerInfo.OpenInFC(Sources(sDir), "V", False), sOut2, 10).CloseDS())
        AssertGrid({7, 9, 9, 9,
                    7, 7, 9, 9,
                    7, 7, 7, 9}, sOut2)
    End Sub

    <Fact>
    Public Sub WeightedVoronoiAllocation()
        Dim sDir As String = TestData.NewFolder()
        Dim job As New PelmeVik.PrivoViaRun()
        AssertFeatureJobRefused(Function(sIn, sOut) job.WeightedVoronoiAllocation(sIn, sOut, 10, "V", "W"), sDir)

        Dim sOut2 As String = IO.Path.Combine(sDir, "voronoi.tif")
        Dim layer As OgrLayerInfo = OgrLayerInfo.OpenInFC(Sources(sDir), "V", False)
        Assert.True(DensityRasterBuilder.WeightedVoronoiAllocation(layer, sOut2, "W", 10, 0).CloseDS())
        ' The second source weighs 2: (0,0) is 20 from the first, 30 / 2 = 15 from it.
        AssertGrid({9, 9, 9, 9,
                    7, 9, 9, 9,
                    7, 7, 9, 9}, sOut2)
        ' A cutoff of 12 leaves out (0,0), whose least weighted distance is 15.
        DensityRasterBuilder.WeightedVoronoiAllocation(layer, IO.Path.Combine(sDir, "cut.tif"), "W", 10, 12).CloseDS()
        AssertGrid({ND, 9, 9, 9,
                    7, 9, 9, 9,
                    7, 7, 9, 9}, IO.Path.Combine(sDir, "cut.tif"))
    End Sub

    <Fact>
    Public Sub CostDistanceSource()
        Dim sDir As String = TestData.NewFolder()
        Dim job As New PelmeVik.PrivoViaRun()
        AssertFeatureJobRefused(Function(sIn, sOut) job.CostDistanceSource(sIn, sOut, 10, "S"), sDir)

        Dim sOut2 As String = IO.Path.Combine(sDir, "cost.tif")
        Dim layer As OgrLayerInfo = OgrLayerInfo.OpenInFC(Sources(sDir), "S", False)
        Assert.True(FlowTables.CostDistanceSource(layer, sOut2, 10, 0).CloseDS())
        ' The second source starts at 5; steps cost 10, or 10 Sqrt(2) across.
        AssertGrid({20, 10 + 10 * Sq2, 15, 5,
                    10, 10 * Sq2, 5 + 10 * Sq2, 15,
                    0, 10, 20, 25}, sOut2)
        ' Beyond the cutoff cells get no data.
        FlowTables.CostDistanceSource(layer, IO.Path.Combine(sDir, "cut.tif"), 10, 15).CloseDS()
        AssertGrid({ND, ND, 15, 5,
                    10, 10 * Sq2, ND, 15,
                    0, 10, ND, ND}, IO.Path.Combine(sDir, "cut.tif"))
    End Sub

    <Fact>
    Public Sub CostAllocationSource()
        Dim sDir As String = TestData.NewFolder()
        Dim job As New PelmeVik.PrivoViaRun()
        AssertFeatureJobRefused(Function(sIn, sOut) job.CostAllocationSource(sIn, sOut, 10, "V", "S"), sDir)

        Dim sOut2 As String = IO.Path.Combine(sDir, "alloc.tif")
        Assert.True(FlowTables.CostAllocationSource(OgrLayerInfo.OpenInFC(Sources(sDir), "V", False), sOut2, "S", 10, 0).CloseDS())
        ' (0,1): 10 + 10 Sqrt(2) from the first source beats 5 + 20 from the second.
        AssertGrid({7, 7, 9, 9,
                    7, 7, 9, 9,
                    7, 7, 7, 9}, sOut2)
    End Sub

    <Fact>
    Public Sub LinesPolygonsAndLimitedOutput()
        Dim sDir As String = TestData.NewFolder()
        ' A line through the centres of row 2, columns 0 to 2, and one in column 3 that ends on the
        ' top side of row 1: a cell only touched at its side is not a source cell.
        Dim sLines As String = TestData.MakeLayer(IO.Path.Combine(sDir, "lines.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
                                                  New String() {"LINESTRING (500000 4000005,500025 4000005)", "LINESTRING (500035 4000030,500035 4000020)"})
        Dim dist As RasterFile = EuclideanTools.EuclideanDistance(OgrLayerInfo.OpenInFC(sLines, "", False), IO.Path.Combine(sDir, "lines.tif"), 10)
        dist.CloseDS()
        AssertGrid({20, 20, 10, 0,
                    10, 10, 10, 10,
                    0, 0, 0, 10}, IO.Path.Combine(sDir, "lines.tif"))
        ' Cell-sized squares in the corners are on their own cells only, not on those they touch;
        ' without a value field each cell gets its feature's FID.
        Dim sSquares As String = TestData.MakeLayer(IO.Path.Combine(sDir, "squares.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
            New String() {"POLYGON ((500000 4000000,500010 4000000,500010 4000010,500000 4000010,500000 4000000))",
                          "POLYGON ((500030 4000020,500040 4000020,500040 4000030,500030 4000030,500030 4000020))"})
        EuclideanTools.EuclideanAllocation(OgrLayerInfo.OpenInFC(sSquares, "", False), IO.Path.Combine(sDir, "squares.tif"), 10).CloseDS()
        AssertGrid({0, 1, 1, 1,
                    0, 0, 1, 1,
                    0, 0, 0, 1}, IO.Path.Combine(sDir, "squares.tif"))
        ' In a limited run the output's data are deleted and it is stamped as limited output.
        Dim limited As RasterFile = EuclideanTools.EuclideanDistance(OgrLayerInfo.OpenInFC(sLines, "", False), IO.Path.Combine(sDir, "limited.tif"), 10)
        Assert.True(Materializer.DeleteMemOutput(limited))
        limited.CloseDS()
        Assert.True(TestData.ReadRaster(IO.Path.Combine(sDir, "limited.tif")).All(Function(v) v = ND))
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(IO.Path.Combine(sDir, "limited.tif"), OSGeo.GDAL.Access.GA_ReadOnly)
        Assert.Equal(AppConstants.NotLicensedLabel, ds.GetMetadataItem("LIMITED", ""))
        ds.Dispose()
    End Sub
End Class
