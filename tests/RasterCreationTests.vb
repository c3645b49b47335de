''' <summary>
''' Density raster, constant / random / plane rasters, clipping rasters.
''' </summary>
Public Class RasterCreationTests
    ''' <summary>
    ''' Seq(n) gives 1.0 to n in order, e.g. Seq(3) = {1, 2, 3}, filled into a raster row by row.
    ''' </summary>
    Private Shared Function Seq(ByVal n As Integer) As Double()
        Return Enumerable.Range(1, n).Select(Function(i) CDbl(i)).ToArray()
    End Function

    <Fact>
    Public Sub DensityRaster()
        Dim sDir As String = NewFolder()
        Dim sPoly As String = MakeLayer(IO.Path.Combine(sDir, "poly.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                                        {Box(0, 0, 100, 100), Box(200, 0, 210, 10)}, {"VAL"}, {({500.0}), ({100.0})})
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, New String() {}, {"VAL"})
        Dim sExisting As String = MakeRaster(IO.Path.Combine(sDir, "exists.tif"), 1, 1, {0})
        Dim sOut As String = IO.Path.Combine(sDir, "density.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        ' Each returns 1: a missing layer, a missing field, a layer without features, an existing
        ' output.
        Assert.Equal(1, p.DensityRaster(IO.Path.Combine(sDir, "none.shp"), sOut, 10, "VAL", 20))
        Assert.Equal(1, p.DensityRaster(sPoly, sOut, 10, "NOPE", 20))
        Assert.Equal(1, p.DensityRaster(sEmpty, sOut, 10, "VAL", 20))
        Assert.Equal(1, p.DensityRaster(sPoly, sExisting, 10, "VAL", 20))
        Refused(p.DensityRaster(sPoly, sOut, 10, "VAL", 20, "Hectares"), sOut)

        Dim oIn As OgrLayerInfo = OgrLayerInfo.Open(sPoly, "VAL", False)
        ' Cells of 10 m, a 20 m radius, and a last argument of 1 / 10000 that turns values per
        ' square metre into values per hectare.
        Dim oOut As RasterFile = DensityRasterBuilder.Build(oIn, sOut, 10, 20, 1 / OutputValidator.GetAreaUnitFactor(oIn.SpatialReference, "Hectares"))
        oOut.Close()
        Dim w, h As Integer
        Dim v As Double() = ReadRaster(sOut, w, h)
        ' The layer spans x 0 to 210 and y 0 to 100, so 10 m cells give 21 columns and 10 rows.
        Assert.Equal(21, w)
        Assert.Equal(10, h)
        ' Circle round (45, 55) lies inside the 1 ha square of 500: 500 per hectare.
        Assert.Equal(500, v(4 * 21 + 4), 3)
        ' The 10 m square of 100 lies wholly inside the circle round (205, 5): 100 / (pi 20^2 m2).
        Assert.InRange(v(9 * 21 + 20), 795, 797)
        ' Near a corner only part of the circle is inside; far from both squares nothing is.
        Assert.InRange(v(0), 100, 450)
        ' Cell 15 is row 0, column 15, centred at (155, 95), at least 45 m from either square and
        ' so beyond the 20 m radius.
        Assert.Equal(0, v(15))
    End Sub

    <Fact>
    Public Sub AreaUnitFactorFollowsUnitsAndMapUnits()
        Dim sr As New OSGeo.OSR.SpatialReference(Wkt(Utm33))
        ' In a metre-based reference the factor is square metres per unit: 1000000 for a square
        ' kilometre, 4046.8564224 for an acre; "acres" in lower case is accepted like "Hectares".
        Assert.Equal(1000000, OutputValidator.GetAreaUnitFactor(sr, "SquareKilometers"), 6)
        Assert.Equal(4046.8564224, OutputValidator.GetAreaUnitFactor(sr, "acres"), 6)
        Assert.Equal(10000, OutputValidator.GetAreaUnitFactor(Nothing, "Hectares"), 6)
        Assert.Equal(0, OutputValidator.GetAreaUnitFactor(sr, "Furlongs"))
        ' US survey feet as map units: a square foot is nearly one square map unit.
        Assert.Equal(1, OutputValidator.GetAreaUnitFactor(New OSGeo.OSR.SpatialReference(Wkt(2263)), "Square Feet"), 4)
    End Sub

    <Fact>
    Public Sub CreateConstantRaster()
        Dim sDir As String = NewFolder()
        Dim sOut As String = IO.Path.Combine(sDir, "const.tif")
        Dim sRef As String = MakeRaster(IO.Path.Combine(sDir, "ref.tif"), 3, 2, Seq(6))
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, p.CreateConstantRaster(sRef, "Byte", 7, 10, False, "", X0, X0 + 35, Y0, Y0 + 20))
        Refused(p.CreateConstantRaster(sOut, "Byte", 7, 10, False, "", X0, X0 + 35, Y0, Y0 + 20), sOut)
        Refused(p.CreateConstantRaster(sOut, "Float64", -1.5, 5, True, sRef), sOut)
        ' No rectangle (four zeros) stops the job.
        StopsBeforeLicence(Function() p.CreateConstantRaster(sOut, "Byte", 7, 10, False))

        ' The cell size 10 comes before the value 7 here. The 35 m by 20 m rectangle gives 4
        ' columns by 2 rows, 8 cells, with the origin at the top-left corner (X0, Y0 + 20).
        RasterOperations.CreateConstantRaster(sOut, 10, 7, "Byte", New BoundingBox(X0, X0 + 35, Y0, Y0 + 20), "").Close()
        Dim oOut As New RasterFile(sOut)
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Byte, oOut.DataType)
        Assert.Equal({X0, 10, 0, Y0 + 20, 0, -10}, oOut.GeoTransform)
        Assert.Equal("", oOut.Dataset.GetProjectionRef())
        oOut.Close()
        Dim w, h As Integer
        Assert.Equal(Enumerable.Repeat(7.0, 8), ReadRaster(sOut, w, h))
        Assert.Equal(4, w)
        ' Extent and spatial reference from a reference raster.
        Dim oRef As LayerInfo = LayerInfo.Open(sRef)
        Dim sOut2 As String = IO.Path.Combine(sDir, "const2.tif")
        ' The 3 x 2 reference has 10 m cells, 30 m by 20 m, so 5 m cells give 6 x 4 = 24 cells;
        ' its top edge is Y0, as the geotransform check shows.
        RasterOperations.CreateConstantRaster(sOut2, 5, -1.5, "Float64", oRef.Bounds, oRef.FilePath).Close()
        Assert.Equal(Enumerable.Repeat(-1.5, 24), ReadRaster(sOut2, w, h))
        Dim oOut2 As New RasterFile(sOut2)
        Assert.Equal({X0, 5, 0, Y0, 0, -5}, oOut2.GeoTransform)
        Assert.Contains("32633", oOut2.Dataset.GetProjectionRef())
        oOut2.Close()
    End Sub

    <Fact>
    Public Sub CreateRandomRaster()
        Dim sDir As String = NewFolder()
        Dim sOut As String = IO.Path.Combine(sDir, "random.tif")
        Dim sExisting As String = MakeRaster(IO.Path.Combine(sDir, "exists.tif"), 1, 1, {0})
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, p.CreateRandomRaster(sExisting, 3, 5, 1, False, "", X0, X0 + 10, Y0, Y0 + 10))
        Refused(p.CreateRandomRaster(sOut, 3, 5, 1, False, "", X0, X0 + 10, Y0, Y0 + 10), sOut)
        ' Reference mode with no reference dataset stops the job.
        StopsBeforeLicence(Function() p.CreateRandomRaster(sOut, 3, 5, 1, True))

        ' The cell size 1 comes first here, then the range 3 to 5; the 10 m square gives 100
        ' cells.
        Dim oOut As RasterFile = RasterOperations.CreateRandomRaster(sOut, 1, 3, 5, New BoundingBox(X0, X0 + 10, Y0, Y0 + 10), "")
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Int32, oOut.DataType)
        ' The no-data value 2 lies outside 3 to 5, so no drawn cell reads as no-data.
        Assert.Equal(2, oOut.NoData().Value)
        oOut.Close()
        Dim v As Double() = ReadRaster(sOut)
        Assert.Equal(100, v.Length)
        Assert.All(v, Sub(x) Assert.Contains(x, {3.0, 4.0, 5.0}))
        ' All three values must turn up among 100 draws; the chance that one is missing is about 3
        ' * (2/3)^100, near 7e-18.
        Assert.Equal({3.0, 4.0, 5.0}, v.Distinct().OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub CreateRasterPlane()
        Dim sDir As String = NewFolder()
        Dim oExtent As New BoundingBox(X0, X0 + 40, Y0, Y0 + 30)
        ' 45 degrees falling east through (15, 15): each column 10 lower.
        Dim sOut As String = IO.Path.Combine(sDir, "east.tif")
        Dim sExisting As String = MakeRaster(IO.Path.Combine(sDir, "exists.tif"), 1, 1, {0})
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, p.CreateRasterPlane(sExisting, 10, X0 + 15, Y0 + 15, 100, 45, 90, False, "", X0, X0 + 40, Y0, Y0 + 30))
        Refused(p.CreateRasterPlane(sOut, 10, X0 + 15, Y0 + 15, 100, 45, 90, False, "", X0, X0 + 40, Y0, Y0 + 30), sOut)
        ' An inverted rectangle stops the job.
        StopsBeforeLicence(Function() p.CreateRasterPlane(sOut, 10, X0 + 15, Y0 + 15, 100, 45, 90, False, "", X0 + 40, X0, Y0, Y0 + 30))

        RasterOperations.CreatePlaneRaster(sOut, 10, X0 + 15, Y0 + 15, 100, 45, 90, oExtent, "").Close()
        Dim w, h As Integer
        Dim v As Double() = ReadRaster(sOut, w, h)
        Assert.Equal(4, w)
        Assert.Equal(3, h)
        For i As Integer = 0 To 11
            ' Column centres lie at X0 + 5, 15, 25, 35; the point's column 1 holds 100, and with
            ' tan 45 = 1 each 10 m east takes 10 off, so column 0 holds 110.
            Assert.Equal(110 - 10 * (i Mod 4), v(i), 3)
        Next
        ' 30 degrees falling south: rows, from the top, rise by tan 30 * 10 above the point's row.
        Dim sOut2 As String = IO.Path.Combine(sDir, "south.tif")
        RasterOperations.CreatePlaneRaster(sOut2, 10, X0 + 15, Y0 + 15, 100, 30, 180, oExtent, "").Close()
        v = ReadRaster(sOut2)
        For i As Integer = 0 To 11
            ' Row centres lie at Y0 + 25, 15, 5, so row 0 is 10 m north of the point and about
            ' 5.774 higher, and row 2 as much lower.
            Assert.Equal(100 + Math.Tan(Math.PI / 6) * (10 - 10 * (i \ 4)), v(i), 3)
        Next
    End Sub

    <Fact>
    Public Sub ClipRasterWithEnvelope()
        Dim sDir As String = NewFolder()
        Dim values As Double() = Seq(20)
        ' Index 7 is row 1, column 2; -9999 is the no-data value the clipped output keeps.
        values(7) = -9999
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 5, 4, values)
        Dim sOut As String = IO.Path.Combine(sDir, "clip.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        ' A missing raster fails inside RasterFile's constructor: the exception code.
        Assert.Equal(1000098, p.ClipRasterWithEnvelope(IO.Path.Combine(sDir, "none.tif"), sOut, False, "", X0 + 12, X0 + 100, Y0 - 25, Y0 - 5))
        Assert.Equal(1, p.ClipRasterWithEnvelope(sIn, sIn, False, "", X0 + 12, X0 + 100, Y0 - 25, Y0 - 5))
        Refused(p.ClipRasterWithEnvelope(sIn, sOut, False, "", X0 + 12, X0 + 100, Y0 - 25, Y0 - 5), sOut)

        Dim oIn As New RasterFile(sIn)
        ' The job clips to the overlap of the raster and the extent; the cells it touches are kept.
        Dim oEnv As BoundingBox = oIn.GetBounds().Intersect(New BoundingBox(X0 + 12, X0 + 100, Y0 - 25, Y0 - 5))
        Dim oOut As RasterFile = RasterOperations.ClipToEnvelope(oIn, sOut, oEnv)
        oIn.Close()
        ' The overlap touches columns 1-4 and rows 0-2, so the grid starts at X0 + 10 and Y0 and
        ' holds 4 x 3 cells, the no-data cell among them.
        Assert.Equal({X0 + 10, 10, 0, Y0, 0, -10}, oOut.GeoTransform)
        Assert.Equal(-9999, oOut.NoData().Value)
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Float64, oOut.DataType)
        oOut.Close()
        Dim w, h As Integer
        Assert.Equal({2, 3, 4, 5, 7, -9999, 9, 10, 12, 13, 14, 15}, ReadRaster(sOut, w, h))
        Assert.Equal(4, w)
    End Sub

    <Fact>
    Public Sub ClipRasterWithPolygons()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 4, 4, Seq(16))
        Dim sClip As String = MakeLayer(IO.Path.Combine(sDir, "clip.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                                        {Box(10, -30, 30, -10), Box(32, -8, 38, -2)})
        Dim sOut As String = IO.Path.Combine(sDir, "clip.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.ClipRasterWithPolygons(IO.Path.Combine(sDir, "none.tif"), sOut, sClip))
        Assert.Equal(1, p.ClipRasterWithPolygons(sIn, sOut, IO.Path.Combine(sDir, "none.shp")))
        ' The clip layer's driver must equal a hidden string, which no driver name does: refused
        ' before the licence is asked.
        Refused(p.ClipRasterWithPolygons(sIn, sOut, sClip), sOut)

        Dim oIn As New RasterFile(sIn)
        RasterOperations.ClipToPolygons(oIn, sOut, OgrLayerInfo.Open(sClip, "", False)).Close()
        oIn.Close()
        Dim n As Double = -9999
        ' Kept are 4, from the small box, and 6, 7, 10, 11 from the large one; every other cell
        ' becomes -9999.
        Assert.Equal({n, n, n, 4, n, 6, 7, n, n, 10, 11, n, n, n, n, n}, ReadRaster(sOut))
    End Sub
End Class
