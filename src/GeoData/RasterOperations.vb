Namespace GeoData
    ''' <summary>
    ''' Raster jobs: creation, clipping, editing, terrain, statistics and conversion, on GDAL rasters.
    ''' </summary>
    Friend Module RasterOperations
#Region "Constant, random and plane rasters, clipping"
        ''' <summary>
        ''' The grid of square cells of dCellSize over the extent: its top-left corner is the
        ''' extent's (xmin, ymax), width and height rounded up to whole cells, at least one (a part
        ''' of a cell up to dTolerance does not count). Returns the geotransform.
        ''' </summary>
        Friend Function GridOver(ByVal oExtent As BoundingBox, ByVal dCellSize As Double, ByRef iWidth As Integer, ByRef iHeight As Integer,
                                 Optional ByVal dTolerance As Double = 0.000001) As Double()
            iWidth = Math.Max(1, CInt(Math.Ceiling((oExtent.MaxX - oExtent.MinX) / dCellSize - dTolerance)))
            iHeight = Math.Max(1, CInt(Math.Ceiling((oExtent.MaxY - oExtent.MinY) / dCellSize - dTolerance)))
            Return New Double() {oExtent.MinX, dCellSize, 0, oExtent.MaxY, 0, -dCellSize}
        End Function

        ''' <summary>
        ''' The WKT of the reference dataset's spatial reference; empty when none is named or it has
        ''' none.
        ''' </summary>
        Private Function ReferenceWkt(ByVal sRefPath As String) As String
            Dim sWkt As String = ""
            If sRefPath = "" Then Return sWkt
            Dim info As LayerInfo = LayerInfo.Open(sRefPath)
            If info IsNot Nothing AndAlso info.SpatialReference IsNot Nothing Then info.SpatialReference.ExportToWkt(sWkt)
            Return sWkt
        End Function

        ''' <summary>
        ''' The GDAL data type of a plain name (Byte, Int16, UInt16, Int32, UInt32, Float32,
        ''' Float64); Float32 for any other.
        ''' </summary>
        Friend Function DataTypeByName(ByVal sDataType As String) As OSGeo.GDAL.DataType
            Dim dt As OSGeo.GDAL.DataType
            If [Enum].TryParse("GDT_" & sDataType, True, dt) AndAlso dt <> OSGeo.GDAL.DataType.GDT_Unknown Then Return dt
            Return OSGeo.GDAL.DataType.GDT_Float32
        End Function

        ''' <summary>
        ''' A raster of dValue in every cell, of the named data type, over the extent, in the
        ''' spatial reference of the dataset at sExtentPath (none when empty). Nothing without an
        ''' extent.
        ''' </summary>
        Friend Function CreateConstantRaster(ByVal sRasterOut As String, ByVal dCellSize As Double, ByVal dValue As Double,
                                             ByVal sDataType As String, ByVal oExtent As BoundingBox, ByVal sExtentPath As String) As RasterFile
            If oExtent Is Nothing Then Return Nothing
            Dim iWidth, iHeight As Integer
            Dim gt As Double() = GridOver(oExtent, dCellSize, iWidth, iHeight)
            Dim values(iWidth * iHeight - 1) As Double
            For i As Integer = 0 To values.Length - 1
                values(i) = dValue
            Next
            Return RasterFile.Create(sRasterOut, iWidth, iHeight, gt, ReferenceWkt(sExtentPath), values, GridConstants.OutNoData, DataTypeByName(sDataType))
        End Function

        ''' <summary>
        ''' An Int32 raster of random whole numbers from iMin to iMax (both included) over the
        ''' extent, as CreateConstantRaster; its no-data value is iMin - 1.
        ''' </summary>
        Friend Function CreateRandomRaster(ByVal sRasterOut As String, ByVal dCellSize As Double, ByVal iMin As Integer, ByVal iMax As Integer,
                                           ByVal oExtent As BoundingBox, ByVal sExtentPath As String) As RasterFile
            If oExtent Is Nothing Then Return Nothing
            Dim iWidth, iHeight As Integer
            Dim gt As Double() = GridOver(oExtent, dCellSize, iWidth, iHeight)
            Dim rnd As New Random()
            Dim values(iWidth * iHeight - 1) As Double
            For i As Integer = 0 To values.Length - 1
                values(i) = rnd.Next(iMin, iMax + 1)
            Next
            Return RasterFile.Create(sRasterOut, iWidth, iHeight, gt, ReferenceWkt(sExtentPath), values, CDbl(iMin) - 1, OSGeo.GDAL.DataType.GDT_Int32)
        End Function

        ''' <summary>
        ''' A Float32 raster of the plane through (x, y, z) that falls dSlope degrees toward dAzimuth
        ''' (degrees clockwise from north), valued at the cell centres, over the extent as
        ''' CreateConstantRaster.
        ''' </summary>
        Friend Function CreatePlaneRaster(ByVal sRasterOut As String, ByVal dCellSize As Double, ByVal x As Double, ByVal y As Double, ByVal z As Double,
                                          ByVal dSlope As Double, ByVal dAzimuth As Double, ByVal oExtent As BoundingBox, ByVal sExtentPath As String) As RasterFile
            If oExtent Is Nothing Then Return Nothing
            Dim iWidth, iHeight As Integer
            Dim gt As Double() = GridOver(oExtent, dCellSize, iWidth, iHeight)
            Dim dGrade As Double = Math.Tan(dSlope * Math.PI / 180)
            Dim dEast As Double = Math.Sin(dAzimuth * Math.PI / 180)
            Dim dNorth As Double = Math.Cos(dAzimuth * Math.PI / 180)
            Dim values(iWidth * iHeight - 1) As Double
            For r As Integer = 0 To iHeight - 1
                For c As Integer = 0 To iWidth - 1
                    Dim cx As Double = gt(0) + (c + 0.5) * dCellSize
                    Dim cy As Double = gt(3) - (r + 0.5) * dCellSize
                    values(r * iWidth + c) = z - dGrade * ((cx - x) * dEast + (cy - y) * dNorth)
                Next
            Next
            Return RasterFile.Create(sRasterOut, iWidth, iHeight, gt, ReferenceWkt(sExtentPath), values, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' The cells of the raster that the envelope touches, on the raster's own grid, with its
        ''' values, data type, no-data value and spatial reference. Nothing when none is touched.
        ''' </summary>
        Friend Function ClipToEnvelope(ByVal oRaster As RasterFile, ByVal sRasterOut As String, ByVal oEnv As BoundingBox) As RasterFile
            Dim gt As Double() = oRaster.GeoTransform
            Dim c0 As Integer = Math.Max(0, CInt(Math.Floor((oEnv.MinX - gt(0)) / gt(1) + 0.000001)))
            Dim c1 As Integer = Math.Min(oRaster.Width, CInt(Math.Ceiling((oEnv.MaxX - gt(0)) / gt(1) - 0.000001)))
            Dim r0 As Integer = Math.Max(0, CInt(Math.Floor((oEnv.MaxY - gt(3)) / gt(5) + 0.000001)))
            Dim r1 As Integer = Math.Min(oRaster.Height, CInt(Math.Ceiling((oEnv.MinY - gt(3)) / gt(5) - 0.000001)))
            If c1 <= c0 OrElse r1 <= r0 Then Return Nothing
            Dim iWidth As Integer = c1 - c0
            Dim iHeight As Integer = r1 - r0
            Dim values(iWidth * iHeight - 1) As Double
            oRaster.Dataset.GetRasterBand(1).ReadRaster(c0, r0, iWidth, iHeight, values, iWidth, iHeight, 0, 0)
            Dim noData As Double? = oRaster.NoData()
            Dim gtOut As Double() = {gt(0) + c0 * gt(1), gt(1), 0, gt(3) + r0 * gt(5), 0, gt(5)}
            Return RasterFile.Create(sRasterOut, iWidth, iHeight, gtOut, oRaster.Dataset.GetProjectionRef(), values,
                                     If(noData.HasValue, noData.Value, GridConstants.OutNoData), oRaster.DataType)
        End Function

        ''' <summary>
        ''' The raster with its cells whose centres lie outside every polygon of the layer set to
        ''' no-data; same grid, data type and spatial reference.
        ''' </summary>
        Friend Function ClipToPolygons(ByVal oRaster As RasterFile, ByVal sRasterOut As String, ByVal oClipLayer As OgrLayerInfo) As RasterFile
            Dim noData As Double? = oRaster.NoData()
            Dim dNoData As Double = If(noData.HasValue, noData.Value, GridConstants.OutNoData)
            Dim values As Double() = oRaster.ReadValues()
            Dim inside(values.Length - 1) As Boolean
            Dim ct As OSGeo.OSR.CoordinateTransformation = ToRasterReference(oClipLayer, oRaster)
            oClipLayer.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oClipLayer.Layer.GetNextFeature()
            While f IsNot Nothing
                For Each i As Integer In CellsInside(oRaster, ZoneGeometry(f, ct))
                    inside(i) = True
                Next
                f.Dispose()
                f = oClipLayer.Layer.GetNextFeature()
            End While
            For i As Integer = 0 To values.Length - 1
                If Not inside(i) Then values(i) = dNoData
            Next
            Return RasterFile.CreateLike(sRasterOut, oRaster, values, dNoData, oRaster.DataType)
        End Function

        ''' <summary>
        ''' The transformation from the layer's spatial reference to the raster's; Nothing when they
        ''' are the same or none can be made.
        ''' </summary>
        Friend Function ToRasterReference(ByVal oLayer As OgrLayerInfo, ByVal oRaster As RasterFile) As OSGeo.OSR.CoordinateTransformation
            Dim ct As OSGeo.OSR.CoordinateTransformation = Nothing
            CoordinateMatcher.IsSameReference(oLayer.SpatialReference, oRaster.SpatialReference, ct)
            Return ct
        End Function

        ''' <summary>
        ''' A copy of the feature's geometry, transformed by ct when it is given; Nothing without a
        ''' geometry.
        ''' </summary>
        Friend Function ZoneGeometry(ByVal f As OSGeo.OGR.Feature, ByVal ct As OSGeo.OSR.CoordinateTransformation) As OSGeo.OGR.Geometry
            If f.GetGeometryRef() Is Nothing Then Return Nothing
            Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef().Clone()
            If ct IsNot Nothing Then g.Transform(ct)
            Return g
        End Function

        ''' <summary>
        ''' The indexes (row * width + column) of the raster's cells whose centres lie inside the
        ''' polygon, in reading order; none when it is Nothing.
        ''' </summary>
        Friend Function CellsInside(ByVal oRaster As RasterFile, ByVal geom As OSGeo.OGR.Geometry) As List(Of Integer)
            Dim cells As New List(Of Integer)
            If geom Is Nothing Then Return cells
            Dim gt As Double() = oRaster.GeoTransform
            Dim env As New OSGeo.OGR.Envelope()
            geom.GetEnvelope(env)
            Dim c0 As Integer = CInt(Math.Max(0, Math.Floor((env.MinX - gt(0)) / gt(1))))
            Dim c1 As Integer = CInt(Math.Min(oRaster.Width - 1, Math.Floor((env.MaxX - gt(0)) / gt(1))))
            Dim r0 As Integer = CInt(Math.Max(0, Math.Floor((env.MaxY - gt(3)) / gt(5))))
            Dim r1 As Integer = CInt(Math.Min(oRaster.Height - 1, Math.Floor((env.MinY - gt(3)) / gt(5))))
            Dim pt As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint)
            pt.AddPoint_2D(0, 0)
            For r As Integer = r0 To r1
                For c As Integer = c0 To c1
                    pt.SetPoint_2D(0, gt(0) + (c + 0.5) * gt(1), gt(3) + (r + 0.5) * gt(5))
                    If geom.Contains(pt) Then cells.Add(r * oRaster.Width + c)
                Next
            Next
            pt.Dispose()
            Return cells
        End Function
#End Region

#Region "Erasing, smoothing, inverting, cleaning, type change, projection, resampling"
        ''' <summary>
        ''' A copy of the raster with the cells whose centres lie in the layer's polygons set to
        ''' no-data (the source's, else -9999). GDAL burns the polygons, reprojecting them when the
        ''' layer's spatial reference differs from the raster's.
        ''' </summary>
        Friend Function rasterErase(ByVal src As RasterFile, ByVal sOut As String, ByVal layer As OgrLayerInfo) As RasterFile
            Dim nd As Double = If(src.NoData(1), GridConstants.OutNoData)
            Dim ds As OSGeo.GDAL.Dataset = RasterFile.CreateDataset(sOut, src.Width, src.Height, src.GeoTransform,
                                                                    src.Dataset.GetProjectionRef(), src.ReadValues(1), nd, src.DataType)
            If ds Is Nothing Then Return Nothing
            Dim err As Integer = OSGeo.GDAL.Gdal.RasterizeLayer(ds, 1, {1}, layer.Layer, {nd}, Nothing)
            ds.FlushCache()
            ds.Dispose()
            If err <> 0 Then Return Nothing
            Return New RasterFile(sOut)
        End Function

        ''' <summary>
        ''' Mean filter: each cell becomes the mean of the valid cells of the filterSize by
        ''' filterSize window around it (clipped at the edges). No-data cells stay no-data. The
        ''' output is Float32.
        ''' </summary>
        Friend Function rasterSmooth(ByVal src As RasterFile, ByVal sOut As String, ByVal filterSize As Integer) As RasterFile
            Dim kernelList As New List(Of IndexPair)
            For dy As Integer = -(filterSize \ 2) To filterSize \ 2
                For dx As Integer = -(filterSize \ 2) To filterSize \ 2
                    kernelList.Add(New IndexPair(dx, dy))
                Next
            Next
            Return ApplyKernel(src, sOut, kernelList, AddressOf KernelMean, OSGeo.GDAL.DataType.GDT_Float32)
        End Function

        ''' <summary>
        ''' Turns the value range upside down: each valid cell v becomes max + min - v, with min and
        ''' max over the valid cells. No-data cells stay no-data; the cell type is kept.
        ''' </summary>
        Friend Function rasterInvert(ByVal src As RasterFile, ByVal sOut As String) As RasterFile
            Dim values As Double() = src.ReadValues(1)
            Dim nd As Double? = src.NoData(1)
            Dim valid As IEnumerable(Of Double) = values.Where(Function(v) Not (nd.HasValue AndAlso v = nd.Value))
            If Not valid.Any() Then Return Nothing
            Dim sum As Double = valid.Min() + valid.Max()
            For i As Integer = 0 To values.Length - 1
                If Not (nd.HasValue AndAlso values(i) = nd.Value) Then values(i) = sum - values(i)
            Next
            Return RasterFile.CreateLike(sOut, src, values, nd, src.DataType)
        End Function

        ''' <summary>
        ''' Cleans zone boundaries: a cell of which at least five of the eight neighbours hold one
        ''' other value takes that value, so stray cells sticking into a zone go to the zone around
        ''' them while straight and stepped edges stay. One pass over the source; neighbours off the
        ''' raster or on no-data do not count; no-data stays; the cell type is kept.
        ''' </summary>
        Friend Function rasterCleanBoundaries(ByVal src As RasterFile, ByVal sOut As String) As RasterFile
            Dim kernelList As New List(Of IndexPair)
            For dy As Integer = -1 To 1
                For dx As Integer = -1 To 1
                    If dx <> 0 Or dy <> 0 Then kernelList.Add(New IndexPair(dx, dy))
                Next
            Next
            Return ApplyKernel(src, sOut, kernelList, AddressOf KernelMajority, src.DataType)
        End Function

        ''' <summary>
        ''' A copy of the raster with cell type sType, a GDAL type name without its GDT_ prefix
        ''' (Byte, UInt16, Int16, UInt32, Int32, Float32, Float64; any case). Values going to an
        ''' integer type are rounded and clamped to its range by GDAL, and so is the no-data
        ''' value here. Nothing for any other name.
        ''' </summary>
        Friend Function rasterChangeType(ByVal src As RasterFile, ByVal sOut As String, ByVal sType As String) As RasterFile
            Dim dt As OSGeo.GDAL.DataType
            If Not [Enum].TryParse("GDT_" & sType, True, dt) OrElse Not AppConstants._supportedDataTypes.Contains(dt) Then Return Nothing
            Dim nd As Double? = src.NoData(1)
            If nd.HasValue Then
                Dim lo As Double = Double.MinValue, hi As Double = Double.MaxValue
                Select Case dt
                    Case OSGeo.GDAL.DataType.GDT_Byte : lo = 0 : hi = Byte.MaxValue
                    Case OSGeo.GDAL.DataType.GDT_UInt16 : lo = 0 : hi = UShort.MaxValue
                    Case OSGeo.GDAL.DataType.GDT_Int16 : lo = Short.MinValue : hi = Short.MaxValue
                    Case OSGeo.GDAL.DataType.GDT_UInt32 : lo = 0 : hi = UInteger.MaxValue
                    Case OSGeo.GDAL.DataType.GDT_Int32 : lo = Integer.MinValue : hi = Integer.MaxValue
                End Select
                If hi < Double.MaxValue Then nd = Math.Min(Math.Max(Math.Round(nd.Value, MidpointRounding.AwayFromZero), lo), hi)
            End If
            Return RasterFile.CreateLike(sOut, src, src.ReadValues(1), nd, dt)
        End Function

        ''' <summary>
        ''' The raster reprojected into spatRef (nearest cell): the output covers the transformed
        ''' extent with square cells, as many along its diagonal as the source has. projStr (the
        ''' reference's path) is not needed once spatRef is known. Nothing when either raster has
        ''' no spatial reference or no transformation joins them.
        ''' </summary>
        Friend Function rasterProject(ByVal src As RasterFile, ByVal sOut As String, ByVal spatRef As OSGeo.OSR.SpatialReference,
                                      ByVal projStr As String) As RasterFile
            If spatRef Is Nothing OrElse src.SpatialReference Is Nothing Then Return Nothing
            Dim ctOut As OSGeo.OSR.CoordinateTransformation = Nothing
            Dim ctBack As OSGeo.OSR.CoordinateTransformation = Nothing
            Dim box As BoundingBox = src.GetBounds()
            If Not CoordinateMatcher.IsSameReference(src.SpatialReference, spatRef, ctOut) Then
                If ctOut Is Nothing Then Return Nothing
                box = box.Transform(ctOut)
                CoordinateMatcher.IsSameReference(spatRef, src.SpatialReference, ctBack)
            End If
            Dim cell As Double = Math.Sqrt((box.MaxX - box.MinX) ^ 2 + (box.MaxY - box.MinY) ^ 2) /
                                 Math.Sqrt(CDbl(src.Width) ^ 2 + CDbl(src.Height) ^ 2)
            Dim sWkt As String = ""
            spatRef.ExportToWkt(sWkt)
            Return WarpGrid(src, sOut, box, cell, sWkt, ctBack, PelmeVik.RasterResampleFunction.NearestNeighbor)
        End Function

        ''' <summary>
        ''' The raster resampled to square cells of outCellSize covering envExtent (from its top
        ''' left corner), in the source's spatial reference, by nearest cell or bilinear
        ''' interpolation. Nothing without an extent.
        ''' </summary>
        Friend Function rasterResample(ByVal src As RasterFile, ByVal sOut As String, ByVal outCellSize As Double,
                                       ByVal envExtent As BoundingBox, ByVal alg As PelmeVik.RasterResampleFunction) As RasterFile
            If envExtent Is Nothing OrElse outCellSize <= 0 Then Return Nothing
            Return WarpGrid(src, sOut, envExtent, outCellSize, src.Dataset.GetProjectionRef(), Nothing, alg)
        End Function

        ''' <summary>
        ''' Fills a grid of square cells over box by sampling the source at each cell centre,
        ''' brought into the source's coordinates by ct (none: the same ones). Centres outside the
        ''' source, or on no-data, get no-data (the source's, else -9999).
        ''' </summary>
        Private Function WarpGrid(ByVal src As RasterFile, ByVal sOut As String, ByVal box As BoundingBox, ByVal cell As Double,
                                  ByVal sWkt As String, ByVal ct As OSGeo.OSR.CoordinateTransformation,
                                  ByVal alg As PelmeVik.RasterResampleFunction) As RasterFile
            ' The small tolerance keeps an extent that is a whole number of cells from gaining one.
            Dim w As Integer = CInt(Math.Ceiling((box.MaxX - box.MinX) / cell - 0.000001))
            Dim h As Integer = CInt(Math.Ceiling((box.MaxY - box.MinY) / cell - 0.000001))
            If w < 1 OrElse h < 1 Then Return Nothing
            Dim gt As Double() = {box.MinX, cell, 0, box.MaxY, 0, -cell}
            Dim sg As Double() = src.GeoTransform
            Dim inValues As Double() = src.ReadValues(1)
            Dim nd As Double = If(src.NoData(1), GridConstants.OutNoData)
            Dim values(w * h - 1) As Double
            Dim xs(w - 1) As Double, ys(w - 1) As Double, zs(w - 1) As Double
            For r As Integer = 0 To h - 1
                For c As Integer = 0 To w - 1
                    xs(c) = gt(0) + (c + 0.5) * cell
                    ys(c) = gt(3) - (r + 0.5) * cell
                    zs(c) = 0
                Next
                If ct IsNot Nothing Then ct.TransformPoints(w, xs, ys, zs)
                For c As Integer = 0 To w - 1
                    values(r * w + c) = SampleAt(inValues, src.Width, src.Height, (xs(c) - sg(0)) / sg(1), (ys(c) - sg(3)) / sg(5), nd, alg)
                Next
            Next
            Return RasterFile.Create(sOut, w, h, gt, sWkt, values, nd, src.DataType)
        End Function

        ''' <summary>
        ''' The value at fractional column fx and row fy (cell centres at .5). Bilinear weighs the
        ''' four cell centres around the point, over the valid ones only.
        ''' </summary>
        Private Function SampleAt(ByVal v As Double(), ByVal w As Integer, ByVal h As Integer, ByVal fx As Double, ByVal fy As Double,
                                  ByVal nd As Double, ByVal alg As PelmeVik.RasterResampleFunction) As Double
            ' Written this way round so that NaN and infinite positions fall outside too.
            If Not (fx >= 0 AndAlso fx < w AndAlso fy >= 0 AndAlso fy < h) Then Return nd
            If alg <> PelmeVik.RasterResampleFunction.Bilinear Then Return v(CInt(Math.Floor(fy)) * w + CInt(Math.Floor(fx)))
            Dim x0 As Integer = CInt(Math.Floor(fx - 0.5)), y0 As Integer = CInt(Math.Floor(fy - 0.5))
            Dim ax As Double = fx - 0.5 - x0, ay As Double = fy - 0.5 - y0
            Dim sum As Double = 0, wsum As Double = 0
            For j As Integer = 0 To 1
                For i As Integer = 0 To 1
                    Dim xx As Integer = x0 + i, yy As Integer = y0 + j
                    If xx < 0 OrElse yy < 0 OrElse xx >= w OrElse yy >= h Then Continue For
                    If v(yy * w + xx) = nd Then Continue For
                    Dim wt As Double = If(i = 0, 1 - ax, ax) * If(j = 0, 1 - ay, ay)
                    sum += wt * v(yy * w + xx)
                    wsum += wt
                Next
            Next
            If wsum = 0 Then Return nd
            Return sum / wsum
        End Function

        ''' <summary>
        ''' Runs a kernel over every cell of band 1 (read as Single) and writes the results like
        ''' the source, in dataType, with the source's no-data value.
        ''' </summary>
        Private Function ApplyKernel(ByVal src As RasterFile, ByVal sOut As String, ByVal kernelList As List(Of IndexPair),
                                     ByVal kernel As CallbackHolder.ResampleCallback, ByVal dataType As OSGeo.GDAL.DataType) As RasterFile
            Dim w As Integer = src.Width, h As Integer = src.Height
            Dim inData(w * h - 1) As Single
            src.Bands(0).Band.ReadRaster(0, 0, w, h, inData, w, h, 0, 0)
            Dim nd As Double? = src.NoData(1)
            Dim inNoData As Double = If(nd, GridConstants.OutNoData)
            Dim values(w * h - 1) As Double
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    values(y * w + x) = kernel(x, y, inData, w, h, src.GeoTransform(1), kernelList, inNoData, inNoData)
                Next
            Next
            Return RasterFile.CreateLike(sOut, src, values, nd, dataType)
        End Function

        ''' <summary>
        ''' The mean of the valid cells at the kernel's offsets from (x, y); no-data on no-data.
        ''' </summary>
        Private Function KernelMean(ByVal x As Integer, ByVal y As Integer, ByRef inData As Single(), ByVal blockW As Integer,
                                    ByVal blockH As Integer, ByVal dCellSize As Double, ByVal kernelList As List(Of IndexPair),
                                    ByVal inNodata As Double, ByVal outNoData As Double) As Double
            If inData(y * blockW + x) = CSng(inNodata) Then Return outNoData
            Dim sum As Double = 0
            Dim n As Integer = 0
            For Each p As IndexPair In kernelList
                Dim xx As Integer = x + p.First, yy As Integer = y + p.Second
                If xx < 0 OrElse yy < 0 OrElse xx >= blockW OrElse yy >= blockH Then Continue For
                If inData(yy * blockW + xx) = CSng(inNodata) Then Continue For
                sum += inData(yy * blockW + xx)
                n += 1
            Next
            Return sum / n
        End Function

        ''' <summary>
        ''' The value held by more than half of the kernel's offsets (off-raster and no-data cells
        ''' hold none), else the cell's own value; no-data on no-data.
        ''' </summary>
        Private Function KernelMajority(ByVal x As Integer, ByVal y As Integer, ByRef inData As Single(), ByVal blockW As Integer,
                                        ByVal blockH As Integer, ByVal dCellSize As Double, ByVal kernelList As List(Of IndexPair),
                                        ByVal inNodata As Double, ByVal outNoData As Double) As Double
            Dim own As Single = inData(y * blockW + x)
            If own = CSng(inNodata) Then Return outNoData
            Dim counts As New Dictionary(Of Single, Integer)
            For Each p As IndexPair In kernelList
                Dim xx As Integer = x + p.First, yy As Integer = y + p.Second
                If xx < 0 OrElse yy < 0 OrElse xx >= blockW OrElse yy >= blockH Then Continue For
                Dim v As Single = inData(yy * blockW + xx)
                If v = CSng(inNodata) Then Continue For
                counts(v) = If(counts.ContainsKey(v), counts(v), 0) + 1
            Next
            For Each kv As KeyValuePair(Of Single, Integer) In counts
                If 2 * kv.Value > kernelList.Count Then Return kv.Key
            Next
            Return own
        End Function
#End Region

#Region "Reclassification, cell values, polygons, slope, aspect, hillshade"
        ''' <summary>
        ''' The no-data value of the raster's first band, or -9999 when it has none: the no-data value
        ''' of the outputs made from it.
        ''' </summary>
        Friend Function TerrainNoData(ByVal raster As RasterFile) As Double
            Dim nd As Double? = raster.NoData(1)
            Return If(nd.HasValue, nd.Value, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' The value of the cell that holds (x, y), from the band's values read row by row from the
        ''' top; NaN outside the raster and on no-data cells.
        ''' </summary>
        Friend Function TerrainCellValue(ByVal raster As RasterFile, ByVal values As Double(), ByVal x As Double, ByVal y As Double) As Double
            Dim i As Integer = FlowLookup.CellAt(raster, x, y)
            If i < 0 Then Return Double.NaN
            Dim v As Double = values(i)
            Dim nd As Double? = raster.NoData(1)
            If nd.HasValue AndAlso v = nd.Value Then Return Double.NaN
            Return v
        End Function

        ''' <summary>
        ''' A new raster at sOut where each cell takes the new value of the first range that holds it
        ''' (single values first, then the spans by their low end). A cell no range holds becomes
        ''' no-data when bNoData is True and keeps its value otherwise; no-data stays no-data.
        ''' Nothing when there are no ranges.
        ''' </summary>
        Friend Function ReclassRasterByRanges(ByVal raster As RasterFile, ByVal sOut As String, ByVal bins As IntervalCollection,
                                              ByVal bNoData As Boolean) As RasterFile
            If bins.Entries.Count = 0 Then Return Nothing
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim outNd As Double = TerrainNoData(raster)
            For i As Integer = 0 To values.Length - 1
                If nd.HasValue AndAlso values(i) = nd.Value Then values(i) = outNd : Continue For
                Dim hit As RangeEntry = Nothing
                For Each entry As RangeEntry In bins.Entries
                    If values(i) >= entry.Low AndAlso values(i) <= entry.High Then hit = entry : Exit For
                Next
                If hit IsNot Nothing Then
                    values(i) = hit.FillValue
                ElseIf bNoData Then
                    values(i) = outNd
                End If
            Next
            Return RasterFile.CreateLike(sOut, raster, values, outNd)
        End Function

        ''' <summary>
        ''' Writes the value of the cell under each feature's (first) point into the field sField,
        ''' which is made (Real) when the layer lacks it. Points outside the raster or on no-data get
        ''' the raster's no-data value. False when the field cannot be made or a feature not written.
        ''' </summary>
        Friend Function ExtractRasterCellValue(ByVal layer As OgrLayerInfo, ByVal raster As RasterFile, ByVal sField As String) As Boolean
            Dim lyr As OSGeo.OGR.Layer = layer.Layer
            If lyr.GetLayerDefn().GetFieldIndex(sField) < 0 Then
                If lyr.CreateField(New OSGeo.OGR.FieldDefn(sField, OSGeo.OGR.FieldType.OFTReal), 1) <> 0 Then Return False
            End If
            Dim values As Double() = raster.ReadValues(1)
            Dim outNd As Double = TerrainNoData(raster)
            lyr.ResetReading()
            Dim f As OSGeo.OGR.Feature = lyr.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                Dim v As Double = Double.NaN
                If g IsNot Nothing Then v = TerrainCellValue(raster, values, g.GetX(0), g.GetY(0))
                f.SetField(sField, If(Double.IsNaN(v), outNd, v))
                If lyr.SetFeature(f) <> 0 Then Return False
                f.Dispose()
                f = lyr.GetNextFeature()
            End While
            Return True
        End Function

        ''' <summary>
        ''' A new polygon layer at sOut of the connected cells (edges touching) of one value, with the
        ''' value in the field Value (Integer, Real for floating point rasters); no-data cells make no
        ''' polygon. The layer is held open. Nothing when it cannot be made.
        ''' </summary>
        Friend Function RasterToPolygons(ByVal raster As RasterFile, ByVal sOut As String) As OgrLayerInfo
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOut, raster.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbPolygon, 0) Then Return Nothing
            Dim bFloat As Boolean = raster.DataType = OSGeo.GDAL.DataType.GDT_Float32 OrElse raster.DataType = OSGeo.GDAL.DataType.GDT_Float64
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn("Value", If(bFloat, OSGeo.OGR.FieldType.OFTReal, OSGeo.OGR.FieldType.OFTInteger)), 1)
            Dim band As OSGeo.GDAL.Band = raster.Bands(0).Band
            Dim iErr As Integer
            If bFloat Then
                iErr = OSGeo.GDAL.Gdal.FPolygonize(band, band.GetMaskBand(), info.Layer, 0, Nothing)
            Else
                iErr = OSGeo.GDAL.Gdal.Polygonize(band, band.GetMaskBand(), info.Layer, 0, Nothing)
            End If
            If iErr <> 0 Then
                info.DeleteDataSource()
                Return Nothing
            End If
            Return info
        End Function

        ''' <summary>
        ''' Slope of the surface (GDAL's DEM slope, Horn's 3 x 3 method) in degrees, or in percent
        ''' when bDegrees is False. Edge cells are worked out too, their missing neighbours carried on
        ''' from the cells there are; no-data stays no-data.
        ''' </summary>
        Friend Function SlopeRasterToDisk(ByVal raster As RasterFile, ByVal sOut As String, ByVal bDegrees As Boolean) As RasterFile
            Return TerrainDerivative(raster, sOut, "slope", If(bDegrees, New String() {}, New String() {"-p"}))
        End Function

        ''' <summary>
        ''' Aspect in degrees clockwise from north (0 to 360), the direction the slope faces; flat
        ''' cells get no-data (GDAL's DEM aspect, -9999).
        ''' </summary>
        Friend Function AspectRasterToDisk(ByVal raster As RasterFile, ByVal sOut As String) As RasterFile
            Return TerrainDerivative(raster, sOut, "aspect", New String() {})
        End Function

        ''' <summary>
        ''' Hillshade (0 to 255, Byte) lit from the azimuth dAz (degrees clockwise from north) at the
        ''' altitude dAlt (degrees above the horizon).
        ''' </summary>
        Friend Function HillShadeRasterToDisk(ByVal raster As RasterFile, ByVal sOut As String, ByVal dAz As Double, ByVal dAlt As Double) As RasterFile
            Return TerrainDerivative(raster, sOut, "hillshade", New String() {"-az", dAz.ToString(Globalization.CultureInfo.InvariantCulture),
                                                                              "-alt", dAlt.ToString(Globalization.CultureInfo.InvariantCulture)})
        End Function

        ''' <summary>
        ''' Runs GDAL's DEM processing of band 1 into a GeoTIFF at sOut (edges computed too) and opens it.
        ''' </summary>
        Private Function TerrainDerivative(ByVal raster As RasterFile, ByVal sOut As String, ByVal sProcessing As String, ByVal options As String()) As RasterFile
            Dim args As New List(Of String) From {"-of", "GTiff", "-b", "1", "-compute_edges"}
            args.AddRange(options)
            Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.DEMProcessing(sOut, raster.Dataset, sProcessing, args.ToArray())
            If ds Is Nothing Then Return Nothing
            ds.Dispose()
            Return New RasterFile(sOut)
        End Function
#End Region

#Region "Volume, cut and fill, plan curvature"
        ''' <summary>
        ''' A new raster at sOut of the volume of each cell between the surface and a reference: the
        ''' level dLevel, or the after raster's cell under the cell's centre when one is given (then
        ''' dLevel is not read). The volume is (z - reference) x cell area, so positive above the
        ''' reference; sOption "Above" keeps only the volume above (others 0), "Below" only the volume
        ''' below (as positive values), any other name both. The totals above and below go into the
        ''' metadata items VOLUME_ABOVE and VOLUME_BELOW and to the analyst.
        ''' </summary>
        Friend Function RasterVolume(ByVal raster As RasterFile, ByVal sOut As String, ByVal sOption As String,
                                     ByVal dLevel As Double, ByVal after As RasterFile) As RasterFile
            Dim values As Double() = raster.ReadValues(1)
            Dim afterValues As Double() = If(after Is Nothing, Nothing, after.ReadValues(1))
            Dim nd As Double? = raster.NoData(1)
            Dim outNd As Double = TerrainNoData(raster)
            Dim gt As Double() = raster.GeoTransform
            Dim dArea As Double = Math.Abs(gt(1) * gt(5))
            Dim dAbove As Double = 0
            Dim dBelow As Double = 0
            For i As Integer = 0 To values.Length - 1
                If nd.HasValue AndAlso values(i) = nd.Value Then values(i) = outNd : Continue For
                Dim dRef As Double = dLevel
                If after IsNot Nothing Then
                    dRef = TerrainCellValue(after, afterValues, gt(0) + (i Mod raster.Width + 0.5) * gt(1), gt(3) + (i \ raster.Width + 0.5) * gt(5))
                    If Double.IsNaN(dRef) Then values(i) = outNd : Continue For
                End If
                Dim dVol As Double = (values(i) - dRef) * dArea
                If dVol > 0 Then dAbove += dVol Else dBelow -= dVol
                Select Case sOption.ToUpperInvariant()
                    Case "ABOVE" : values(i) = Math.Max(dVol, 0)
                    Case "BELOW" : values(i) = Math.Max(-dVol, 0)
                    Case Else : values(i) = dVol
                End Select
            Next
            Return TerrainWithTotals(RasterFile.CreateLike(sOut, raster, values, outNd), "VOLUME_ABOVE", dAbove, "VOLUME_BELOW", dBelow)
        End Function

        ''' <summary>
        ''' A new raster at sOut of the cut (positive) or fill (negative) depth of each cell: its
        ''' height minus the level (field sElField) of the nearest point of the layer. The total cut
        ''' and fill volumes (depth x cell area) go into the metadata items CUT and FILL and to the
        ''' analyst. Nothing when the layer gives no point.
        ''' </summary>
        Friend Function RasterCutFill(ByVal raster As RasterFile, ByVal sOut As String, ByVal points As OgrLayerInfo,
                                      ByVal sElField As String) As RasterFile
            Dim pts As New List(Of Double())
            points.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = points.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                If g IsNot Nothing Then pts.Add(New Double() {g.GetX(0), g.GetY(0), f.GetFieldAsDouble(sElField)})
                f.Dispose()
                f = points.Layer.GetNextFeature()
            End While
            If pts.Count = 0 Then Return Nothing
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim outNd As Double = TerrainNoData(raster)
            Dim gt As Double() = raster.GeoTransform
            Dim dArea As Double = Math.Abs(gt(1) * gt(5))
            Dim dCut As Double = 0
            Dim dFill As Double = 0
            For i As Integer = 0 To values.Length - 1
                If nd.HasValue AndAlso values(i) = nd.Value Then values(i) = outNd : Continue For
                Dim x As Double = gt(0) + (i Mod raster.Width + 0.5) * gt(1)
                Dim y As Double = gt(3) + (i \ raster.Width + 0.5) * gt(5)
                Dim nearest As Double() = pts(0)
                For Each p As Double() In pts
                    If (p(0) - x) ^ 2 + (p(1) - y) ^ 2 < (nearest(0) - x) ^ 2 + (nearest(1) - y) ^ 2 Then nearest = p
                Next
                values(i) -= nearest(2)
                If values(i) > 0 Then dCut += values(i) * dArea Else dFill -= values(i) * dArea
            Next
            Return TerrainWithTotals(RasterFile.CreateLike(sOut, raster, values, outNd), "CUT", dCut, "FILL", dFill)
        End Function

        ''' <summary>
        ''' Writes two totals into the raster's metadata and tells them to the analyst.
        ''' </summary>
        Private Function TerrainWithTotals(ByVal result As RasterFile, ByVal sName1 As String, ByVal d1 As Double,
                                           ByVal sName2 As String, ByVal d2 As Double) As RasterFile
            If result Is Nothing Then Return Nothing
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            result.Dataset.SetMetadataItem(sName1, d1.ToString("R", ci), "")
            result.Dataset.SetMetadataItem(sName2, d2.ToString("R", ci), "")
            Win32Helper.ShowMessage(sName1 & " " & d1.ToString(ci) & ", " & sName2 & " " & d2.ToString(ci), "", False)
            Return result
        End Function

        ''' <summary>
        ''' A new raster at sOut of the plan curvature (across the slope, in 1/100 z units per distance
        ''' unit; positive where the surface is convex across the slope, as on a ridge, negative where
        ''' concave, as in a valley) by Zevenbergen and Thorne's 3 x 3 method; 0 on flat cells. Edge and no-data neighbours take the centre
        ''' cell's height. sOption names the curvature: "Plan" (any case); Nothing for another name.
        ''' </summary>
        Friend Function PlanCurvature(ByVal raster As RasterFile, ByVal sOut As String, ByVal sOption As String) As RasterFile
            If Not String.Equals(sOption, "Plan", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim w As Integer = raster.Width
            Dim h As Integer = raster.Height
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim outNd As Double = TerrainNoData(raster)
            Dim dL As Double = Math.Abs(raster.GeoTransform(1))
            Dim result(values.Length - 1) As Double
            For r As Integer = 0 To h - 1
                For c As Integer = 0 To w - 1
                    Dim z5 As Double = values(r * w + c)
                    If nd.HasValue AndAlso z5 = nd.Value Then result(r * w + c) = outNd : Continue For
                    ' z(dr, dc): the neighbour's height, or the centre's off the edge or on no-data.
                    Dim z = Function(dr As Integer, dc As Integer) As Double
                                Dim rr As Integer = r + dr
                                Dim cc As Integer = c + dc
                                If rr < 0 OrElse cc < 0 OrElse rr >= h OrElse cc >= w Then Return z5
                                Dim v As Double = values(rr * w + cc)
                                If nd.HasValue AndAlso v = nd.Value Then Return z5
                                Return v
                            End Function
                    Dim dD As Double = ((z(0, -1) + z(0, 1)) / 2 - z5) / (dL * dL)
                    Dim dE As Double = ((z(-1, 0) + z(1, 0)) / 2 - z5) / (dL * dL)
                    Dim dF As Double = (-z(-1, -1) + z(-1, 1) + z(1, -1) - z(1, 1)) / (4 * dL * dL)
                    Dim dG As Double = (-z(0, -1) + z(0, 1)) / (2 * dL)
                    Dim dH As Double = (z(-1, 0) - z(1, 0)) / (2 * dL)
                    If dG = 0 AndAlso dH = 0 Then
                        result(r * w + c) = 0
                    Else
                        result(r * w + c) = -200 * (dD * dH * dH + dE * dG * dG - dF * dG * dH) / (dG * dG + dH * dH)
                    End If
                Next
            Next
            Return RasterFile.CreateLike(sOut, raster, result, outNd)
        End Function
#End Region

#Region "Profile and general curvature"
        ''' <summary>
        ''' Profile or general curvature (sKind "Profile" or "General", in any case; Nothing for any
        ''' other) of an elevation raster, from the 3 x 3 window of each cell (Zevenbergen and
        ''' Thorne, z1 top left to z9 bottom right, L the cell size): D = ((z4 + z6) / 2 - z5) / L^2,
        ''' E = ((z2 + z8) / 2 - z5) / L^2, F = (z3 + z7 - z1 - z9) / (4 L^2), G = (z6 - z4) / (2 L),
        ''' H = (z2 - z8) / (2 L). General: -2 (D + E) * 100. Profile, in the direction of maximum
        ''' slope: -2 (D G^2 + E H^2 + F G H) / (G^2 + H^2) * 100, 0 where flat. Both are positive
        ''' where the surface is convex upward. Cells at the edge of the grid or of the data get no
        ''' data (-9999).
        ''' </summary>
        Friend Function Curvature(ByVal raster As RasterFile, ByVal sOutPath As String, ByVal sKind As String) As RasterFile
            Dim bProfile As Boolean = String.Equals(sKind, "Profile", StringComparison.OrdinalIgnoreCase)
            If Not bProfile AndAlso Not String.Equals(sKind, "General", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim w As Integer = raster.Width
            Dim h As Integer = raster.Height
            Dim L As Double = raster.GeoTransform(1)
            Dim z As Double() = GridConstants.ReadGrid(raster)
            Dim values(z.Length - 1) As Double
            For i As Integer = 0 To z.Length - 1
                values(i) = Double.NaN
                Dim r As Integer = i \ w
                Dim c As Integer = i Mod w
                If r = 0 OrElse c = 0 OrElse r = h - 1 OrElse c = w - 1 Then Continue For
                Dim zz(8) As Double
                Dim bGap As Boolean = False
                For j As Integer = 0 To 8
                    zz(j) = z((r + j \ 3 - 1) * w + c + j Mod 3 - 1)
                    If Double.IsNaN(zz(j)) Then bGap = True
                Next
                If bGap Then Continue For
                Dim D As Double = ((zz(3) + zz(5)) / 2 - zz(4)) / (L * L)
                Dim E As Double = ((zz(1) + zz(7)) / 2 - zz(4)) / (L * L)
                Dim F As Double = (zz(2) + zz(6) - zz(0) - zz(8)) / (4 * L * L)
                Dim G As Double = (zz(5) - zz(3)) / (2 * L)
                Dim H2 As Double = (zz(1) - zz(7)) / (2 * L)
                If Not bProfile Then
                    values(i) = -2 * (D + E) * 100
                ElseIf G * G + H2 * H2 = 0 Then
                    values(i) = 0
                Else
                    values(i) = -2 * (D * G * G + E * H2 * H2 + F * G * H2) / (G * G + H2 * H2) * 100
                End If
            Next
            Return GridConstants.WriteGrid(sOutPath, w, h, raster.GeoTransform, raster.Dataset.GetProjectionRef(), values)
        End Function
#End Region

#Region "Focal and point statistics"
        ''' <summary>
        ''' The values with data in the window of iSize cells across (iSize \ 2 each way) around
        ''' cell (c, r): a square, or a circle when sShape is "Circle".
        ''' </summary>
        Private Function WindowValues(ByVal values As Double(), ByVal nd As Double?, ByVal w As Integer, ByVal h As Integer,
                                      ByVal c As Integer, ByVal r As Integer, ByVal sShape As String, ByVal iSize As Integer) As List(Of Double)
            Dim half As Integer = iSize \ 2
            Dim circle As Boolean = String.Equals(sShape, "Circle", StringComparison.OrdinalIgnoreCase)
            Dim found As New List(Of Double)
            For dr As Integer = -half To half
                For dc As Integer = -half To half
                    If circle AndAlso dc * dc + dr * dr > half * half Then Continue For
                    If c + dc < 0 OrElse c + dc >= w OrElse r + dr < 0 OrElse r + dr >= h Then Continue For
                    Dim v As Double = values((r + dr) * w + c + dc)
                    If Not Double.IsNaN(v) AndAlso Not (nd.HasValue AndAlso v = nd.Value) Then found.Add(v)
                Next
            Next
            Return found
        End Function

        ''' <summary>
        ''' The statistic named (Mean, Minimum, Maximum, Sum, Range or Std, the population standard
        ''' deviation) of values, at least one; NaN for another name.
        ''' </summary>
        Private Function Statistic(ByVal values As List(Of Double), ByVal sStat As String) As Double
            Select Case sStat.ToLowerInvariant()
                Case "mean" : Return values.Average()
                Case "minimum" : Return values.Min()
                Case "maximum" : Return values.Max()
                Case "sum" : Return values.Sum()
                Case "range" : Return values.Max() - values.Min()
                Case "std"
                    Dim m As Double = values.Average()
                    Return Math.Sqrt(values.Sum(Function(v) (v - m) * (v - m)) / values.Count)
                Case Else : Return Double.NaN
            End Select
        End Function

        ''' <summary>
        ''' Each cell with data takes the statistic sStatsType (see Statistic) of the cells with data
        ''' in its window of sNeighborhoodType (Square, or Circle) and iSize cells across; cells
        ''' without data stay -9999. Float32. Nothing for an unknown statistic or iSize below 1.
        ''' </summary>
        Friend Function FocalStatistics(ByVal inRaster As RasterFile, ByVal sRasterOut As String, ByVal sStatsType As String,
                                        ByVal sNeighborhoodType As String, ByVal iSize As Integer) As RasterFile
            If iSize < 1 OrElse Double.IsNaN(Statistic(New List(Of Double) From {0}, sStatsType)) Then Return Nothing
            Dim w As Integer = inRaster.Width, h As Integer = inRaster.Height
            Dim values As Double() = inRaster.ReadValues(1)
            Dim nd As Double? = inRaster.NoData(1)
            Dim out(values.Length - 1) As Double
            For i As Integer = 0 To values.Length - 1
                out(i) = GridConstants.OutNoData
                If Double.IsNaN(values(i)) OrElse (nd.HasValue AndAlso values(i) = nd.Value) Then Continue For
                out(i) = Statistic(WindowValues(values, nd, w, h, i Mod w, i \ w, sNeighborhoodType, iSize), sStatsType)
            Next
            Return RasterFile.CreateLike(sRasterOut, inRaster, out, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' A copy of the point layer at sLayerOut (its fields and points) with the fields sPrefix +
        ''' COUNT, MIN, MAX, MEAN and STD: the cells with data in the window of sKernelType (Square, or
        ''' Circle) and iSize cells across around the cell under each point. The statistics stay
        ''' unset where the count is 0. Left open; Nothing when it cannot be made.
        ''' </summary>
        Friend Function PointStatistics(ByVal layerIn As OgrLayerInfo, ByVal raster As RasterFile, ByVal sLayerOut As String,
                                        ByVal sKernelType As String, ByVal iSize As Integer, ByVal sPrefix As String) As OgrLayerInfo
            Dim w As Integer = raster.Width, h As Integer = raster.Height
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim ct As OSGeo.OSR.CoordinateTransformation = ToRasterReference(layerIn, raster)
            Dim info As OgrLayerInfo = TinOperations.NewLayerLike(layerIn, sLayerOut, layerIn.Layer.GetGeomType())
            If info Is Nothing Then Return Nothing
            Dim names As String() = {"COUNT", "MIN", "MAX", "MEAN", "STD"}
            For Each name As String In names
                info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sPrefix + name, If(name = "COUNT", OSGeo.OGR.FieldType.OFTInteger, OSGeo.OGR.FieldType.OFTReal)), 1)
            Next
            layerIn.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layerIn.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim o As OSGeo.OGR.Feature = DensityRasterBuilder.CopyFeature(f, info, f.GetGeometryRef())
                Dim p As OSGeo.OGR.Geometry = ZoneGeometry(f, ct)
                Dim i As Integer = FlowLookup.CellAt(raster, p.GetX(0), p.GetY(0))
                Dim found As New List(Of Double)
                If i >= 0 Then found = WindowValues(values, nd, w, h, i Mod w, i \ w, sKernelType, iSize)
                o.SetField(sPrefix + "COUNT", found.Count)
                If found.Count > 0 Then
                    o.SetField(sPrefix + "MIN", Statistic(found, "Minimum"))
                    o.SetField(sPrefix + "MAX", Statistic(found, "Maximum"))
                    o.SetField(sPrefix + "MEAN", Statistic(found, "Mean"))
                    o.SetField(sPrefix + "STD", Statistic(found, "Std"))
                End If
                info.Layer.CreateFeature(o)
                o.Dispose()
                f.Dispose()
                f = layerIn.Layer.GetNextFeature()
            End While
            Return info
        End Function
#End Region

#Region "Zonal statistics"
        ''' <summary>
        ''' A copy of the zone polygons with their fields and, per zone, the count, minimum, maximum,
        ''' mean, population standard deviation and sum of the raster cells whose centres lie inside
        ''' it (no-data cells left out), in fields named sPrefix followed by COUNT, MIN, MAX, MEAN,
        ''' STD and SUM. A zone without cells has COUNT 0 and the others unset.
        ''' </summary>
        Friend Function ZonalStatistics(ByVal oZones As OgrLayerInfo, ByVal sLayerOut As String, ByVal oRaster As RasterFile,
                                        ByVal sPrefix As String) As OgrLayerInfo
            Dim outInfo As OgrLayerInfo = DensityRasterBuilder.NewLayerLike(oZones, sLayerOut, oZones.Layer.GetGeomType())
            If outInfo Is Nothing Then Return Nothing
            Dim names As String() = {"COUNT", "MIN", "MAX", "MEAN", "STD", "SUM"}
            For Each sName As String In names
                outInfo.Layer.CreateField(New OSGeo.OGR.FieldDefn(sPrefix & sName, OSGeo.OGR.FieldType.OFTReal), 1)
            Next
            Dim values As Double() = oRaster.ReadValues()
            Dim noData As Double? = oRaster.NoData()
            Dim ct As OSGeo.OSR.CoordinateTransformation = ToRasterReference(oZones, oRaster)
            oZones.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oZones.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim n As Integer = 0
                Dim dSum As Double = 0
                Dim dSquares As Double = 0
                Dim dMin As Double = Double.MaxValue
                Dim dMax As Double = Double.MinValue
                For Each i As Integer In CellsInside(oRaster, ZoneGeometry(f, ct))
                    Dim v As Double = values(i)
                    If Double.IsNaN(v) OrElse (noData.HasValue AndAlso v = noData.Value) Then Continue For
                    n += 1
                    dSum += v
                    dSquares += v * v
                    dMin = Math.Min(dMin, v)
                    dMax = Math.Max(dMax, v)
                Next
                Dim outF As OSGeo.OGR.Feature = DensityRasterBuilder.CopyFeature(f, outInfo, f.GetGeometryRef())
                outF.SetField(sPrefix & "COUNT", CDbl(n))
                If n > 0 Then
                    Dim dMean As Double = dSum / n
                    outF.SetField(sPrefix & "MIN", dMin)
                    outF.SetField(sPrefix & "MAX", dMax)
                    outF.SetField(sPrefix & "MEAN", dMean)
                    outF.SetField(sPrefix & "STD", Math.Sqrt(Math.Max(0, dSquares / n - dMean * dMean)))
                    outF.SetField(sPrefix & "SUM", dSum)
                End If
                outInfo.Layer.CreateFeature(outF)
                outF.Dispose()
                f.Dispose()
                f = oZones.Layer.GetNextFeature()
            End While
            Return outInfo
        End Function

        ''' <summary>
        ''' A point Z layer, in the raster's spatial reference, of the lowest and highest cell of
        ''' each zone (the first in reading order on ties) at the cell centre with the cell value as
        ''' Z, with fields ZONE (the zone's feature id), TYPE (MIN or MAX) and VALUE. sOption "Min"
        ''' or "Max" writes only that one; any other writes both.
        ''' </summary>
        Friend Function ZonalMinMaxPoints(ByVal oZones As OgrLayerInfo, ByVal sLayerOut As String, ByVal oRaster As RasterFile,
                                          ByVal sOption As String) As OgrLayerInfo
            Dim outInfo As New OgrLayerInfo()
            If Not outInfo.CreateLayer(sLayerOut, oRaster.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbPoint25D, 0) Then Return Nothing
            outInfo.Layer.CreateField(New OSGeo.OGR.FieldDefn("ZONE", OSGeo.OGR.FieldType.OFTInteger), 1)
            outInfo.Layer.CreateField(New OSGeo.OGR.FieldDefn("TYPE", OSGeo.OGR.FieldType.OFTString), 1)
            outInfo.Layer.CreateField(New OSGeo.OGR.FieldDefn("VALUE", OSGeo.OGR.FieldType.OFTReal), 1)
            Dim bMin As Boolean = Not String.Equals(sOption, "Max", StringComparison.OrdinalIgnoreCase)
            Dim bMax As Boolean = Not String.Equals(sOption, "Min", StringComparison.OrdinalIgnoreCase)
            Dim values As Double() = oRaster.ReadValues()
            Dim noData As Double? = oRaster.NoData()
            Dim ct As OSGeo.OSR.CoordinateTransformation = ToRasterReference(oZones, oRaster)
            oZones.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oZones.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim iLow As Integer = -1
                Dim iHigh As Integer = -1
                For Each i As Integer In CellsInside(oRaster, ZoneGeometry(f, ct))
                    Dim v As Double = values(i)
                    If Double.IsNaN(v) OrElse (noData.HasValue AndAlso v = noData.Value) Then Continue For
                    If iLow < 0 OrElse v < values(iLow) Then iLow = i
                    If iHigh < 0 OrElse v > values(iHigh) Then iHigh = i
                Next
                If iLow >= 0 AndAlso bMin Then WriteCellPoint(outInfo, oRaster, iLow, values(iLow), CInt(f.GetFID()), "MIN")
                If iHigh >= 0 AndAlso bMax Then WriteCellPoint(outInfo, oRaster, iHigh, values(iHigh), CInt(f.GetFID()), "MAX")
                f.Dispose()
                f = oZones.Layer.GetNextFeature()
            End While
            Return outInfo
        End Function

        Private Sub WriteCellPoint(ByVal outInfo As OgrLayerInfo, ByVal oRaster As RasterFile, ByVal iCell As Integer, ByVal dValue As Double,
                                   ByVal iZone As Integer, ByVal sType As String)
            Dim gt As Double() = oRaster.GeoTransform
            Dim pt As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint25D)
            pt.AddPoint(gt(0) + (iCell Mod oRaster.Width + 0.5) * gt(1), gt(3) + (iCell \ oRaster.Width + 0.5) * gt(5), dValue)
            TinOperations.AddFeature(outInfo, pt, New Dictionary(Of String, Object) From {{"ZONE", iZone}, {"TYPE", sType}, {"VALUE", dValue}})
            pt.Dispose()
        End Sub
#End Region

    End Module
End Namespace
