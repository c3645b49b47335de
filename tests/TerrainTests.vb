''' <summary>
''' Reclassify, extract values, raster to polygons, aggregate, slope, aspect, hillshade.
''' Each job's public call for its input errors and its licence refusal, then the engine it calls
''' after the gate on small rasters, checked against values worked out by hand.
''' </summary>
Public Class TerrainTests
    ''' <summary>
    ''' A single job runner. In this class its public calls are only expected to refuse, so every
    ''' computed result comes from calling RasterOperations or RasterAggregator directly.
    ''' </summary>
    Private ReadOnly _run As New PelmeVik.PrivoViaRun()

    ''' <summary>A 4 x 4 plane of 10 m cells rising dx per cell eastwards and dy per cell northwards.</summary>
    Private Shared Function Plane(ByVal sPath As String, ByVal dx As Double, ByVal dy As Double, Optional ByVal epsg As Integer = TestData.Utm33) As String
        Dim v(15) As Double
        For i As Integer = 0 To 15
            ' Row i \ 4 counts down from the top, so 3 - i \ 4 counts rows up from the south edge
            ' and the value rises northwards. For dx 3 and dy 4, interior cell 5 (column 1, row 1)
            ' holds 100 + 3 + 2 * 4 = 111.
            v(i) = 100 + (i Mod 4) * dx + (3 - i \ 4) * dy
        Next
        ' Uses MakeRaster's defaults: 10 m cells, the top-left corner at (X0, Y0) and no-data
        ' -9999.
        Return TestData.MakeRaster(sPath, 4, 4, v, epsg:=epsg)
    End Function

    ''' <summary>The input, output-exists and licence checks every raster-to-raster job of the file shares.</summary>
    Private Shared Sub CheckRefusals(ByVal dir As String, ByVal job As Func(Of String, String, Integer))
        ' A known good input that later tests in this folder reuse as in.tif.
        Dim sIn As String = Plane(IO.Path.Combine(dir, "in.tif"), 1, 0)
        Dim sOut As String = IO.Path.Combine(dir, "out.tif")
        ' A missing input returns 1000098 rather than the plain 1 of the other refusals.
        Assert.Equal(1000098, job(IO.Path.Combine(dir, "missing.tif"), sOut))
        ' The output does not exist yet, so the helper creates it for its first call and deletes
        ' it before the licence call.
        OutputThenLicenceRefused(job, sIn, sOut)
    End Sub

    <Fact>
    Public Sub ReclassifyRaster_RefusedThenRangesGiveNewValues()
        Dim dir As String = TestData.NewFolder()
        Dim sFile As String = IO.Path.Combine(dir, "reclass.txt")
        ' The lines are a comment line starting with #, a span 1 to 2 mapped to 10, and the single
        ' value 3, with a colon between, mapped to 30.
        IO.File.WriteAllText(sFile, "# low high new" & vbLf & "1 2 10" & vbLf & "3 : 30" & vbLf)
        CheckRefusals(dir, Function(a, b) _run.ReclassifyRaster(a, b, sFile, True))
        ' A reclass file that is missing or can't be read stops the job.
        IO.File.WriteAllText(IO.Path.Combine(dir, "bad.txt"), "1 2 3 4" & vbLf)
        ' Input and output are valid here, since OutputThenLicenceRefused deleted out.tif. So a
        ' return of 1 without the licence message shows the four-number line is rejected before
        ' the licence is checked.
        StopsBeforeLicence(Function() _run.ReclassifyRaster(IO.Path.Combine(dir, "in.tif"), IO.Path.Combine(dir, "out.tif"), IO.Path.Combine(dir, "bad.txt"), True))

        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "r.tif"), 3, 2, New Double() {1, 2, 3, 4, 5, -9999})
        ' Built from the input's 10 m cell size, which the next assertion shows becomes BaseValue
        ' before any file is read.
        Dim bins As New IntervalCollection(New RasterFile(sIn).Bands(0).dXCellSize)
        Assert.Equal(10.0, bins.BaseValue)
        Assert.True(bins.ReadReclassFile(sFile))
        ' With True, cells that no range matches (4 and 5) become no-data, and the existing
        ' no-data cell stays no-data.
        RasterOperations.ReclassRasterByRanges(New RasterFile(sIn), IO.Path.Combine(dir, "a.tif"), bins, True).Close()
        Assert.Equal(New Double() {10, 10, 30, -9999, -9999, -9999}, TestData.ReadRaster(IO.Path.Combine(dir, "a.tif")))
        ' With False, unmatched cells keep their value, so 4 and 5 pass through unchanged.
        RasterOperations.ReclassRasterByRanges(New RasterFile(sIn), IO.Path.Combine(dir, "b.tif"), bins, False).Close()
        Assert.Equal(New Double() {10, 10, 30, 4, 5, -9999}, TestData.ReadRaster(IO.Path.Combine(dir, "b.tif")))
    End Sub

    <Fact>
    Public Sub ReclassFile_SingleValuesWinOverSpansAndBadLinesFail()
        Dim dir As String = TestData.NewFolder()
        Dim sFile As String = IO.Path.Combine(dir, "reclass.txt")
        ' A span 0 to 10 mapped to 1, a blank line that is skipped, the single value 5 mapped to
        ' 50, and a span 10 to 20 mapped to 2. Commas, semicolons and spaces all separate fields.
        IO.File.WriteAllText(sFile, "0, 10, 1" & vbLf & vbLf & "5; 50" & vbLf & "10 20 2" & vbLf)
        Dim bins As New IntervalCollection(1)
        Assert.True(bins.ReadReclassFile(sFile))
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "r.tif"), 4, 1, New Double() {5, 7, 10, 25})
        ' Cell value 5 lies in the span 0 to 10 yet becomes 50, so the single value takes
        ' precedence. Value 7 gets 1, and 25, in no range, keeps its value because the last
        ' argument is False.
        RasterOperations.ReclassRasterByRanges(New RasterFile(sIn), IO.Path.Combine(dir, "o.tif"), bins, False).Close()
        ' 10 lies in both spans: the one with the lower low end takes it.
        Assert.Equal(New Double() {50, 1, 1, 25}, TestData.ReadRaster(IO.Path.Combine(dir, "o.tif")))

        IO.File.WriteAllText(sFile, "1 2 3 4" & vbLf)
        ' A line of four numbers makes the whole read return False, as does a file that does not
        ' exist.
        Assert.False(New IntervalCollection(1).ReadReclassFile(sFile))
        Assert.False(New IntervalCollection(1).ReadReclassFile(IO.Path.Combine(dir, "none.txt")))
        ' An IntervalCollection with no ranges read makes the engine return Nothing instead of a
        ' raster.
        Assert.Null(RasterOperations.ReclassRasterByRanges(New RasterFile(sIn), IO.Path.Combine(dir, "e.tif"), New IntervalCollection(1), False))
    End Sub

    <Fact>
    Public Sub ExtractRasterValues_RefusedThenCellValuesWrittenToField()
        Dim dir As String = TestData.NewFolder()
        ' A 3 x 2 grid of 10 m cells from (500000, 4000000), so a point's column is the floor of
        ' (x - 500000) / 10 and its row is the floor of (4000000 - y) / 10.
        Dim sRaster As String = TestData.MakeRaster(IO.Path.Combine(dir, "r.tif"), 3, 2, New Double() {1, 2, 3, 4, 5, -9999})
        ' Every feature starts with 7 in Old, so the later overwrite can be seen.
        Dim sPts As String = TestData.MakeLayer(IO.Path.Combine(dir, "p.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
            New String() {"POINT (500005 3999995)", "POINT (500015 3999985)", "POINT (500025 3999985)", "POINT (499990 3999995)"},
            New String() {"Old"}, New Double()() {New Double() {7}, New Double() {7}, New Double() {7}, New Double() {7}})
        Dim sEmpty As String = TestData.MakeLayer(IO.Path.Combine(dir, "e.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {})
        ' A missing layer, a layer without features and a valid layer all return 1. The last of
        ' these is the licence refusal.
        Assert.Equal(1, _run.ExtractRasterValues(IO.Path.Combine(dir, "none.shp"), sRaster, "Cell"))
        Assert.Equal(1, _run.ExtractRasterValues(sEmpty, sRaster, "Cell"))
        Assert.Equal(1, _run.ExtractRasterValues(sPts, sRaster, "Cell"))
        ' The lookup gives -1 because the refused run added no Cell field to the file.
        Assert.Equal(-1, OgrLayerInfo.Open(sPts, "", False).Layer.GetLayerDefn().GetFieldIndex("Cell"))

        ' Opened with True, unlike the read-only opens with False, because the engine adds the
        ' Cell field and writes to every feature.
        Dim layer As OgrLayerInfo = OgrLayerInfo.OpenFeatureClass(sPts, String.Empty, True)
        Assert.True(RasterOperations.ExtractRasterCellValue(layer, New RasterFile(sRaster), "Cell"))
        ' Layer and data source are disposed before ReadLayer opens the file again, so the written
        ' values are read back from disk.
        layer.Layer.Dispose()
        layer.DataSource.Dispose()
        Dim values As List(Of Double) = Nothing
        TestData.ReadLayer(sPts, "Cell", values)
        ' Cells (0,0), (1,1), the no-data cell (1,2), and a point west of the raster.
        Assert.Equal(New Double() {1, 5, -9999, -9999}, values.ToArray())
        ' An existing field is written over.
        layer = OgrLayerInfo.OpenFeatureClass(sPts, String.Empty, True)
        ' The west point, outside the raster, also gets -9999 rather than keeping its old 7.
        Assert.True(RasterOperations.ExtractRasterCellValue(layer, New RasterFile(sRaster), "Old"))
        layer.DataSource.Dispose()
        TestData.ReadLayer(sPts, "Old", values)
        Assert.Equal(New Double() {1, 5, -9999, -9999}, values.ToArray())
    End Sub

    <Fact>
    Public Sub RasterToPolygons_RefusedThenOnePolygonPerConnectedValue()
        Dim dir As String = TestData.NewFolder()
        ' The rows are 1.5 1.5 2 above 1.5 2 no-data, so the two cells of 2 meet only diagonally.
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "r.tif"), 3, 2, New Double() {1.5, 1.5, 2, 1.5, 2, -9999})
        Dim sOut As String = IO.Path.Combine(dir, "poly.shp")
        Assert.Equal(1000098, _run.RasterToPolygons(IO.Path.Combine(dir, "none.tif"), sOut))
        ' An output path equal to the input is refused with 1.
        Assert.Equal(1, _run.RasterToPolygons(sIn, sIn))
        ' With valid input and a new output path this 1 is the licence refusal, and no shapefile
        ' is left behind.
        Assert.Equal(1, _run.RasterToPolygons(sIn, sOut))
        Assert.False(IO.File.Exists(sOut))

        ' The engine returns the open layer, and both it and its data source are disposed so
        ' ReadLayer can open the file.
        Dim info As OgrLayerInfo = RasterOperations.RasterToPolygons(New RasterFile(sIn), sOut)
        info.Layer.Dispose()
        info.DataSource.Dispose()
        Dim values As List(Of Double) = Nothing
        Dim wkts As List(Of String) = TestData.ReadLayer(sOut, "Value", values)
        ' 1.5 on three cells (an L), 2 on two cells touching only at a corner: two polygons; no-data none.
        Dim areas As New List(Of String)
        For i As Integer = 0 To wkts.Count - 1
            ' Each polygon becomes value:area, and sorting the strings makes the check independent
            ' of feature order. Each 10 m cell is 100 m2.
            areas.Add(values(i) & ":" & OSGeo.OGR.Geometry.CreateFromWkt(wkts(i)).Area())
        Next
        areas.Sort()
        ' The two separate polygons of value 2 show that cells join only across shared edges, not
        ' at corners.
        Assert.Equal(New String() {"1.5:300", "2:100", "2:100"}, areas.ToArray())
    End Sub

    <Fact>
    Public Sub RasterToPolygons_IntegerRasterGivesIntegerValues()
        Dim dir As String = TestData.NewFolder()
        ' Cells are 1 unit wide with the top-left corner at (0, 2), so each cell's area is 1.
        Dim gt As Double() = {0, 1, 0, 2, 0, -1}
        ' A 2 x 2 Int32 raster with no-data 0, holding three cells of 3 and one no-data cell.
        Dim r As RasterFile = RasterFile.Create(IO.Path.Combine(dir, "i.tif"), 2, 2, gt, "", New Double() {3, 3, 3, 0}, 0, OSGeo.GDAL.DataType.GDT_Int32)
        Dim info As OgrLayerInfo = RasterOperations.RasterToPolygons(r, IO.Path.Combine(dir, "i.shp"))
        ' Field 0 is the value field, typed OFTInteger because the raster holds integers.
        Assert.Equal(OSGeo.OGR.FieldType.OFTInteger, info.Layer.GetLayerDefn().GetFieldDefn(0).GetFieldType())
        info.DataSource.Dispose()
        Dim values As List(Of Double) = Nothing
        Dim wkts As List(Of String) = TestData.ReadLayer(IO.Path.Combine(dir, "i.shp"), "Value", values)
        ' Only the three cells of 3 make a feature, one polygon of area 3; the no-data cell makes
        ' none.
        Assert.Equal(New Double() {3}, values.ToArray())
        Assert.Equal(3.0, OSGeo.OGR.Geometry.CreateFromWkt(wkts(0)).Area())
    End Sub

    <Fact>
    Public Sub AggregateRaster_RefusedThenBlocksSummedWithExpandOrTruncate()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, Function(a, b) _run.AggregateRaster(a, b, 2))
        ' Unrecognised aggregation and extent names are refused with 1 on otherwise valid input.
        Assert.Equal(1, _run.AggregateRaster(IO.Path.Combine(dir, "in.tif"), IO.Path.Combine(dir, "o.tif"), 2, "Nonsense", "Nonsense"))

        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "r.tif"), 3, 3, New Double() {1, 2, 3, 4, 5, 6, 7, 8, 9})
        Dim w, h As Integer
        ' The 3 x 3 grid 1..9 is grouped in blocks of 2. With Expand, the partial right column and
        ' bottom row still form blocks, giving a 2 x 2 output; True ignores no-data.
        Dim outR As RasterFile = RasterAggregator.AggregateRaster(New RasterFile(sIn), IO.Path.Combine(dir, "s.tif"), 2,
                                                                  PelmeVik.RasterAggregation.Sum, PelmeVik.RasterExtentHandling.Expand, True)
        ' Output cells are 2 x 10 = 20 m, and the top-left corner stays at (500000, 4000000).
        Assert.Equal(New Double() {500000, 20, 0, 4000000, 0, -20}, outR.GeoTransform)
        outR.Close()
        ' The sums are 1+2+4+5 = 12, 3+6 = 9, 7+8 = 15, and 9 alone.
        Assert.Equal(New Double() {12, 9, 15, 9}, TestData.ReadRaster(IO.Path.Combine(dir, "s.tif"), w, h))
        Assert.Equal(2, w)
        ' Truncate drops the partial blocks, leaving one cell that holds 12.
        RasterAggregator.AggregateRaster(New RasterFile(sIn), IO.Path.Combine(dir, "t.tif"), 2,
                                         PelmeVik.RasterAggregation.Sum, PelmeVik.RasterExtentHandling.Truncate, True).Close()
        Assert.Equal(New Double() {12}, TestData.ReadRaster(IO.Path.Combine(dir, "t.tif")))
    End Sub

    <Fact>
    Public Sub AggregateRaster_StatisticsAndNoData()
        Dim dir As String = TestData.NewFolder()
        ' One 2 x 2 block of 1, 2, 6 and no-data; a second block of 4 only.
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "r.tif"), 3, 2, New Double() {1, 2, 4, 6, -9999, 4})
        Dim results As New List(Of Double)
        ' Each statistic writes a two-cell raster, appended in the order Minimum, Maximum, Mean,
        ' Median.
        For Each agg As PelmeVik.RasterAggregation In New PelmeVik.RasterAggregation() {PelmeVik.RasterAggregation.Minimum,
                PelmeVik.RasterAggregation.Maximum, PelmeVik.RasterAggregation.Mean, PelmeVik.RasterAggregation.Median}
            Dim sOut As String = IO.Path.Combine(dir, agg.ToString() & ".tif")
            RasterAggregator.AggregateRaster(New RasterFile(sIn), sOut, 2, agg, PelmeVik.RasterExtentHandling.Expand, True).Close()
            results.AddRange(TestData.ReadRaster(sOut))
        Next
        ' Block one, ignoring no-data, holds 1, 2 and 6: min 1, max 6, mean 9 / 3 = 3, median 2.
        ' Block two holds 4 and 4, so every statistic is 4.
        Assert.Equal(New Double() {1, 4, 6, 4, 3, 4, 2, 4}, results.ToArray())
        ' Not ignoring no-data: the block holding one is no-data.
        RasterAggregator.AggregateRaster(New RasterFile(sIn), IO.Path.Combine(dir, "n.tif"), 2,
                                         PelmeVik.RasterAggregation.Sum, PelmeVik.RasterExtentHandling.Expand, False).Close()
        ' Block two sums to 4 + 4 = 8.
        Assert.Equal(New Double() {-9999, 8}, TestData.ReadRaster(IO.Path.Combine(dir, "n.tif")))
        ' Factor 3 with Truncate on a grid only 2 rows high leaves no whole block, and the engine
        ' returns Nothing.
        Assert.Null(RasterAggregator.AggregateRaster(New RasterFile(sIn), IO.Path.Combine(dir, "z.tif"), 3,
                                                     PelmeVik.RasterAggregation.Sum, PelmeVik.RasterExtentHandling.Truncate, True))
    End Sub

    <Fact>
    Public Sub RasterSlope_RefusedThenDegreesOfAPlane()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, Function(a, b) _run.RasterSlope(a, b, True))
        ' A 2 x 2 raster in EPSG 4326 with 0.1-degree cells and its corner at (15, 45); the job
        ' refuses it with 1.
        Dim sGeo As String = TestData.MakeRaster(IO.Path.Combine(dir, "g.tif"), 2, 2, New Double() {1, 2, 3, 4}, 0.1, 15, 45, epsg:=4326)
        Assert.Equal(1, _run.RasterSlope(sGeo, IO.Path.Combine(dir, "g2.tif"), True))

        ' 3 m up per 10 m east, 4 m up per 10 m north: gradient 0.5.
        Dim sIn As String = Plane(IO.Path.Combine(dir, "p.tif"), 3, 4)
        RasterOperations.SlopeRasterToDisk(New RasterFile(sIn), IO.Path.Combine(dir, "d.tif"), True).Close()
        Dim outV As Double() = TestData.ReadRaster(IO.Path.Combine(dir, "d.tif"))
        ' Edge cells are worked out too; on a plane exactly, but at the four corners.
        For i As Integer = 0 To 15
            ' Indexes 0, 3, 12 and 15 are the corners of the 4 x 4 grid.
            If i = 0 OrElse i = 3 OrElse i = 12 OrElse i = 15 Then Continue For
            Assert.Equal(Math.Atan(0.5) * 180 / Math.PI, outV(i), 4)
        Next
    End Sub

    <Fact>
    Public Sub RasterSlope_PercentAndNoData()
        Dim dir As String = TestData.NewFolder()
        Dim sIn As String = Plane(IO.Path.Combine(dir, "p.tif"), 3, 4)
        ' False asks for percent, so gradient 0.5 gives 50 at interior cell 9 (row 2, column 1).
        RasterOperations.SlopeRasterToDisk(New RasterFile(sIn), IO.Path.Combine(dir, "pc.tif"), False).Close()
        Assert.Equal(50, TestData.ReadRaster(IO.Path.Combine(dir, "pc.tif"))(9), 3)
        ' The plane's values are read back so that cell 5, at row 1 and column 1, can be replaced
        ' with no-data.
        Dim v2 As Double() = TestData.ReadRaster(sIn)
        v2(5) = -9999
        Dim sHole As String = TestData.MakeRaster(IO.Path.Combine(dir, "h.tif"), 4, 4, v2)
        RasterOperations.SlopeRasterToDisk(New RasterFile(sHole), IO.Path.Combine(dir, "hs.tif"), True).Close()
        Dim outV As Double() = TestData.ReadRaster(IO.Path.Combine(dir, "hs.tif"))
        ' The no-data cell stays no-data; a cell away from it keeps the plane's slope.
        Assert.Equal(-9999, outV(5))
        ' Cell 11, at row 2 on the east edge, has no neighbour at cell 5.
        Assert.Equal(Math.Atan(0.5) * 180 / Math.PI, outV(11), 4)
    End Sub

    <Fact>
    Public Sub RasterAspect_RefusedThenDirectionTheSlopeFaces()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, Function(a, b) _run.RasterAspect(a, b))
        Dim aspects As New List(Of Double)
        ' Each pair is (dx, dy), and the count of results so far names each file.
        For Each d As Double() In New Double()() {New Double() {1, 0}, New Double() {0, 1}, New Double() {-1, 0}, New Double() {0, -1}, New Double() {-1, -1}}
            Dim sIn As String = Plane(IO.Path.Combine(dir, "p" & aspects.Count & ".tif"), d(0), d(1))
            Dim sOut As String = IO.Path.Combine(dir, "a" & aspects.Count & ".tif")
            RasterOperations.AspectRasterToDisk(New RasterFile(sIn), sOut).Close()
            ' Cell 5 is interior, and rounding to four places lets values such as 270 compare
            ' exactly.
            aspects.Add(Math.Round(TestData.ReadRaster(sOut)(5), 4))
        Next
        ' Rising east faces west; rising north faces south; ... rising to the south-west faces north-east.
        Assert.Equal(New Double() {270, 180, 90, 0, 45}, aspects.ToArray())
        ' Flat cells have no aspect.
        Dim sFlat As String = Plane(IO.Path.Combine(dir, "f.tif"), 0, 0)
        RasterOperations.AspectRasterToDisk(New RasterFile(sFlat), IO.Path.Combine(dir, "fa.tif")).Close()
        ' A plane with dx and dy both 0 gives no-data at cell 5 rather than an angle.
        Assert.Equal(-9999, TestData.ReadRaster(IO.Path.Combine(dir, "fa.tif"))(5))
    End Sub

    <Fact>
    Public Sub RasterHillshade_RefusedThenLightOnPlanes()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, Function(a, b) _run.RasterHillshade(a, b, 315, 45))
        ' A plane rising 45 degrees eastwards faces west: lit square on from the west at 45 degrees,
        ' grazed from the east; a flat plane takes 1 + 254 sin(altitude).
        Dim sSteep As String = Plane(IO.Path.Combine(dir, "s.tif"), 10, 0)
        Dim sFlat As String = Plane(IO.Path.Combine(dir, "f.tif"), 0, 0)
        Dim shades As New List(Of Double)
        For Each c As Object() In New Object()() {New Object() {sSteep, 270.0}, New Object() {sSteep, 90.0}, New Object() {sFlat, 0.0}}
            Dim sOut As String = IO.Path.Combine(dir, "h" & shades.Count & ".tif")
            RasterOperations.HillShadeRasterToDisk(New RasterFile(CStr(c(0))), sOut, CDbl(c(1)), 45).Close()
            shades.Add(TestData.ReadRaster(sOut)(5))
        Next
        ' Sun from 270 at 45 degrees strikes the west-facing 45 degree slope square on, giving the
        ' top value 255.
        Assert.Equal(255, shades(0))
        ' Sun from 90 at 45 degrees runs along the surface, giving the lowest value 1.
        Assert.Equal(1, shades(1))
        ' 1 + 254 * sin(45 degrees) = 1 + 179.6 = 180.6, hence the range 180 to 181.
        Assert.InRange(shades(2), 180, 181)
    End Sub
End Class
