''' <summary>
''' Cost rasters, cost path, no-flow areas, fill, D8 and D-infinity flow
''' (PrivoViaRun.CostAndFlow.vb): each job's input checks and licence refusal, then its engine
''' behind the gate on small rasters with values worked out by hand, and the rules the engines rest
''' on.
''' </summary>
Public Class CostAndFlowTests
    Private Const ND As Double = -9999
    Private ReadOnly Sq2 As Double = Math.Sqrt(2)

    ''' <summary>
    ''' Costs of a 4 x 3 grid of 10 m cells; the cell at row 1, column 2 has none.
    ''' </summary>
    Private ReadOnly Costs As Double() = {1, 1, 1, 1,
                                          1, 5, ND, 1,
                                          1, 1, 1, 1}

    ''' <summary>
    ''' A 5 x 4 elevation grid: a pit at row 1 column 1, a flat pair at column 3 draining to the
    ''' corner at row 3 column 4, no data at row 3 column 0.
    ''' </summary>
    Private ReadOnly Dem As Double() = {9, 9, 9, 9, 9,
                                        9, 2, 9, 4, 9,
                                        9, 9, 9, 4, 9,
                                        ND, 9, 9, 9, 1}

    ''' <summary>
    ''' A point layer with a point at the centre of each cell (row, column) of the test grids, field ID.
    ''' </summary>
    Private Function CellPoints(ByVal sDir As String, ByVal sName As String, ByVal cells As Integer(,), ByVal ids As Double()) As String
        Dim wkts As New List(Of String)
        Dim values As New List(Of Double())
        For i As Integer = 0 To cells.GetLength(0) - 1
            wkts.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "POINT ({0} {1})",
                                   500005 + 10 * cells(i, 1), 3999995 - 10 * cells(i, 0)))
            values.Add(New Double() {ids(i)})
        Next
        Return TestData.MakeLayer(IO.Path.Combine(sDir, sName), OSGeo.OGR.wkbGeometryType.wkbPoint, wkts.ToArray(), New String() {"ID"}, values.ToArray())
    End Function

    Private Function EmptyLayer(ByVal sDir As String) As String
        Return TestData.MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {}, New String() {"ID"}, New Double()() {})
    End Function

    ''' <summary>
    ''' The checks every raster-in, raster-out flow job makes: a missing input throws (1000098), an
    ''' existing output is refused, and valid inputs are refused by the licence, writing nothing.
    ''' </summary>
    Private Sub AssertRasterJobRefused(ByVal job As Func(Of String, String, Integer), ByVal sIn As String, ByVal sDir As String)
        Dim sOut As String = IO.Path.Combine(sDir, "refused.tif")
        Assert.Equal(1000098, job(IO.Path.Combine(sDir, "none.tif"), sOut))
        OutputThenLicenceRefused(job, sIn, sOut)
    End Sub

    <Fact>
    Public Sub CostDistanceRaster()
        Dim sDir As String = TestData.NewFolder()
        Dim sCost As String = Grid(sDir, "cost.tif", Costs, 4)
        Dim sZero As String = Grid(sDir, "zero.tif", New Double() {1, 0, 2, 3}, 2)
        Dim sSrc As String = CellPoints(sDir, "src.shp", {{0, 0}}, {1})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.CostDistanceRaster(IO.Path.Combine(sDir, "none.shp"), sOut, sCost))
        Assert.Equal(1, job.CostDistanceRaster(EmptyLayer(sDir), sOut, sCost))
        ' A least cost of 0 in the cost raster is refused (BandInfo.ComputedMinimum).
        Assert.Equal(1, job.CostDistanceRaster(sSrc, sOut, sZero))
        OutputThenLicenceRefused(Function(a, b) job.CostDistanceRaster(a, b, sCost), sSrc, sOut)

        Dim result As RasterFile = FlowTables.CostDistance(OgrLayerInfo.Open(sSrc, "", False), sOut, New RasterFile(sCost), Single.MaxValue)
        Assert.True(result.Close())
        ' A step costs the mean of the two cells' costs times 10 (or 10 Sqrt(2) across); the cell
        ' without cost is not crossed and stays without.
        AssertGrid({0, 10, 20, 30,
                    10, 40, ND, 20 + 10 * Sq2,
                    20, 10 + 10 * Sq2, 20 + 10 * Sq2, 30 + 10 * Sq2}, sOut)
    End Sub

    <Fact>
    Public Sub CostAllocationRaster()
        Dim sDir As String = TestData.NewFolder()
        Dim sCost As String = Grid(sDir, "cost.tif", Costs, 4)
        Dim sSrc As String = CellPoints(sDir, "src.shp", {{0, 0}, {2, 3}}, {7, 9})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.CostAllocationRaster(IO.Path.Combine(sDir, "none.shp"), sOut, sCost, "ID"))
        Assert.Equal(1, job.CostAllocationRaster(sSrc, sOut, sCost, "NOFIELD"))
        Assert.Equal(1, job.CostAllocationRaster(EmptyLayer(sDir), sOut, sCost, "ID"))
        OutputThenLicenceRefused(Function(a, b) job.CostAllocationRaster(a, b, sCost, "ID"), sSrc, sOut)

        Assert.True(FlowTables.CostAllocation(OgrLayerInfo.Open(sSrc, "ID", False), sOut, New RasterFile(sCost), Single.MaxValue).Close())
        ' From (0,0) the costs are as in CostDistanceRaster; from (2,3): row 0 44.1 34.1 24.1 20,
        ' row 1 34.1 50 - 10, row 2 30 20 10 0.
        AssertGrid({7, 7, 7, 9,
                    7, 7, ND, 9,
                    7, 9, 9, 9}, sOut)
    End Sub

    <Fact>
    Public Sub CostCutoffAndSourcesWithoutCost()
        Dim sDir As String = TestData.NewFolder()
        Dim cost As New RasterFile(Grid(sDir, "cost.tif", Costs, 4))
        ' Beyond the cutoff cells get no data; 15 keeps the cells one straight step from a source.
        Dim sSrc As String = CellPoints(sDir, "src.shp", {{0, 0}, {2, 3}}, {7, 9})
        FlowTables.CostAllocation(OgrLayerInfo.Open(sSrc, "ID", False), IO.Path.Combine(sDir, "cut.tif"), cost, 15).Close()
        AssertGrid({7, 7, ND, ND,
                    7, ND, ND, 9,
                    ND, ND, 9, 9}, IO.Path.Combine(sDir, "cut.tif"))
        ' A source on a cell without cost is no source; the other one reaches everything.
        Dim sTwo As String = CellPoints(sDir, "two.shp", {{1, 2}, {0, 3}}, {7, 9})
        FlowTables.CostAllocation(OgrLayerInfo.Open(sTwo, "ID", False), IO.Path.Combine(sDir, "two.tif"), cost, Single.MaxValue).Close()
        AssertGrid({9, 9, 9, 9, 9, 9, ND, 9, 9, 9, 9, 9}, IO.Path.Combine(sDir, "two.tif"))
        ' Without a value field each cell gets its source's FID.
        FlowTables.CostAllocation(OgrLayerInfo.Open(sTwo, "", False), IO.Path.Combine(sDir, "fid.tif"), cost, 0).Close()
        Assert.Equal(1.0, TestData.ReadRaster(IO.Path.Combine(sDir, "fid.tif"))(0))
    End Sub

    <Fact>
    Public Sub CostPathRaster()
        Dim sDir As String = TestData.NewFolder()
        ' Row 2 costs 3 and row 1 is dear, so the way from (0,0) to (2,3) runs along row 0.
        Dim sCost As String = Grid(sDir, "cost.tif", New Double() {1, 1, 1, 1, 1, 9, ND, 1, 1, 3, 3, 1}, 4)
        Dim sZero As String = Grid(sDir, "zero.tif", New Double() {-1, 1, 2, 3}, 2)
        Dim sSrc As String = CellPoints(sDir, "src.shp", {{0, 0}}, {1})
        ' The second destination stands on the cell without cost and gets no path.
        Dim sDst As String = CellPoints(sDir, "dst.shp", {{2, 3}, {1, 2}}, {5, 6})
        Dim sEmpty As String = EmptyLayer(sDir)
        Dim sNone As String = IO.Path.Combine(sDir, "none.shp")
        Dim sOut As String = IO.Path.Combine(sDir, "path.shp")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.CostPathRaster(sNone, sDst, sCost, sOut, "ID", "ID"))
        Assert.Equal(1, job.CostPathRaster(sEmpty, sDst, sCost, sOut, "ID", "ID"))
        Assert.Equal(1, job.CostPathRaster(sSrc, sNone, sCost, sOut, "ID", "ID"))
        Assert.Equal(1, job.CostPathRaster(sSrc, sDst, sCost, sOut, "ID", "NOFIELD"))
        Assert.Equal(1, job.CostPathRaster(sSrc, sEmpty, sCost, sOut, "ID", "ID"))
        Assert.Equal(1, job.CostPathRaster(sSrc, sDst, sZero, sOut, "ID", "ID"))
        Assert.Equal(1, job.CostPathRaster(sSrc, sDst, sCost, sSrc, "ID", "ID"))
        Assert.Equal(1, job.CostPathRaster(sSrc, sDst, sCost, sOut, "ID", "ID"))
        Assert.False(IO.File.Exists(sOut))

        Dim result As OgrLayerInfo = FlowTables.CostPath(OgrLayerInfo.Open(sSrc, "ID", False), OgrLayerInfo.Open(sDst, "ID", False), New RasterFile(sCost), sOut, Single.MaxValue)
        result.Layer.Dispose()
        result.DataSource.Dispose()
        Dim costs As List(Of Double) = Nothing
        Dim lines As List(Of String) = TestData.ReadLayer(sOut, "Cost", costs)
        Assert.Equal(1, lines.Count)
        Assert.Equal("LINESTRING (500005 3999995,500015 3999995,500025 3999995,500035 3999985,500035 3999975)", lines(0))
        Assert.Equal(30 + 10 * Sq2, costs(0), 6)
        Dim ids As List(Of Double) = Nothing
        TestData.ReadLayer(sOut, "SourceID", ids)
        Assert.Equal(1.0, ids(0))
        TestData.ReadLayer(sOut, "DestID", ids)
        Assert.Equal(5.0, ids(0))
        ' A cutoff of 40 leaves that destination (cost 44.14) without a line.
        Dim sCut As String = IO.Path.Combine(sDir, "cut.shp")
        FlowTables.CostPath(OgrLayerInfo.Open(sSrc, "ID", False), OgrLayerInfo.Open(sDst, "ID", False), New RasterFile(sCost), sCut, 40).DataSource.Dispose()
        Assert.Empty(TestData.ReadLayer(sCut))
    End Sub

    <Fact>
    Public Sub FindNoFlowAreas()
        Dim sDir As String = TestData.NewFolder()
        Dim sDem As String = Grid(sDir, "dem.tif", Dem, 5)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertRasterJobRefused(AddressOf job.FindNoFlowAreas, sDem, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "noflow.tif")
        Assert.True(GridConstants.NoFlowAreas(New RasterFile(sDem), sOut).Close())
        ' The pit and the upper cell of the flat pair have no lower neighbour; edge cells drain out.
        AssertGrid({0, 0, 0, 0, 0,
                    0, 1, 0, 1, 0,
                    0, 0, 0, 0, 0,
                    255, 0, 0, 0, 0}, sOut)
    End Sub

    <Fact>
    Public Sub FillDepressions()
        Dim sDir As String = TestData.NewFolder()
        Dim sDem As String = Grid(sDir, "dem.tif", Dem, 5)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertRasterJobRefused(AddressOf job.FillDepressions, sDem, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "filled.tif")
        Assert.True(GridConstants.FillDepressions(New RasterFile(sDem), sOut).Close())
        ' The pit fills to its rim, 9; the flat pair spills over the corner at 1 and stays at 4.
        Dim expected As Double() = CType(Dem.Clone(), Double())
        expected(6) = 9
        AssertGrid(expected, sOut)
    End Sub

    ''' <summary>
    ''' An elevation grid whose steepest ways are worked out by hand in FlowDirectionD8.
    ''' </summary>
    Private ReadOnly Slopes As Double() = {5, 4, 3,
                                           6, 5, 2,
                                           7, 8, 9}

    <Fact>
    Public Sub FlowDirectionD8()
        Dim sDir As String = TestData.NewFolder()
        Dim sDem As String = Grid(sDir, "dem.tif", Slopes, 3)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertRasterJobRefused(AddressOf job.FlowDirectionD8, sDem, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "d8.tif")
        Assert.True(D8Tables.FlowDirectionD8(New RasterFile(sDem), sOut).Close())
        ' (0,1): E drops 1, SE drops 2 / Sqrt(2) = 1.41, so SE (2). (1,0): NE 1.41 beats N and E
        ' (1). (1,2) has no lower neighbour and drains east, off the grid (1).
        AssertGrid({1, 2, 4,
                    128, 1, 1,
                    128, 128, 64}, sOut)
    End Sub

    <Fact>
    Public Sub FlowAccumulationD8()
        Dim sDir As String = TestData.NewFolder()
        Dim sDirs As String = Grid(sDir, "d8.tif", New Double() {1, 2, 4, 128, 1, 1, 128, 128, 64}, 3)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertRasterJobRefused(AddressOf job.FlowAccumulationD8, sDirs, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "acc.tif")
        Assert.True(D8Tables.FlowAccumulationD8(New RasterFile(sDirs), sOut).Close())
        ' (0,1) takes (0,0) and (1,0); (1,1) takes (2,0); (1,2) takes all eight others.
        AssertGrid({0, 2, 0,
                    0, 1, 8,
                    0, 0, 0}, sOut)
    End Sub

    <Fact>
    Public Sub FlowDirectionDinf()
        Dim sDir As String = TestData.NewFolder()
        ' The plane z = 100 - 2 x - y (x columns east, y rows north) falls towards (2, 1).
        Dim sDem As String = Grid(sDir, "dem.tif", New Double() {100, 98, 96, 101, 99, 97, 102, 100, 98}, 3)
        Dim job As New PelmeVik.PrivoViaRun()
        AssertRasterJobRefused(AddressOf job.FlowDirectionDinf, sDem, sDir)

        Dim sOut As String = IO.Path.Combine(sDir, "dinf.tif")
        Assert.True(AngleTables.FlowDirectionDinf(New RasterFile(sDem), sOut).Close())
        Dim angles As Double() = TestData.ReadRaster(sOut)
        ' Inside, facet E-NE gives atan2(1, 2). The top-left corner has only the facets to the
        ' south and east: E-SE clamps to east (0). The bottom-right one only north and west: N-NW
        ' clamps to north (pi / 2).
        Assert.Equal(Math.Atan2(1, 2), angles(4), 5)
        Assert.Equal(0.0, angles(0), 5)
        Assert.Equal(Math.PI / 2, angles(8), 5)
    End Sub

    <Fact>
    Public Sub FlowRulesAtEdgesAndNoData()
        Dim sDir As String = TestData.NewFolder()
        ' A flat 5 x 5 grid with no data at row 1, column 1: the inner cells beside the hole drain
        ' into it, the other inner cells are flats (no-flow, D8 code 0), edge cells drain off.
        Dim flat As Double() = Enumerable.Repeat(5.0, 25).ToArray()
        flat(6) = ND
        Dim dem As New RasterFile(Grid(sDir, "flat.tif", flat, 5))
        D8Tables.FlowDirectionD8(dem, IO.Path.Combine(sDir, "d8.tif")).Close()
        Dim codes As Double() = TestData.ReadRaster(IO.Path.Combine(sDir, "d8.tif"))
        ' The first missing neighbour in table order E, SE, S, SW, W, NW, N, NE: SE (the hole) for
        ' (0,0), SW (off the grid) for (2,0), NW (the hole) for (2,2).
        Assert.Equal(New Double() {2, 8, 32, 0, 255}, New Double() {codes(0), codes(10), codes(12), codes(13), codes(6)})
        GridConstants.NoFlowAreas(dem, IO.Path.Combine(sDir, "noflow.tif")).Close()
        AssertGrid({0, 0, 0, 0, 0,
                    0, 255, 0, 1, 0,
                    0, 0, 0, 1, 0,
                    0, 1, 1, 1, 0,
                    0, 0, 0, 0, 0}, IO.Path.Combine(sDir, "noflow.tif"))
        ' No-data cells take no flow and stay without; a code that is no D8 code passes nothing on.
        Dim dirs As New RasterFile(Grid(sDir, "dirs.tif", New Double() {1, 1, ND, 3, 4, 16, 0, 1, 1}, 3))
        D8Tables.FlowAccumulationD8(dirs, IO.Path.Combine(sDir, "acc.tif")).Close()
        AssertGrid({0, 1, ND, 0, 1, 0, 0, 2, 3}, IO.Path.Combine(sDir, "acc.tif"))
        ' A pit beside a no-data hole spills into it: the hole is an outlet, so nothing is filled.
        Dim pit As New RasterFile(Grid(sDir, "pit.tif", New Double() {9, 9, 9, 9, 1, ND, 9, 9, 9}, 3))
        GridConstants.FillDepressions(pit, IO.Path.Combine(sDir, "pitfill.tif")).Close()
        AssertGrid({9, 9, 9, 9, 1, ND, 9, 9, 9}, IO.Path.Combine(sDir, "pitfill.tif"))
        ' D-infinity: a pit has no direction.
        AngleTables.FlowDirectionDinf(pit, IO.Path.Combine(sDir, "pitdinf.tif")).Close()
        Assert.Equal(ND, TestData.ReadRaster(IO.Path.Combine(sDir, "pitdinf.tif"))(4))
    End Sub
End Class
