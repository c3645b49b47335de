''' <summary>
''' Watersheds, flow trace, point watershed, streams and watershed from elevation, the
''' raster calculator, no-data replacement, focal and point statistics. The 3 x 3 D8 network (10 m
''' cells, top-left corner 500000, 4000000) is the one of StreamTests: 2 4 8 / 1 4 16 / 1 1 1.
''' </summary>
Public Class WatershedAndCalculatorTests
    ''' <summary>
    ''' D8 codes where 1 is east, 2 south-east, 4 south, 8 south-west and 16 west. The top row and
    ''' the side cells run into the centre, the centre runs south, and the bottom row runs east. The
    ''' south-east cell then flows east off the grid, so it is the only outlet.
    ''' </summary>
    Private Shared ReadOnly DirCodes As Double() = {2, 4, 8, 1, 4, 16, 1, 1, 1}
    ''' <summary>1 to 8 with the south-east cell without data.</summary>
    Private Shared ReadOnly RampValues As Double() = {1, 2, 3, 4, 5, 6, 7, 8, -9999}

    ''' <summary>
    ''' Rounds to four decimals so that irrational results such as sqrt(5) - 4 can be compared with
    ''' literals like -1.7639.
    ''' </summary>
    Private Shared Function Rounded(ByVal values As Double()) As Double()
        Return values.Select(Function(v) Math.Round(v, 4)).ToArray()
    End Function

    <Fact>
    Public Sub WatershedGivesEachCellTheBasinOfItsOutlet()
        Dim d As String = TestData.NewFolder()
        ' The south-west cell now flows west off the grid: a second outlet, first in row order.
        Dim dirs As String = Grid(d, "dir.tif", {2, 4, 8, 1, 4, 16, 16, 1, 1})
        Dim sOut As String = Path.Combine(d, "basins.tif")
        Dim empty As String = TestData.MakeLayer(Path.Combine(d, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {})
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing direction raster gives 1000098. A missing outlet layer, an empty outlet layer
        ' or an output path equal to the input each give 1.
        Assert.Equal(1000098, p.Watershed(Path.Combine(d, "none.tif"), sOut))
        Assert.Equal(1, p.Watershed(dirs, sOut, Path.Combine(d, "none.shp")))
        Assert.Equal(1, p.Watershed(dirs, sOut, empty))
        Assert.Equal(1, p.Watershed(dirs, dirs))
        Refused(p.Watershed(dirs, sOut), sOut)

        Dim r As New RasterFile(dirs)
        ' With no outlet layer the outlets come from the grid itself, and basins are numbered in
        ' row order. The south-west cell (index 6) is basin 1. Every other cell reaches the
        ' south-east cell (index 8), which is basin 2, through the centre, the south cell or the
        ' bottom row.
        FlowLookup.CreateWatershed(r, sOut, Nothing).Close()
        r.Close()
        Assert.Equal(New Double() {2, 2, 2, 2, 2, 2, 1, 2, 2}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub WatershedOutletsTakeTheFieldValueOrTheirPlace()
        Dim d As String = TestData.NewFolder()
        Dim r As New RasterFile(Grid(d, "dir.tif", DirCodes))
        ' The two points sit at the centres of the centre cell (index 4) and the south-east cell
        ' (index 8), carrying BASIN 5 and 9.
        Dim two As String = TestData.MakeLayer(Path.Combine(d, "two.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
                                               {"POINT (500015 3999985)", "POINT (500025 3999975)"}, {"BASIN"}, {New Double() {5}, New Double() {9}})
        ' The point 2 m off the centre cell's centre still falls inside that 10 m square, so it
        ' becomes the centre cell's outlet.
        Dim one As String = TestData.MakeLayer(Path.Combine(d, "one.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {"POINT (500012 3999988)"})
        ' There are three runs: the outlets valued by the BASIN field, the same outlets with no
        ' field, and the single off-centre point.
        For Each c As Object() In {New Object() {two, "BASIN", "f.tif"}, New Object() {two, "", "n.tif"}, New Object() {one, "", "one.tif"}}
            Dim outlets As OgrLayerInfo = OgrLayerInfo.Open(CStr(c(0)), CStr(c(1)), False)
            FlowLookup.CreateWatershed(r, Path.Combine(d, CStr(c(2))), outlets).Close()
            outlets.DataSource.Dispose()
        Next
        r.Close()
        ' Each cell takes the first outlet met downstream. The top two rows pass the centre before
        ' going on to the south-east cell, so they get 5, not 9. The bottom row reaches only the
        ' south-east outlet.
        Assert.Equal(New Double() {5, 5, 5, 5, 5, 5, 9, 9, 9}, TestData.ReadRaster(Path.Combine(d, "f.tif")))
        ' With an empty field name each outlet is numbered by its one-based feature position: the
        ' centre point is 1 and the south-east point is 2.
        Assert.Equal(New Double() {1, 1, 1, 1, 1, 1, 2, 2, 2}, TestData.ReadRaster(Path.Combine(d, "n.tif")))
        ' Cells draining past no outlet stay 0, no data.
        Assert.Equal(New Double() {1, 1, 1, 1, 1, 1, 0, 0, 0}, TestData.ReadRaster(Path.Combine(d, "one.tif")))
    End Sub

    <Fact>
    Public Sub FlowTraceMarksTheDownstreamPath()
        Dim d As String = TestData.NewFolder()
        Dim dirs As String = Grid(d, "dir.tif", DirCodes)
        Dim sOut As String = Path.Combine(d, "trace.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.FlowTrace(Path.Combine(d, "none.tif"), sOut, 500005, 3999995))
        Assert.Equal(1, p.FlowTrace(dirs, dirs, 500005, 3999995))
        Refused(p.FlowTrace(dirs, sOut, 500005, 3999995), sOut)

        Dim r As New RasterFile(dirs)
        ' The trace starts at the centre of the top-left cell and follows code 2 to the centre, 4
        ' to the south cell, 1 to the south-east cell and then off the grid. That marks indices 0,
        ' 4, 7 and 8.
        FlowLookup.TraceFlow(r, sOut, 500005, 3999995).Close()
        ' A start point west of the grid makes TraceFlow return Nothing instead of a raster.
        Assert.Null(FlowLookup.TraceFlow(r, Path.Combine(d, "off.tif"), 400000, 3999995))
        r.Close()
        Assert.Equal(New Double() {1, 0, 0, 0, 1, 0, 0, 1, 1}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub PointWatershedMarksEveryCellDrainingToThePoint()
        Dim d As String = TestData.NewFolder()
        Dim dirs As String = Grid(d, "dir.tif", DirCodes)
        Dim sOut As String = Path.Combine(d, "ws.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.PointWatershed(Path.Combine(d, "none.tif"), sOut, 500015, 3999975))
        Assert.Equal(1, p.PointWatershed(dirs, dirs, 500015, 3999975))
        Refused(p.PointWatershed(dirs, sOut, 500015, 3999975), sOut)

        Dim r As New RasterFile(dirs)
        ' The point is the centre of the south cell (index 7). The top two rows reach it through
        ' the centre, and the south-west cell reaches it directly. The south-east cell lies
        ' downstream of it and stays 0.
        FlowLookup.CreatePointWatershed(r, sOut, 500015, 3999975).Close()
        r.Close()
        Assert.Equal(New Double() {1, 1, 1, 1, 1, 1, 1, 1, 0}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub StreamsAndWatershedFromElevation()
        Dim d As String = TestData.NewFolder()
        ' Steepest descent: the top row and the west cell to the centre (4 upstream), the south-west
        ' cell to the south one (1), centre, east and south cells to the south-east pit (8).
        Dim elev As String = Grid(d, "dem.tif", {10, 9, 10, 9, 6, 9, 8, 5, 2})
        Dim sOut As String = Path.Combine(d, "streams.shp"), sNodes As String = Path.Combine(d, "nodes.shp")
        Dim sWs As String = Path.Combine(d, "ws.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        ' Only a missing DEM is checked here, and the nodes and watershed outputs are left out of
        ' this call.
        Assert.Equal(1000098, p.StreamsAndWatershed(Path.Combine(d, "none.tif"), sOut, "Area", 100))
        ' The optional watershed raster must not be created by this call either, as the next
        ' assertion checks.
        Refused(p.StreamsAndWatershed(elev, sOut, "Area", 100, sNodes, sWs), sOut)
        Assert.False(File.Exists(sWs))

        Dim r As New RasterFile(elev)
        ' 100 m² is one 10 m cell: centre (4), south (1) and south-east (8) are streams.
        Dim info As OgrLayerInfo = FlowLookup.CreateStreams(r, sOut, "Area", 100, sNodes, sWs)
        ' The layer and data source are disposed so the first shapefile is closed before the same
        ' DEM is run again and before the files are read.
        info.Layer.Dispose() : info.DataSource.Dispose()
        ' As a cell count, 4 leaves the centre and the south-east cell: one link.
        info = FlowLookup.CreateStreams(r, Path.Combine(d, "four.shp"), "Cells", 4, "", "")
        ' Thresholds are inclusive: the centre has exactly 4 upstream cells and stays a stream,
        ' while the south cell with 1 drops out.
        info.Layer.Dispose() : info.DataSource.Dispose() : r.Close()
        ' ReadLayer fills ids with the ID field of each feature it returns.
        Dim ids As List(Of Double) = Nothing
        ' Link 3 is the south-east cell alone: one point, so no line.
        Assert.Equal(New String() {"LINESTRING (500015 3999985,500025 3999975)", "LINESTRING (500015 3999975,500025 3999975)"},
                     TestData.ReadLayer(sOut, "ID", ids).ToArray())
        ' Only the two links that have a line are written, so IDs stop at 2 even though link 3
        ' appears in the watershed raster.
        Assert.Equal(New Double() {1, 2}, ids.ToArray())
        ' The nodes layer is expected to hold four points for these three links.
        Assert.Equal(4, TestData.ReadLayer(sNodes).Count)
        ' Each cell carries the link it drains into. The top row and the west cell feed the
        ' centre, link 1. The east cell drains straight to the south-east pit, link 3. The
        ' south-west and south cells are link 2.
        Assert.Equal(New Double() {1, 1, 1, 1, 1, 3, 2, 2, 3}, TestData.ReadRaster(sWs))
        ' At 4 cells only the centre-to-south-east line is left, and no nodes or watershed output
        ' are asked for.
        Assert.Equal(New String() {"LINESTRING (500015 3999985,500025 3999975)"}, TestData.ReadLayer(Path.Combine(d, "four.shp")).ToArray())
    End Sub

    <Fact>
    Public Sub RasterCalculatorEvaluatesTheExpressionPerCell()
        Dim d As String = TestData.NewFolder()
        ' The fourth argument makes both grids 2 x 2, and A's last cell holds the no-data value.
        Dim a As String = Grid(d, "a.tif", {1, 2, 3, -9999}, 2), b As String = Grid(d, "b.tif", {4, 5, 6, 7}, 2)
        Dim sOut As String = Path.Combine(d, "calc.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing first raster gives 1000098, and naming B as the output gives 1.
        Assert.Equal(1000098, p.RasterCalculator(Path.Combine(d, "none.tif"), b, "", "", sOut, "A + B"))
        Assert.Equal(1, p.RasterCalculator(a, b, "", "", b, "A + B"))
        Refused(p.RasterCalculator(a, b, "", "", sOut, "A + B"), sOut)

        Dim ra As New RasterFile(a), rb As New RasterFile(b)
        ' ^ binds before / and / before -. The first cell is (1 + 4) * 2 - 4 / 4 = 9. The second
        ' is 14 - 5 / 4 = 12.75, and the third is 18 - 6 / 4 = 16.5.
        RasterCalculatorFactory.Calculate(sOut, ra, rb, Nothing, Nothing, "(A + B) * 2 - B / 2 ^ 2").Close()
        ra.Close() : rb.Close()
        ' A's no-data cell gives no data.
        Assert.Equal(New Double() {9, 12.75, 16.5, -9999}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub CalculatorGrammarNoDataAndRefusedExpressions()
        Dim d As String = TestData.NewFolder()
        Dim ra As New RasterFile(Grid(d, "a.tif", {1, 2, 3, -9999}, 2)), rb As New RasterFile(Grid(d, "b.tif", {4, 5, 6, 7}, 2))
        ' A nine-cell grid is used only as C, to pit a grid of another size against the 2 x 2 A
        ' and B.
        Dim big As New RasterFile(Grid(d, "c.tif", RampValues))
        Dim k As Integer = 0
        Dim calc As Func(Of String, RasterFile, Double()) =
            Function(expr, c)
                ' k gives each evaluation its own output file, o1.tif, o2.tif and so on, so runs
                ' never write over each other.
                k += 1
                Dim sOut As String = Path.Combine(d, "o" & k & ".tif")
                Dim res As RasterFile = RasterCalculatorFactory.Calculate(sOut, ra, rb, c, Nothing, expr)
                ' Calculate returns Nothing for an expression it refuses, and the lambda passes
                ' that on for Assert.Null.
                If res Is Nothing Then Return Nothing
                res.Close()
                Return Rounded(TestData.ReadRaster(sOut))
            End Function
        ' Unary minus below ^, comparisons give 1 or 0, functions.
        Assert.Equal(New Double() {-1, -1.7639, -6.5505, -9999}, calc("-A ^ 2 + sqrt(B) * (A >= 2)", Nothing))
        ' Only the rasters named decide no data; a division by zero gives no data.
        Assert.Equal(New Double() {0, 1, 1, 1}, calc("log10(b * 25) <> 2", Nothing))
        ' For the log10 case above, b in lower case is accepted: log10(4 * 25) = 2 gives 0, and
        ' 125, 150 and 175 give 1, even in A's no-data cell. Here cell 0 divides 4 by 0 and gets
        ' no data, cells 1 and 2 are 5 / 1 and 6 / 2, and cell 3 has no data in A.
        Assert.Equal(New Double() {-9999, 5, 3, -9999}, calc("B / (A - 1)", Nothing))
        ' An expression that ends after an operator is refused.
        Assert.Null(calc("A +", Nothing))
        ' An unknown function name is refused.
        Assert.Null(calc("foo(A)", Nothing))
        ' Naming C while no third raster is given is refused.
        Assert.Null(calc("C * 2", Nothing))
        ' Giving a nine-cell C next to four-cell A and B is refused, even though the expression
        ' never names C.
        Assert.Null(calc("A + B", big))
        ra.Close() : rb.Close() : big.Close()
    End Sub

    <Fact>
    Public Sub ReplaceNoDataTakesTheValueOrTheReplacementCells()
        Dim d As String = TestData.NewFolder()
        ' Both grids are 2 x 2. A lacks data in cells 1 and 3, and the replacement lacks data only
        ' in cell 3.
        Dim a As String = Grid(d, "a.tif", {1, -9999, 3, -9999}, 2), repl As String = Grid(d, "r.tif", {9, 8, 7, -9999}, 2)
        Dim sOut As String = Path.Combine(d, "out.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing input raster and a missing replacement raster both give 1000098. Naming the
        ' replacement raster as the output gives 1.
        Assert.Equal(1000098, p.ReplaceNoData(Path.Combine(d, "none.tif"), sOut, 0))
        Assert.Equal(1, p.ReplaceNoData(a, repl, 0))
        Assert.Equal(1000098, p.ReplaceNoData(a, sOut, 0, Path.Combine(d, "none.tif")))
        Refused(p.ReplaceNoData(a, sOut, 0, repl), sOut)

        Dim ra As New RasterFile(a), rr As New RasterFile(repl)
        ' Only no-data cells change: cells 1 and 3 become 0, and 1 and 3 stay as they are.
        RasterCalculatorFactory.ReplaceNoData(ra, sOut, 0).Close()
        ' The replacement's own no-data cell leaves the cell without data.
        RasterCalculatorFactory.ReplaceNoData(ra, Path.Combine(d, "byRaster.tif"), rr).Close()
        ra.Close() : rr.Close()
        Assert.Equal(New Double() {1, 0, 3, 0}, TestData.ReadRaster(sOut))
        ' Cells with data keep their own value, so cell 0 stays 1 and not 9. Cell 1 takes 8 from
        ' the replacement.
        Assert.Equal(New Double() {1, 8, 3, -9999}, TestData.ReadRaster(Path.Combine(d, "byRaster.tif")))
    End Sub

    <Fact>
    Public Sub FocalStatisticsMeanOverTheSquare()
        Dim d As String = TestData.NewFolder()
        Dim ramp As String = Grid(d, "ramp.tif", RampValues)
        Dim sOut As String = Path.Combine(d, "mean.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.FocalStatistics(Path.Combine(d, "none.tif"), sOut, "Mean", "Square", 3))
        ' Naming the input as the output gives 1.
        Assert.Equal(1, p.FocalStatistics(ramp, ramp, "Mean", "Square", 3))
        Refused(p.FocalStatistics(ramp, sOut, "Mean", "Square", 3), sOut)

        Dim r As New RasterFile(ramp)
        ' Square 3 mean: the top-left corner averages 1, 2, 4, 5 to 3. The centre averages 1..8 to
        ' 36 / 8 = 4.5. The east cell averages 2, 3, 5, 6, 8 to 24 / 5 = 4.8.
        RasterOperations.FocalStatistics(r, sOut, "Mean", "Square", 3).Close()
        r.Close()
        ' Edges take the cells inside the grid; the no-data cell is skipped and stays no data.
        Assert.Equal(New Double() {3, 3.5, 4, 4.5, 4.5, 4.8, 6, 6, -9999}, Rounded(TestData.ReadRaster(sOut)))
    End Sub

    <Fact>
    Public Sub FocalStatisticsByNameAndShape()
        Dim d As String = TestData.NewFolder()
        Dim r As New RasterFile(Grid(d, "ramp.tif", RampValues))
        Dim at As Func(Of String, String, Integer, Double()) =
            Function(stat, shape, size)
                ' The file name is built from the statistic, shape and size, so every combination
                ' writes its own raster.
                Dim sOut As String = Path.Combine(d, stat & shape & size & ".tif")
                Dim res As RasterFile = RasterOperations.FocalStatistics(r, sOut, stat, shape, size)
                If res Is Nothing Then Return Nothing
                res.Close()
                Return Rounded(TestData.ReadRaster(sOut))
            End Function
        ' The circle of 3 cells is the centre and its four side neighbours.
        Assert.Equal(New Double() {4, 5, 6, 7, 8, 6, 8, 8, -9999}, at("Maximum", "Circle", 3))
        ' The circle around the centre holds 2, 4, 5, 6 and 8, giving 25.
        Assert.Equal(25, at("Sum", "Circle", 3)(4))
        ' This is the population deviation of 1..8. The squared deviations sum to 42, 42 / 8 =
        ' 5.25, and its square root is 2.2913; dividing by 7 would give 2.4495.
        Assert.Equal(2.2913, at("Std", "Square", 3)(4))
        ' The top-left window holds 1, 2, 4, 5, so the range is 5 - 1 = 4.
        Assert.Equal(4, at("Range", "Square", 3)(0))
        ' A window of size 1 is the cell alone, so the output copies the input, including its
        ' no-data cell.
        Assert.Equal(New Double() {1, 2, 3, 4, 5, 6, 7, 8, -9999}, at("Minimum", "Square", 1))
        ' An unknown statistic name and a zero window size both make FocalStatistics return
        ' Nothing.
        Assert.Null(at("Median", "Square", 3))
        Assert.Null(at("Mean", "Square", 0))
        r.Close()
    End Sub

    <Fact>
    Public Sub PointStatisticsWritesTheWindowStatisticsOfEachPoint()
        Dim d As String = TestData.NewFolder()
        Dim ramp As String = Grid(d, "ramp.tif", RampValues)
        ' The points sit at the centre of the middle cell, at the centre of the top-left cell, and
        ' far east of the grid. Each carries an H value.
        Dim pts As String = TestData.MakeLayer(Path.Combine(d, "pts.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
                                               {"POINT (500015 3999985)", "POINT (500005 3999995)", "POINT (600000 3999995)"},
                                               {"H"}, {New Double() {10}, New Double() {20}, New Double() {30}})
        Dim empty As String = TestData.MakeLayer(Path.Combine(d, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {})
        Dim sOut As String = Path.Combine(d, "stats.shp")
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing or empty point layer gives 1, while a missing raster gives 1000098. Naming the
        ' point layer as the output also gives 1.
        Assert.Equal(1, p.PointStatistics(Path.Combine(d, "none.shp"), sOut, ramp, "Square", 3, "P_"))
        Assert.Equal(1, p.PointStatistics(empty, sOut, ramp, "Square", 3, "P_"))
        Assert.Equal(1000098, p.PointStatistics(pts, sOut, Path.Combine(d, "none.tif"), "Square", 3, "P_"))
        Assert.Equal(1, p.PointStatistics(pts, pts, ramp, "Square", 3, "P_"))
        Refused(p.PointStatistics(pts, sOut, ramp, "Square", 3, "P_"), sOut)

        Dim layerIn As OgrLayerInfo = OgrLayerInfo.Open(pts, String.Empty, False)
        Dim r As New RasterFile(ramp)
        Dim info As OgrLayerInfo = RasterOperations.PointStatistics(layerIn, r, sOut, "Square", 3, "P_")
        info.Layer.Dispose() : info.DataSource.Dispose() : layerIn.DataSource.Dispose() : r.Close()
        Dim v As List(Of Double) = Nothing
        ' The input's H field is copied to the output in feature order.
        TestData.ReadLayer(sOut, "H", v) : Assert.Equal(New Double() {10, 20, 30}, v.ToArray())
        ' The middle point's 3 x 3 window has eight cells with data, and the corner point's window
        ' has 1, 2, 4, 5. The point off the grid gets 0 for every statistic.
        TestData.ReadLayer(sOut, "P_COUNT", v) : Assert.Equal(New Double() {8, 4, 0}, v.ToArray())
        TestData.ReadLayer(sOut, "P_MIN", v) : Assert.Equal(New Double() {1, 1, 0}, v.ToArray())
        TestData.ReadLayer(sOut, "P_MAX", v) : Assert.Equal(New Double() {8, 5, 0}, v.ToArray())
        TestData.ReadLayer(sOut, "P_MEAN", v) : Assert.Equal(New Double() {4.5, 3, 0}, v.ToArray())
        ' The deviation is the population one: for 1, 2, 4, 5 the mean is 3, the squared
        ' deviations sum to 10, and 10 / 4 = 2.5 has the square root 1.5811.
        TestData.ReadLayer(sOut, "P_STD", v) : Assert.Equal(New Double() {2.2913, 1.5811, 0}, Rounded(v.ToArray()))
    End Sub
End Class
