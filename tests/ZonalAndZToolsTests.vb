''' <summary>
''' Zonal statistics and min/max points, Z offset and multiply, split polyline Z,
''' polyline Z characteristics, contour gaps.
''' </summary>
Public Class ZonalAndZToolsTests
    ''' <summary>
    ''' This is the 2.5D line string type, used for every line layer here whose vertices carry Z.
    ''' </summary>
    Private Const Line3D As OSGeo.OGR.wkbGeometryType = OSGeo.OGR.wkbGeometryType.wkbLineString25D

    ''' <summary>
    ''' A 4 x 4 raster of 1..16 (cell 6 no-data) and three zones: the two left columns, the lower
    ''' right 2 x 2 cells, and one off the raster.
    ''' </summary>
    Private Shared Function MakeZones(ByVal sDir As String, ByRef sRaster As String) As String
        ' Values 1..16 are laid out in row order, so index 5 is the cell valued 6 in row 1, column
        ' 1.
        Dim values As Double() = Enumerable.Range(1, 16).Select(Function(i) CDbl(i)).ToArray()
        values(5) = -9999
        sRaster = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 4, 4, values)
        Return MakeLayer(IO.Path.Combine(sDir, "zones.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                         {Box(0, -40, 20, 0), Box(20, -40, 40, -20), Box(100, 100, 110, 110)}, {"ID"}, {({1.0}), ({2.0}), ({3.0})})
    End Function

    <Fact>
    Public Sub ZonalStatistics()
        Dim sDir As String = NewFolder()
        Dim sRaster As String = Nothing
        Dim sZones As String = MakeZones(sDir, sRaster)
        Dim sOut As String = IO.Path.Combine(sDir, "stats.shp")
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, New String() {})
        Dim p As New PelmeVik.PrivoViaRun()
        ' Missing or empty zones give 1, and a missing raster gives 1000098. An output path naming
        ' an existing layer also gives 1.
        Assert.Equal(1, p.ZonalStatistics(IO.Path.Combine(sDir, "none.shp"), sOut, sRaster))
        Assert.Equal(1, p.ZonalStatistics(sEmpty, sOut, sRaster))
        Assert.Equal(1000098, p.ZonalStatistics(sZones, sOut, IO.Path.Combine(sDir, "none.tif")))
        Assert.Equal(1, p.ZonalStatistics(sZones, sEmpty, sRaster))
        Refused(p.ZonalStatistics(sZones, sOut, sRaster, "Z_"), sOut)

        Dim oRaster As New RasterFile(sRaster)
        ' The last argument prefixes each statistic field, giving Z_COUNT, Z_MEAN and so on.
        Dim oOut As OgrLayerInfo = RasterOperations.ZonalStatistics(OgrLayerInfo.Open(sZones, "", False), sOut, oRaster, "Z_")
        oRaster.Close()
        oOut.DataSource.Dispose()
        Dim ids As List(Of Double) = Nothing
        Dim counts As List(Of Double) = Nothing
        Dim means As List(Of Double) = Nothing
        Dim stds As List(Of Double) = Nothing
        Dim sums As List(Of Double) = Nothing
        Dim mins As List(Of Double) = Nothing
        Dim maxs As List(Of Double) = Nothing
        ' Zone geometries and their ID field come out in input order, including the zone off the
        ' raster.
        Assert.Equal({Box(0, -40, 20, 0), Box(20, -40, 40, -20), Box(100, 100, 110, 110)}, ReadLayer(sOut, "ID", ids))
        ReadLayer(sOut, "Z_COUNT", counts)
        ReadLayer(sOut, "Z_MEAN", means)
        ReadLayer(sOut, "Z_STD", stds)
        ReadLayer(sOut, "Z_SUM", sums)
        ReadLayer(sOut, "Z_MIN", mins)
        ReadLayer(sOut, "Z_MAX", maxs)
        Assert.Equal({1.0, 2.0, 3.0}, ids)
        ' Zone 1: 1, 2, 5, 9, 10, 13, 14 (6 is no-data); zone 2: 11, 12, 15, 16; zone 3: none.
        Assert.Equal({7.0, 4.0, 0.0}, counts)
        ' Zone 1 sums 1 + 2 + 5 + 9 + 10 + 13 + 14 = 54, and zone 2 sums 11 + 12 + 15 + 16 = 54.
        ' The zone off the raster gets 0 in every field.
        Assert.Equal({54.0, 54.0, 0.0}, sums)
        Assert.Equal({1.0, 11.0, 0.0}, mins)
        Assert.Equal({14.0, 16.0, 0.0}, maxs)
        ' The mean of zone 1 is 54 / 7, about 7.714.
        Assert.Equal(54 / 7, means(0), 9)
        Assert.Equal(13.5, means(1), 9)
        ' This is the population deviation, sqrt(mean of squares - mean²); the squares of zone 1
        ' sum to 576. For zone 2 the deviations ±1.5 and ±2.5 give 17 / 4 = 4.25.
        Assert.Equal(Math.Sqrt(576 / 7 - (54 / 7) ^ 2), stds(0), 9)
        Assert.Equal(Math.Sqrt(4.25), stds(1), 9)
    End Sub

    <Fact>
    Public Sub ZonalMinMaxPoints()
        Dim sDir As String = NewFolder()
        Dim sRaster As String = Nothing
        Dim sZones As String = MakeZones(sDir, sRaster)
        Dim sOut As String = IO.Path.Combine(sDir, "minmax.shp")
        Dim p As New PelmeVik.PrivoViaRun()
        ' Naming the zones layer as the output gives 1.
        Assert.Equal(1, p.ZonalMinMaxPoints(sZones, sZones, sRaster))
        Refused(p.ZonalMinMaxPoints(sZones, sOut, sRaster), sOut)

        Dim oRaster As New RasterFile(sRaster)
        ' An empty mode writes both the minimum and the maximum point of each zone.
        RasterOperations.ZonalMinMaxPoints(OgrLayerInfo.Open(sZones, "", False), sOut, oRaster, "").DataSource.Dispose()
        Dim sMax As String = IO.Path.Combine(sDir, "max.shp")
        ' The Max mode writes only each zone's maximum point.
        RasterOperations.ZonalMinMaxPoints(OgrLayerInfo.Open(sZones, "", False), sMax, oRaster, "Max").DataSource.Dispose()
        oRaster.Close()
        Dim zones As List(Of Double) = Nothing
        ' Points sit at cell centres with the cell value as Z. Zone 1 has its minimum 1 at the
        ' top-left cell and its maximum 14 at column 1, row 3. Zone 2 has 11 and 16. The zone off
        ' the raster adds no points.
        Assert.Equal({"POINT (500005 3999995 1)", "POINT (500015 3999965 14)", "POINT (500025 3999975 11)", "POINT (500035 3999965 16)"},
                     ReadLayer(sOut, "ZONE", zones))
        ' ZONE holds the zero-based feature position, so zones with ID 1 and 2 give 0 and 1.
        Assert.Equal({0.0, 0.0, 1.0, 1.0}, zones)
        Assert.Equal({"POINT (500015 3999965 14)", "POINT (500035 3999965 16)"}, ReadLayer(sMax))
    End Sub

    <Fact>
    Public Sub OffsetFeatureZs()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "lines.shp"), Line3D,
                                      {"LINESTRING Z (0 0 10,10 0 20)", "LINESTRING Z (0 5 -1,5 5 0,10 5 1)"}, {"ID"}, {({1.0}), ({2.0})})
        Dim sOut As String = IO.Path.Combine(sDir, "offset.shp")
        Dim sFlat As String = MakeLayer(IO.Path.Combine(sDir, "flat.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString, {"LINESTRING (0 0,1 1)"})
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), Line3D, New String() {})
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing layer, a layer without Z, an empty layer and an output naming an existing
        ' layer each give 1.
        Assert.Equal(1, p.OffsetFeatureZs(IO.Path.Combine(sDir, "none.shp"), sOut, -2.5))
        Assert.Equal(1, p.OffsetFeatureZs(sFlat, sOut, -2.5))
        Assert.Equal(1, p.OffsetFeatureZs(sEmpty, sOut, -2.5))
        Assert.Equal(1, p.OffsetFeatureZs(sIn, sFlat, -2.5))
        Refused(p.OffsetFeatureZs(sIn, sOut, -2.5), sOut)

        ' Every vertex Z gets -2.5 added: 10 becomes 7.5, -1 becomes -3.5 and 1 becomes -1.5.
        DensityRasterBuilder.OffsetFeatureZs(OgrLayerInfo.Open(sIn, "", False), sOut, -2.5).DataSource.Dispose()
        Dim ids As List(Of Double) = Nothing
        Assert.Equal({"LINESTRING (0 0 7.5,10 0 17.5)", "LINESTRING (0 5 -3.5,5 5 -2.5,10 5 -1.5)"}, ReadLayer(sOut, "ID", ids))
        ' The ID field is copied unchanged.
        Assert.Equal({1.0, 2.0}, ids)
    End Sub

    <Fact>
    Public Sub MultiplyFeatureZs()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "poly.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon25D,
                                      {"POLYGON Z ((0 0 1,0 10 2,10 10 3,0 0 1))"})
        Dim sOut As String = IO.Path.Combine(sDir, "times.shp")
        Dim p As New PelmeVik.PrivoViaRun()
        ' A polygon layer without Z gives 1.
        Assert.Equal(1, p.MultiplyFeatureZs(MakeLayer(IO.Path.Combine(sDir, "flat.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {"POLYGON ((0 0,0 1,1 1,0 0))"}), sOut, 2))
        Refused(p.MultiplyFeatureZs(sIn, sOut, 2), sOut)

        ' Each Z is doubled, the repeated closing vertex included: 1, 2, 3, 1 becomes 2, 4, 6, 2.
        DensityRasterBuilder.MultiplyFeatureZs(OgrLayerInfo.Open(sIn, "", False), sOut, 2).DataSource.Dispose()
        Assert.Equal({"POLYGON ((0 0 2,0 10 4,10 10 6,0 0 2))"}, ReadLayer(sOut))
    End Sub

    <Fact>
    Public Sub SplitPolylineZ()
        Dim sDir As String = NewFolder()
        ' Z 0, 10, 5, 5, 8, no Z, 12: a ridge at x 10, a valley at the end of the flat at x 30.
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "line.shp"), Line3D,
                                      {"LINESTRING Z (0 0 0,10 0 10,20 0 5,30 0 5,40 0 8,50 0 -1000000000,60 0 12)"}, {"ID"}, {({7.0})})
        Dim sOut As String = IO.Path.Combine(sDir, "split.shp")
        Dim sRidges As String = IO.Path.Combine(sDir, "ridges.shp")
        Dim sJson As String = MakeLayer(IO.Path.Combine(sDir, "line.geojson"), Line3D, {"LINESTRING Z (0 0 0,10 0 10)"})
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), Line3D, New String() {})
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing layer, a GeoJSON source, an empty layer and an output naming an existing layer
        ' each give 1.
        Assert.Equal(1, p.SplitPolylineZ(IO.Path.Combine(sDir, "none.shp"), sOut))
        ' Only the shapefile driver is taken as a polyline Z source.
        Assert.Equal(1, p.SplitPolylineZ(sJson, sOut))
        Assert.Equal(1, p.SplitPolylineZ(sEmpty, sOut))
        Assert.Equal(1, p.SplitPolylineZ(sIn, sEmpty))
        Refused(p.SplitPolylineZ(sIn, sOut, 2, 2, -1000000000, True, sRidges), sOut)
        ' The ridges layer must not be created by the call above either.
        Assert.False(IO.File.Exists(sRidges))

        ' Lines are split at the ridge vertex x 10 and at the valley vertex x 30. The no-data
        ' vertex at x 50 sits between 8 and 12, so it adds no split, and the input's ID 7 goes to
        ' every piece.
        DensityRasterBuilder.SplitPolylineZ(OgrLayerInfo.Open(sIn, "", False), sOut, 2, 2, -1000000000, True, sRidges).DataSource.Dispose()
        Dim ids, len2, len3, z0, z1, slopes As List(Of Double)
        Assert.Equal({"LINESTRING (0 0 0,10 0 10)", "LINESTRING (10 0 10,20 0 5,30 0 5)", "LINESTRING (30 0 5,40 0 8,50 0 -1000000000,60 0 12)"},
                     ReadLayer(sOut, "ID", ids))
        ReadLayer(sOut, "LENGTH2D", len2)
        ReadLayer(sOut, "LENGTH3D", len3)
        ReadLayer(sOut, "START_Z", z0)
        ReadLayer(sOut, "END_Z", z1)
        ReadLayer(sOut, "SLOPE", slopes)
        Assert.Equal({7.0, 7.0, 7.0}, ids)
        ' The 3D lengths then follow: sqrt(100 + 100) = 14.14, sqrt(100 + 25) + 10 = 21.18, and
        ' sqrt(100 + 9) + 10 + 10 = 30.44.
        Assert.Equal({10.0, 20.0, 30.0}, len2)
        ' The step into and out of the vertex without Z counts flat.
        Assert.Equal({14.14, 21.18, 30.44}, len3)
        ' The third piece starts at Z 5 and ends at Z 12, its last vertex; the no-data vertex
        ' inside it sets neither end.
        Assert.Equal({0.0, 10.0, 5.0}, z0)
        Assert.Equal({10.0, 5.0, 12.0}, z1)
        ' Each slope is (END_Z - START_Z) / LENGTH2D × 100: 10 / 10 = 100, -5 / 20 = -25 and 7 /
        ' 30 = 23.33.
        Assert.Equal({100.0, -25.0, 23.33}, slopes)
        ' One point is written at each split vertex, in line order.
        Assert.Equal({"POINT (10 0 10)", "POINT (30 0 5)"}, ReadLayer(sRidges))
        Dim oRidges As OgrLayerInfo = OgrLayerInfo.Open(sRidges, "TYPE", False)
        Assert.Equal("RIDGE", oRidges.Layer.GetNextFeature().GetFieldAsString("TYPE"))
        Assert.Equal("VALLEY", oRidges.Layer.GetNextFeature().GetFieldAsString("TYPE"))
        oRidges.DataSource.Dispose()
        ' In degrees, with one decimal.
        Dim sDeg As String = IO.Path.Combine(sDir, "degrees.shp")
        ' These are the same ratios in degrees: atan(1) = 45, atan(-0.25) ≈ -14.04 and atan(7 /
        ' 30) ≈ 13.13.
        DensityRasterBuilder.SplitPolylineZ(OgrLayerInfo.Open(sIn, "", False), sDeg, 2, 1, -1000000000, False, "").DataSource.Dispose()
        ReadLayer(sDeg, "SLOPE", slopes)
        Assert.Equal({45.0, -14.0, 13.1}, slopes)
    End Sub

    <Fact>
    Public Sub PolylineZCharacteristics()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "lines.shp"), Line3D,
                                      {"LINESTRING Z (0 0 0,3 4 0,6 8 4,6 8 9)", "LINESTRING Z (0 0 -1000000000,10 0 -1000000000)"})
        Dim sOut As String = IO.Path.Combine(sDir, "stats.shp")
        Dim p As New PelmeVik.PrivoViaRun()
        ' Naming the input as the output gives 1.
        Assert.Equal(1, p.PolylineZCharacteristics(sIn, sIn))
        Refused(p.PolylineZCharacteristics(sIn, sOut), sOut)

        DensityRasterBuilder.PolylineZCharacteristics(OgrLayerInfo.Open(sIn, "", False), sOut, 2, 2, -1000000000).DataSource.Dispose()
        Dim len2, len3, zMin, zMax, sMin, sMax, sAvg As List(Of Double)
        ' One output feature is written per input line, including the line whose Z values are all
        ' no data.
        Assert.Equal(2, ReadLayer(sOut, "LENGTH2D", len2).Count)
        ReadLayer(sOut, "LENGTH3D", len3)
        ReadLayer(sOut, "MIN_Z", zMin)
        ReadLayer(sOut, "MAX_Z", zMax)
        ReadLayer(sOut, "MIN_SLOPE", sMin)
        ReadLayer(sOut, "MAX_SLOPE", sMax)
        ReadLayer(sOut, "AVG_SLOPE", sAvg)
        ' Segments 5 flat, 5 rising 4 (38.66 degrees), and a vertical 5 that has no slope.
        Assert.Equal({10.0, 10.0}, len2)
        ' The 3D length of the first line is 5 + sqrt(25 + 16) + 5 = 16.40. The second line, with
        ' no Z at all, keeps its 2D length of 10.
        Assert.Equal({16.4, 10.0}, len3)
        ' A line with no valid Z gets the no-data value -1000000000 in every Z and slope field.
        Assert.Equal({0.0, -1000000000.0}, zMin)
        Assert.Equal({9.0, -1000000000.0}, zMax)
        Assert.Equal({0.0, -1000000000.0}, sMin)
        Assert.Equal({38.66, -1000000000.0}, sMax)
        ' The average is that of the two sloped segments, (0 + 38.66) / 2; the vertical segment is
        ' left out.
        Assert.Equal({19.33, -1000000000.0}, sAvg)
    End Sub

    <Fact>
    Public Sub CleanContourGaps()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "contours.shp"), Line3D,
                                      {"LINESTRING Z (0 0 100,10 0 100)", "LINESTRING Z (20 0 100,11 0 100)", "LINESTRING Z (10.5 1 200,0 1 200)",
                                       "LINESTRING Z (0 50 300,10 50 300,10 60 300,0 60 300,0 51 300)", "LINESTRING Z (30 0 100,40 0 100)"},
                                      {"ELEV"}, {({100.0}), ({100.0}), ({200.0}), ({300.0}), ({100.0})})
        Dim sOut As String = IO.Path.Combine(sDir, "clean.shp")
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing layer and an output naming the input each give 1.
        Assert.Equal(1, p.CleanContourGaps(IO.Path.Combine(sDir, "none.shp"), sOut, "ELEV", 2))
        Assert.Equal(1, p.CleanContourGaps(sIn, sIn, "ELEV", 2))
        Refused(p.CleanContourGaps(sIn, sOut, "ELEV", 2), sOut)

        ' The tolerance is 2 m. The first line's end (10, 0) is 1 m from the second line's (11,
        ' 0), so the second line is reversed and appended. The 200 line's start (10.5, 1) is only
        ' 1.118 m away but has another ELEV. The 300 line gets its start vertex appended.
        DensityRasterBuilder.CleanContourGaps(OgrLayerInfo.Open(sIn, "", False), sOut, "ELEV", 2).DataSource.Dispose()
        Dim elev As List(Of Double) = Nothing
        ' The first two join across their 1 m gap; the 200 line nearby does not agree; the 300 line
        ' closes; the last 100 line lies 10 m off.
        Assert.Equal({"LINESTRING (0 0 100,10 0 100,11 0 100,20 0 100)", "LINESTRING (10.5 1.0 200,0 1 200)",
                      "LINESTRING (0 50 300,10 50 300,10 60 300,0 60 300,0 51 300,0 50 300)", "LINESTRING (30 0 100,40 0 100)"},
                     ReadLayer(sOut, "ELEV", elev))
        ' The merged 100 line takes the first line's place, so ELEV follows the output order.
        Assert.Equal({100.0, 200.0, 300.0, 100.0}, elev)
        ' Two halves of a ring touching at both ends join into a ring closed once.
        Dim sRing As String = MakeLayer(IO.Path.Combine(sDir, "ring.shp"), Line3D, {"LINESTRING Z (0 0 5,10 0 5,10 10 5)", "LINESTRING Z (10 10 5,0 10 5,0 0 5)"},
                                        {"ELEV"}, {({5.0}), ({5.0})})
        ' The two halves meet exactly at (10, 10) and (0, 0), well inside the 1 m tolerance.
        DensityRasterBuilder.CleanContourGaps(OgrLayerInfo.Open(sRing, "", False), IO.Path.Combine(sDir, "ring_out.shp"), "ELEV", 1).DataSource.Dispose()
        ' Each shared vertex appears once, and only the start vertex is repeated, to close the
        ' ring.
        Assert.Equal({"LINESTRING (10 10 5,10 0 5,0 0 5,0 10 5,10 10 5)"}, ReadLayer(IO.Path.Combine(sDir, "ring_out.shp")))
        ' A field name missing from the layer makes CleanContourGaps return Nothing.
        Assert.Null(DensityRasterBuilder.CleanContourGaps(OgrLayerInfo.Open(sIn, "", False), IO.Path.Combine(sDir, "x.shp"), "NOPE", 2))
    End Sub
End Class
