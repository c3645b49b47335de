''' <summary>
''' Erasing, smoothing, inverting, cleaning boundaries, changing the type, projecting and
''' resampling rasters.
''' </summary>
Public Class RasterEditingTests
    ''' <summary>
    ''' The no-data value of the rasters made here; results are compared against it.
    ''' </summary>
    Private Const ND As Double = -9999

    ''' <summary>A 4 x 3 raster of 1..12 with 10 m cells from (500000, 4000000).</summary>
    Private Shared Function Grid12(ByVal sDir As String) As String
        Return MakeRaster(IO.Path.Combine(sDir, "in.tif"), 4, 3, Enumerable.Range(1, 12).Select(Function(i) CDbl(i)).ToArray())
    End Function

    ''' <summary>An existing file where an output would go.</summary>
    Private Shared Function Taken(ByVal sDir As String) As String
        Dim sPath As String = IO.Path.Combine(sDir, "taken.tif")
        ' Only the file's presence counts; it holds no raster.
        IO.File.WriteAllText(sPath, "")
        Return sPath
    End Function

    Private Shared Sub AssertValues(ByVal expected As Double(), ByVal actual As Double(), Optional ByVal precision As Integer = 6)
        ' Lengths are compared first, so a short result fails on the count and not on an index.
        Assert.Equal(expected.Length, actual.Length)
        For i As Integer = 0 To expected.Length - 1
            Assert.Equal(expected(i), actual(i), precision)
        Next
    End Sub

    <Fact>
    Public Sub EraseBurnsPolygonsAsNoData()
        Dim sDir As String = NewFolder()
        Dim sIn As String = Grid12(sDir)
        Dim sLayer As String = MakeLayer(IO.Path.Combine(sDir, "erase.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                                         {"POLYGON ((500010 3999980,500030 3999980,500030 4000000,500010 4000000,500010 3999980))"})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        Dim job As New PelmeVik.PrivoViaRun()
        ' A missing raster throws in RasterFile's constructor; a missing layer is reported.
        Assert.Equal(1000098, job.EraseRasterWithPolygons(IO.Path.Combine(sDir, "none.tif"), sOut, sLayer))
        Assert.Equal(1, job.EraseRasterWithPolygons(sIn, sOut, IO.Path.Combine(sDir, "none.shp")))
        ' Valid inputs: refused (the driver check compares with a hidden string) and nothing written.
        Assert.Equal(1, job.EraseRasterWithPolygons(sIn, sOut, sLayer))
        Assert.False(IO.File.Exists(sOut))

        Dim src As New RasterFile(sIn)
        ' The engine is called past the licence gate; both rasters are closed before the output is
        ' read back.
        Dim dest As RasterFile = RasterOperations.rasterErase(src, sOut, OgrLayerInfo.Open(sLayer, "", False))
        src.CloseDataset()
        dest.CloseDataset()
        ' Cells whose centres lie in the square (columns 1-2 of rows 0-1) are erased.
        AssertValues({1, ND, ND, 4, 5, ND, ND, 8, 9, 10, 11, 12}, ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub SmoothAveragesValidCellsOfTheWindow()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 4, 4, {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, ND})
        Dim job As New PelmeVik.PrivoViaRun()
        ' An existing output and a window of 4 each return 1; windows of 3 and 5 are used below.
        Assert.Equal(1, job.SmoothRaster(sIn, Taken(sDir), 3))
        Assert.Equal(1, job.SmoothRaster(sIn, IO.Path.Combine(sDir, "s3.tif"), 4))
        Assert.Equal(1, job.SmoothRaster(sIn, IO.Path.Combine(sDir, "s3.tif"), 3))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "s3.tif")))

        Dim src As New RasterFile(sIn)
        Dim dest As RasterFile = RasterOperations.rasterSmooth(src, IO.Path.Combine(sDir, "s3.tif"), 3)
        dest.CloseDataset()
        ' The source stays open for both windows and is closed after them.
        Dim dest5 As RasterFile = RasterOperations.rasterSmooth(src, IO.Path.Combine(sDir, "s5.tif"), 5)
        dest5.CloseDataset()
        src.CloseDataset()
        Dim v As Double() = ReadRaster(IO.Path.Combine(sDir, "s3.tif"))
        ' Cells are numbered row * 4 + column: v(10), row 2 column 2, sums 83 over its 8 valid
        ' cells, giving 10.375; v(14), row 3 column 2, sums 62 over 5, giving 12.4.
        Assert.Equal(3.5, v(0), 6)          ' corner: 1, 2, 5, 6
        Assert.Equal(6.0, v(5), 6)          ' inside: 1..3, 5..7, 9..11
        Assert.Equal(10.375, v(10), 6)      ' 6, 7, 8, 10, 11, 12, 14, 15 without the no-data cell
        Assert.Equal(12.4, v(14), 5)        ' bottom edge: 10, 11, 12, 14, 15
        Assert.Equal(ND, v(15))             ' no-data stays
        ' The 5 x 5 window at the corner holds rows and columns 0-2.
        Assert.Equal(6.0, ReadRaster(IO.Path.Combine(sDir, "s5.tif"))(0), 6)
    End Sub

    <Fact>
    Public Sub InvertTurnsTheValueRangeKeepingNoData()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 2, 2, {1, 2.5, ND, 5})
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, job.InvertRaster(IO.Path.Combine(sDir, "none.tif"), IO.Path.Combine(sDir, "out.tif")))
        Assert.Equal(1, job.InvertRaster(sIn, Taken(sDir)))
        Assert.Equal(1, job.InvertRaster(sIn, IO.Path.Combine(sDir, "out.tif")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "out.tif")))

        Dim src As New RasterFile(sIn)
        ' Min 1 and max 5 sum to 6, so 1 becomes 5, 2.5 becomes 3.5 and 5 becomes 1; -9999 stays
        ' out of both min and max and is kept.
        Dim dest As RasterFile = RasterOperations.rasterInvert(src, IO.Path.Combine(sDir, "out.tif"))
        src.CloseDataset()
        dest.CloseDataset()
        ' min 1 + max 5 - v
        AssertValues({5, 3.5, ND, 1}, ReadRaster(IO.Path.Combine(sDir, "out.tif")))
    End Sub

    <Fact>
    Public Sub CleanBoundariesGivesStrayCellsToTheZoneAround()
        Dim sDir As String = NewFolder()
        ' Zone 1 fills the left and zone 2 the right; the 2 at row 1, column 2 sticks into zone 1,
        ' and the bottom-left cell is no-data.
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 5, 5,
                                       {1, 1, 1, 2, 2,
                                        1, 1, 2, 2, 2,
                                        1, 1, 1, 2, 2,
                                        1, 1, 1, 2, 2,
                                        ND, 1, 1, 2, 2})
        ' A complex cell type is refused, before the output check.
        Dim sComplex As String = IO.Path.Combine(sDir, "complex.tif")
        OSGeo.GDAL.Gdal.GetDriverByName("GTiff").Create(sComplex, 2, 2, 1, CType(8, OSGeo.GDAL.DataType), Nothing).Dispose()
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.CleanRasterBoundaries(sComplex, Taken(sDir)))
        ' An existing output returns 1, and valid inputs are refused by the licence with nothing
        ' written.
        Assert.Equal(1, job.CleanRasterBoundaries(sIn, Taken(sDir)))
        Assert.Equal(1, job.CleanRasterBoundaries(sIn, IO.Path.Combine(sDir, "out.tif")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "out.tif")))

        Dim src As New RasterFile(sIn)
        Dim dest As RasterFile = RasterOperations.rasterCleanBoundaries(src, IO.Path.Combine(sDir, "out.tif"))
        src.CloseDataset()
        dest.CloseDataset()
        ' Only the 2 sticking into zone 1 (five of its eight neighbours hold 1) changes; the edge
        ' cell above it (three of five neighbours hold 2) and the no-data cell stay.
        AssertValues({1, 1, 1, 2, 2,
                      1, 1, 1, 2, 2,
                      1, 1, 1, 2, 2,
                      1, 1, 1, 2, 2,
                      ND, 1, 1, 2, 2}, ReadRaster(IO.Path.Combine(sDir, "out.tif")))
    End Sub

    <Fact>
    Public Sub ChangeTypeRoundsAndClampsValuesAndNoData()
        Dim sDir As String = NewFolder()
        ' One row: a fraction below half, an exact half, a negative fraction, no-data, and a value
        ' above the Byte range.
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 5, 1, {1.4, 2.5, -3.6, ND, 300})
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ChangeRasterType(sIn, Taken(sDir), "Int16"))
        Assert.Equal(1, job.ChangeRasterType(sIn, IO.Path.Combine(sDir, "i16.tif"), "Int16"))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "i16.tif")))

        Dim src As New RasterFile(sIn)
        RasterOperations.rasterChangeType(src, IO.Path.Combine(sDir, "i16.tif"), "Int16").CloseDataset()
        ' The type name is matched without regard to case: "byte" gives Byte.
        RasterOperations.rasterChangeType(src, IO.Path.Combine(sDir, "b.tif"), "byte").CloseDataset()
        ' An unknown type name gives Nothing and writes no file.
        Assert.Null(RasterOperations.rasterChangeType(src, IO.Path.Combine(sDir, "x.tif"), "Decimal"))
        src.CloseDataset()

        Dim i16 As New RasterFile(IO.Path.Combine(sDir, "i16.tif"))
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Int16, i16.DataType)
        ' -9999 fits in Int16, so the no-data value stays.
        Assert.Equal(ND, i16.NoData(1).Value)
        ' Values round half away from zero: 1.4 to 1, 2.5 to 3, -3.6 to -4; 300 fits and stays.
        AssertValues({1, 3, -4, ND, 300}, i16.ReadValues(1))
        i16.CloseDataset()
        ' In Byte the values and the no-data value are clamped to 0..255.
        Dim b As New RasterFile(IO.Path.Combine(sDir, "b.tif"))
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Byte, b.DataType)
        Assert.Equal(0.0, b.NoData(1).Value)
        ' -3.6 rounds to -4 and becomes 0, 300 becomes 255, and the no-data cell takes the new
        ' no-data value 0.
        AssertValues({1, 3, 0, 0, 255}, b.ReadValues(1))
        b.CloseDataset()
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "x.tif")))
    End Sub

    <Fact>
    Public Sub ProjectMovesTheGridIntoTheReference()
        Dim sDir As String = NewFolder()
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 3, 3, {1, 2, 3, 4, ND, 6, 7, 8, 9})
        ' The reference is UTM zone 33 with its false origin moved by (+1000, -100), so the grid
        ' only shifts.
        Dim sr As New OSGeo.OSR.SpatialReference("")
        ' Against UTM 33 north, +x_0=501000 adds 1000 m to eastings and +y_0=-100 takes 100 m off
        ' northings.
        sr.ImportFromProj4("+proj=tmerc +lat_0=0 +lon_0=15 +k=0.9996 +x_0=501000 +y_0=-100 +datum=WGS84 +units=m +no_defs")
        Dim sRef As String = IO.Path.Combine(sDir, "ref.shp")
        Dim refMaker As New OgrLayerInfo()
        ' An empty point layer is written only to carry the reference; its data source is disposed
        ' so the file can be opened again.
        refMaker.CreateLayer(sRef, sr, OSGeo.OGR.wkbGeometryType.wkbPoint, 0)
        refMaker.DataSource.Dispose()
        Dim refLayer As LayerInfo = LayerInfo.Open(sRef)
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ProjectRaster(sIn, Taken(sDir), sRef))
        ' A missing reference has no bounds to read: the job stops with 1.
        Assert.Equal(1, job.ProjectRaster(sIn, IO.Path.Combine(sDir, "out.tif"), IO.Path.Combine(sDir, "none.shp")))
        ' Valid inputs are refused by the licence and nothing is written.
        Assert.Equal(1, job.ProjectRaster(sIn, IO.Path.Combine(sDir, "out.tif"), sRef))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "out.tif")))

        Dim src As New RasterFile(sIn)
        ' The engine takes the target reference and the reference file's path.
        Dim dest As RasterFile = RasterOperations.rasterProject(src, IO.Path.Combine(sDir, "out.tif"), refLayer.SpatialReference, refLayer.FilePath)
        src.CloseDataset()
        Dim gt As Double() = dest.GeoTransform
        Assert.Equal(refLayer.SpatialReference.IsSame(dest.SpatialReference), 1)
        dest.CloseDataset()
        ' The origin moves from (500000, 4000000) to (501000, 3999900); the 10 m cell size stays.
        AssertValues({501000, 10, 0, 3999900, 0, -10}, gt, 4)
        ' The shift is a whole number of cells, so each value, the no-data centre too, lands
        ' unchanged.
        AssertValues({1, 2, 3, 4, ND, 6, 7, 8, 9}, ReadRaster(IO.Path.Combine(sDir, "out.tif")))
    End Sub

    <Fact>
    Public Sub ResampleByNearestAndBilinearOverTheExtent()
        Dim sDir As String = NewFolder()
        ' A 2 x 2 raster with 10 m cells spanning 500000 to 500020 by 3999980 to 4000000.
        Dim sIn As String = MakeRaster(IO.Path.Combine(sDir, "in.tif"), 2, 2, {10, 20, 30, 40})
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ResampleRaster(sIn, Taken(sDir), 5))
        ' An existing output, then a valid bilinear run refused by the licence.
        Assert.Equal(1, job.ResampleRaster(sIn, IO.Path.Combine(sDir, "b.tif"), 5, sMethod:="bilinear"))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "b.tif")))

        Dim src As New RasterFile(sIn)
        ' Nearest, over an extent one cell wider than the raster: cells outside get no-data.
        RasterOperations.rasterResample(src, IO.Path.Combine(sDir, "n.tif"), 10, New BoundingBox(500000, 500030, 3999980, 4000000),
                                        PelmeVik.RasterResampleFunction.NearestNeighbor).CloseDataset()
        ' Bilinear at half the cell size over the raster's own extent: between cell centres the
        ' values are interpolated, beyond the outer centres only the valid neighbours count.
        RasterOperations.rasterResample(src, IO.Path.Combine(sDir, "b.tif"), 5, src.GetBounds(),
                                        PelmeVik.RasterResampleFunction.Bilinear).CloseDataset()
        src.CloseDataset()
        Dim w As Integer, h As Integer
        AssertValues({10, 20, ND, 30, 40, ND}, ReadRaster(IO.Path.Combine(sDir, "n.tif"), w, h))
        Assert.Equal(3, w)
        AssertValues({10, 12.5, 17.5, 20,
                      15, 17.5, 22.5, 25,
                      25, 27.5, 32.5, 35,
                      30, 32.5, 37.5, 40}, ReadRaster(IO.Path.Combine(sDir, "b.tif"), w, h))
        Assert.Equal(4, h)

        ' A no-data cell drops out of the bilinear weights; alone it gives no-data.
        Dim src2 As New RasterFile(MakeRaster(IO.Path.Combine(sDir, "in2.tif"), 2, 2, {10, 20, 30, ND}))
        RasterOperations.rasterResample(src2, IO.Path.Combine(sDir, "b2.tif"), 5, src2.GetBounds(),
                                        PelmeVik.RasterResampleFunction.Bilinear).CloseDataset()
        src2.CloseDataset()
        Dim v As Double() = ReadRaster(IO.Path.Combine(sDir, "b2.tif"))
        ' v(10) sits three quarters of the way between centres both ways, giving weights 0.0625,
        ' 0.1875, 0.1875 and 0.5625; the last belongs to the no-data cell, so the rest are divided
        ' by their sum 0.4375.
        Assert.Equal((0.0625 * 10 + 0.1875 * 20 + 0.1875 * 30) / 0.4375, v(10), 6)
        ' v(15), past the last centres, reads only the no-data cell.
        Assert.Equal(ND, v(15))
    End Sub

    <Fact>
    Public Sub LimitedRunMarksTheOutputThroughBufferToOutput()
        Dim sDir As String = NewFolder()
        Dim src As New RasterFile(Grid12(sDir))
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        ' Inverting 1..12 gives 13 - v, so the values run from 12 down to 1.
        Dim dest As RasterFile = RasterOperations.rasterInvert(src, sOut)
        src.CloseDataset()
        ' BufferToOutput returns True and tags the file with a LIMITED metadata item holding the
        ' not-licensed label.
        Assert.True(Materializer.BufferToOutput(dest))
        dest.CloseDataset()
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(sOut, OSGeo.GDAL.Access.GA_ReadOnly)
        Assert.Equal(AppConstants.NotLicensedLabel, ds.GetMetadataItem("LIMITED", ""))
        ds.Dispose()
        AssertValues({12, 11, 10, 9, 8, 7, 6, 5, 4, 3, 2, 1}, ReadRaster(sOut))
    End Sub
End Class
