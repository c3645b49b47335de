''' <summary>
''' Issue 7: features onto a TIN, TIN contours, polygon 3D characteristics, features to raster,
''' contours to raster and IDW.
''' </summary>
Public Class InterpolationTests
    Private Const X0 As Double = 500000
    Private Const Y0 As Double = 4000000

    Private Shared Function Sq(ByVal x As Double, ByVal y As Double, ByVal size As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POLYGON (({0} {1},{2} {1},{2} {3},{0} {3},{0} {1}))", X0 + x, Y0 + y, X0 + x + size, Y0 + y + size)
    End Function

    Private Shared Function Pt(ByVal x As Double, ByVal y As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POINT ({0} {1})", X0 + x, Y0 + y)
    End Function

    Private Shared Function Ln(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "LINESTRING ({0} {1},{2} {3})", X0 + x1, Y0 + y1, X0 + x2, Y0 + y2)
    End Function

    <Fact>
    Public Sub FeaturesToRasterBurnsValuesByPriority()
        Dim sDir As String = NewFolder()
        ' B (value 7, priority 2) comes first in the layer, A (value 5, priority 1) last; they share
        ' the cell centred at (15, 15).
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "polys.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                                      {Sq(10, 10, 20), Sq(0, 0, 20)}, {"val", "pri"}, {New Double() {7, 2}, New Double() {5, 1}})
        Dim n As Double = DensityRasterBuilder.FeatureRasterNoData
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
            ' Thin: one cell per column, the bottom row; thick adds the middle row's right cell.
            Dim n As Double = DensityRasterBuilder.FeatureRasterNoData
            Assert.Equal(New Double() {n, n, n, n, n, If(bThick, 3, n), 3, 3, 3}, ReadRaster(sOut))
        Next
    End Sub

    <Fact>
    Public Sub ContoursToRasterRunsLinearlyBetweenContours()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "contours.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
                                      {Ln(0, 0, 40, 0), Ln(0, 40, 40, 40)}, {"elev"}, {New Double() {100}, New Double() {120}})
        Dim oFC As OgrLayerInfo = OgrLayerInfo.Open(sIn, "elev", False)
        Dim sOut As String = IO.Path.Combine(sDir, "surface.tif")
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
        Dim n As Double = DensityRasterBuilder.FeatureRasterNoData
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
    End Sub
End Class
