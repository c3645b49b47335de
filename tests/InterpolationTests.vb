''' <summary>
''' Features onto a TIN, TIN contours, polygon 3D characteristics, features to raster,
''' contours to raster and IDW.
''' </summary>
Public Class InterpolationTests
    Private Shared Function Ln(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "LINESTRING ({0} {1},{2} {3})", X0 + x1, Y0 + y1, X0 + x2, Y0 + y2)
    End Function

    ''' <summary>Four corners of a 40 m square at height 0 and the centre at 20: four faces of slope 1.</summary>
    Friend Shared Function Pyramid(ByVal sDir As String) As String
        Return MakeTin(IO.Path.Combine(sDir, "pyramid.tin"), {New Double() {X0, Y0, 0}, New Double() {X0 + 40, Y0, 0},
                       New Double() {X0 + 40, Y0 + 40, 0}, New Double() {X0, Y0 + 40, 0}, New Double() {X0 + 20, Y0 + 20, 20}})
    End Function

    ''' <summary>
    ''' A job's input checks and refusal: a missing input, an empty one and an existing output give
    ''' 1; valid inputs are refused by the licence (1) and nothing is written.
    ''' </summary>
    Friend Shared Sub AssertChecksAndRefusal(ByVal job As Func(Of String, String, Integer), ByVal sIn As String, ByVal sEmpty As String, ByVal sOut As String)
        Assert.Equal(1, job(IO.Path.Combine(IO.Path.GetDirectoryName(sIn), "none.shp"), sOut))
        If sEmpty IsNot Nothing Then Assert.Equal(1, job(sEmpty, sOut))
        OutputThenLicenceRefused(job, sIn, sOut)
    End Sub

    Private Shared Function Empty(ByVal sDir As String, ByVal geomType As OSGeo.OGR.wkbGeometryType, ByVal sField As String) As String
        Return MakeLayer(IO.Path.Combine(sDir, "empty.shp"), geomType, {}, {sField}, {})
    End Function

    <Fact>
    Public Sub FeaturesToRasterBurnsValuesByPriority()
        Dim sDir As String = NewFolder()
        ' B (value 7, priority 2) comes first in the layer, A (value 5, priority 1) last; they share
        ' the cell centred at (15, 15).
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "polys.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                                      {Sq(10, 10, 20), Sq(0, 0, 20)}, {"val", "pri"}, {New Double() {7, 2}, New Double() {5, 1}})
        Dim job As New PelmeVik.PrivoViaRun()
        AssertChecksAndRefusal(Function(i, o) job.FeaturesToRaster(i, o, 10, "val", "pri"), sIn, Empty(sDir, OSGeo.OGR.wkbGeometryType.wkbPolygon, "val"), IO.Path.Combine(sDir, "job.tif"))
        Assert.Equal(1, job.FeaturesToRaster(sIn, IO.Path.Combine(sDir, "job.tif"), 10, "nofield"))
        ' A reference dataset that can't be opened, or lies 1 km off the input, stops the job.
        Assert.Equal(1, job.FeaturesToRaster(sIn, IO.Path.Combine(sDir, "job.tif"), 10, "val", "", False, IO.Path.Combine(sDir, "none.tif")))
        Assert.Equal(1, job.FeaturesToRaster(sIn, IO.Path.Combine(sDir, "job.tif"), 10, "val", "", False, MakeRaster(IO.Path.Combine(sDir, "far.tif"), 1, 1, {0}, 10, 501000)))
        Dim n As Double = GridConstants.OutNoData
        Dim byPriority As Double() = {n, 7, 7, 5, 7, 7, 5, 5, n}
        Dim byOrder As Double() = {n, 7, 7, 5, 5, 7, 5, 5, n}
        For Each sPriority As String In {"pri", ""}
            Dim oFC As OgrLayerInfo = OgrLayerInfo.Open(sIn, "val", False)
            Dim sOut As String = IO.Path.Combine(sDir, "out" & sPriority & ".tif")
            Dim oGrid As RasterFile = DensityRasterBuilder.RasterizeFeatures(oFC, sOut, 10, oFC.GetExtent(), sPriority, False)
            oGrid.Close()
            Dim w, h As Integer
            Assert.Equal(If(sPriority = "", byOrder, byPriority), ReadRaster(sOut, w, h))
            Assert.Equal(3, w)
        Next
    End Sub

    <Fact>
    Public Sub FeaturesToRasterThickLinesTouchEveryCell()
        Dim sDir As String = NewFolder()
        ' From (0, 5) to (30, 12): the line enters the middle row at x = 21.4.
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "line.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
                                      {Ln(0, 5, 30, 12)}, {"val"}, {New Double() {3}})
        Dim box As New BoundingBox(X0, X0 + 30, Y0, Y0 + 30)
        For Each bThick As Boolean In {False, True}
            Dim oFC As OgrLayerInfo = OgrLayerInfo.Open(sIn, "val", False)
            Dim sOut As String = IO.Path.Combine(sDir, "out" & bThick.ToString() & ".tif")
            DensityRasterBuilder.RasterizeFeatures(oFC, sOut, 10, box, "", bThick).Close()
            ' Thin: one cell per column, the right one in the middle row (the line is at y = 10.8
            ' there); thick adds the bottom row's right cell, which the line also touches.
            Dim n As Double = GridConstants.OutNoData
            Assert.Equal(New Double() {n, n, n, n, n, 3, 3, 3, If(bThick, 3, n)}, ReadRaster(sOut))
        Next
    End Sub

    <Fact>
    Public Sub ContoursToRasterRunsLinearlyBetweenContours()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "contours.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
                                      {Ln(0, 0, 40, 0), Ln(0, 40, 40, 40)}, {"elev"}, {New Double() {100}, New Double() {120}})
        Dim job As New PelmeVik.PrivoViaRun()
        Dim sOut As String = IO.Path.Combine(sDir, "surface.tif")
        AssertChecksAndRefusal(Function(i, o) job.ContoursToRaster(i, o, 10, "elev"), sIn, Empty(sDir, OSGeo.OGR.wkbGeometryType.wkbLineString, "elev"), sOut)
        Dim oFC As OgrLayerInfo = OgrLayerInfo.Open(sIn, "elev", False)
        Dim oGrid As RasterFile = DensityRasterBuilder.RasterizeContours(oFC, sOut, 10)
        ' The job's limited path stamps the grid before closing it.
        Assert.True(Materializer.Materialize(oGrid))
        oGrid.Close()
        Dim w, h As Integer
        Dim values As Double() = ReadRaster(sOut, w, h)
        Assert.Equal(4, w) : Assert.Equal(4, h)
        ' Rows from the top: centres 35, 25, 15 and 5 above the 100 contour, 40 below the 120 one.
        Dim expected As Double() = {117.5, 112.5, 107.5, 102.5}
        For r As Integer = 0 To 3
            For c As Integer = 0 To 3
                Assert.Equal(expected(r), values(r * 4 + c), 6)
            Next
        Next
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(sOut, OSGeo.GDAL.Access.GA_ReadOnly)
        Assert.Equal(AppConstants.NotLicensedLabel, ds.GetMetadataItem("LIMITED", ""))
        ds.Dispose()
    End Sub

    <Fact>
    Public Sub IdwWeighsNearestPointsWithinCutoff()
        Dim sDir As String = NewFolder()
        ' Two points 20 apart: one row of two cells, centres 7.07 from one point and 15.81 from the
        ' other.
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "pts.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
                                      {Pt(0, 5), Pt(20, 5)}, {"z"}, {New Double() {10}, New Double() {40}})
        Dim job As New PelmeVik.PrivoViaRun()
        AssertChecksAndRefusal(Function(i, o) job.IDW(i, o, 10, "z", 2, 0), sIn, Empty(sDir, OSGeo.OGR.wkbGeometryType.wkbPoint, "z"), IO.Path.Combine(sDir, "job.tif"))
        Dim n As Double = GridConstants.OutNoData
        ' Power 2: (10 / 50 + 40 / 250) / (1 / 50 + 1 / 250) = 15, and 35 mirrored.
        Dim cases As New List(Of Tuple(Of Integer, Double, Double()))
        cases.Add(Tuple.Create(0, 0.0, New Double() {15, 35}))
        cases.Add(Tuple.Create(1, 0.0, New Double() {10, 40}))
        cases.Add(Tuple.Create(0, 10.0, New Double() {10, 40}))
        cases.Add(Tuple.Create(0, 5.0, New Double() {n, n}))
        For i As Integer = 0 To cases.Count - 1
            Dim oFC As OgrLayerInfo = OgrLayerInfo.Open(sIn, "z", False)
            Dim sOut As String = IO.Path.Combine(sDir, "idw" & i & ".tif")
            DensityRasterBuilder.InterpolateIdw(oFC, sOut, 10, 2, cases(i).Item1, cases(i).Item2).Close()
            Dim w, h As Integer
            Dim values As Double() = ReadRaster(sOut, w, h)
            Assert.Equal(2, w) : Assert.Equal(1, h)
            Assert.Equal(cases(i).Item3(0), values(0), 6)
            Assert.Equal(cases(i).Item3(1), values(1), 6)
        Next
        ' Power 0 gives the plain mean of the vertices: a closed ring of 10 counts its first vertex
        ' once, so three 10s and two 40s give 22.
        Dim sLines As String = MakeLayer(IO.Path.Combine(sDir, "ring.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
                                         {String.Format(Globalization.CultureInfo.InvariantCulture, "LINESTRING ({0} {1},{2} {1},{0} {3},{0} {1})", X0, Y0, X0 + 10, Y0 + 10), Ln(30, 0, 30, 10)},
                                         {"z"}, {New Double() {10}, New Double() {40}})
        DensityRasterBuilder.InterpolateIdw(OgrLayerInfo.Open(sLines, "z", False), IO.Path.Combine(sDir, "ring.tif"), 100, 0, 0, 0).Close()
        Assert.Equal(22.0, ReadRaster(IO.Path.Combine(sDir, "ring.tif"))(0), 6)
    End Sub

    <Fact>
    Public Sub FeaturesTo3DTinTakesHeightsAndEdgeCrossings()
        Dim sDir As String = NewFolder()
        Dim sTin As String = Pyramid(sDir)
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "lines.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString, {Ln(10, 5, 10, 35)}, {"id"}, {New Double() {4}})
        Dim job As New PelmeVik.PrivoViaRun()
        AssertChecksAndRefusal(Function(i, o) job.FeaturesTo3DTin(i, o, sTin), sIn, Empty(sDir, OSGeo.OGR.wkbGeometryType.wkbLineString, "id"), IO.Path.Combine(sDir, "job.shp"))
        Assert.Equal(1, job.FeaturesTo3DTin(sIn, IO.Path.Combine(sDir, "job.shp"), IO.Path.Combine(sDir, "none.tin")))
        Dim tin As New GridSettings()
        Assert.True(tin.Load(sTin))
        ' On the south face z = y, on the west face z = x, on the north face z = 40 - y; the line
        ' crosses the faces' edges at (10, 10) and (10, 30).
        For Each bVertex As Boolean In {True, False}
            Dim sOut As String = IO.Path.Combine(sDir, "out" & bVertex.ToString() & ".shp")
            Dim oOut As OgrLayerInfo = TinOperations.FeaturesTo3D(OgrLayerInfo.Open(sIn, "", False), sOut, tin, bVertex)
            oOut.DataSource.Dispose()
            Dim ids As List(Of Double) = Nothing
            Dim wkts As List(Of String) = ReadLayer(sOut, "id", ids)
            Assert.Equal(4.0, ids(0))
            Dim g As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(wkts(0))
            Dim expected As Double()() = If(bVertex, {New Double() {5, 5}, New Double() {35, 5}},
                                            {New Double() {5, 5}, New Double() {10, 10}, New Double() {30, 10}, New Double() {35, 5}})
            Assert.Equal(expected.Length, g.GetPointCount())
            For i As Integer = 0 To expected.Length - 1
                Assert.Equal(Y0 + expected(i)(0), g.GetY(i), 6)
                Assert.Equal(expected(i)(1), g.GetZ(i), 6)
            Next
        Next
        ' A polygon keeps its ring, draped, with the crossing at (15, 15) added.
        Dim sPoly As String = MakeLayer(IO.Path.Combine(sDir, "poly.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {Box(5, 5, 25, 15)})
        TinOperations.FeaturesTo3D(OgrLayerInfo.Open(sPoly, "", False), IO.Path.Combine(sDir, "poly3d.shp"), tin, False).DataSource.Dispose()
        Assert.Equal({"POLYGON ((500005 4000005 5,500005 4000015 5,500015 4000015 15,500025 4000015 15,500025 4000005 5,500005 4000005 5))"}, ReadLayer(IO.Path.Combine(sDir, "poly3d.shp")))
    End Sub

    <Fact>
    Public Sub InterplolateContoursTinTracesAndSmoothsRings()
        Dim sDir As String = NewFolder()
        Dim sTin As String = Pyramid(sDir)
        Dim sOut As String = IO.Path.Combine(sDir, "contours.shp")
        Dim job As New PelmeVik.PrivoViaRun()
        AssertChecksAndRefusal(Function(i, o) job.InterplolateContoursTin(i, o, 5, 10), sTin, Nothing, sOut)
        Dim sGeographic As String = MakeTin(IO.Path.Combine(sDir, "geo.tin"), {New Double() {10, 50, 0}, New Double() {11, 50, 0}, New Double() {10, 51, 5}}, 4326)
        Assert.Equal(1, job.InterplolateContoursTin(sGeographic, sOut, 5, 10))
        Dim tin As New GridSettings()
        Assert.True(tin.Load(sTin))
        ' Levels 5 and 15 ring the peak as squares 15 and 5 from the centre; one smoothing moves each
        ' corner to the mean of itself and its two neighbours, a third as far from the centre.
        For Each iSmooth As Integer In {0, 1}
            Dim sFile As String = IO.Path.Combine(sDir, "c" & iSmooth & ".shp")
            TinOperations.CreateContours(tin, sFile, 5, 10, True, iSmooth).DataSource.Dispose()
            Dim levels As List(Of Double) = Nothing
            Dim wkts As List(Of String) = ReadLayer(sFile, "CONTOUR", levels)
            Assert.Equal(New Double() {5, 15}, levels.ToArray())
            For i As Integer = 0 To 1
                Dim g As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(wkts(i))
                Assert.Equal(5, g.GetPointCount())
                Dim dHalf As Double = If(i = 0, 15, 5) / If(iSmooth = 1, 3, 1)
                For k As Integer = 0 To 4
                    Assert.Equal(dHalf, Math.Abs(g.GetX(k) - X0 - 20), 6)
                    Assert.Equal(dHalf, Math.Abs(g.GetY(k) - Y0 - 20), 6)
                    Assert.Equal(levels(i), g.GetZ(k))
                Next
            Next
        Next
        ' Level 20 meets only the peak: no line of one place is written there.
        Dim levels10 As List(Of Double) = Nothing
        TinOperations.CreateContours(tin, IO.Path.Combine(sDir, "c10.shp"), 0, 10, False, 0).DataSource.Dispose()
        ReadLayer(IO.Path.Combine(sDir, "c10.shp"), "CONTOUR", levels10)
        Assert.Equal(New Double() {10}, levels10.ToArray())
    End Sub

    <Fact>
    Public Sub Polygon3DCharacteristicsMeasuresTheSurfaceInside()
        Dim sDir As String = NewFolder()
        Dim sTin As String = Pyramid(sDir)
        ' The south-west quarter, and a square off the TIN.
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "polys.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {Sq(0, 0, 20), Sq(100, 100, 10)}, {"id"}, {New Double() {1}, New Double() {2}})
        Dim job As New PelmeVik.PrivoViaRun()
        AssertChecksAndRefusal(Function(i, o) job.Polygon3DCharacteristics(i, o, sTin), sIn, Empty(sDir, OSGeo.OGR.wkbGeometryType.wkbPolygon, "id"), IO.Path.Combine(sDir, "job.shp"))
        Dim tin As New GridSettings()
        Assert.True(tin.Load(sTin))
        Dim sOut As String = IO.Path.Combine(sDir, "out.shp")
        TinOperations.PolygonCharacteristics(OgrLayerInfo.Open(sIn, "", False), sOut, tin).DataSource.Dispose()
        ' Plan 400; slope 1 everywhere, so the surface is 400 * sqrt 2; heights 0 to 20, mean 20 / 3.
        Dim expected As Double()() = {New Double() {400 * Math.Sqrt(2), 400, 0, 20, 20 / 3}, New Double() {0, 0, 0, 0, 0}}
        Dim names As String() = {"SURF_AREA", "PLAN_AREA", "MIN_Z", "MAX_Z", "MEAN_Z"}
        For k As Integer = 0 To names.Length - 1
            Dim values As List(Of Double) = Nothing
            ReadLayer(sOut, names(k), values)
            Assert.Equal(expected(0)(k), values(0), 6)
            Assert.Equal(expected(1)(k), values(1), 6)
        Next
        Dim ids As List(Of Double) = Nothing
        ReadLayer(sOut, "id", ids)
        Assert.Equal(New Double() {1, 2}, ids.ToArray())
    End Sub
End Class
