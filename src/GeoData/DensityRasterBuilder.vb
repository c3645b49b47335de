Namespace GeoData
    ''' <summary>
    ''' Rasters built from vector features, and the vector Z tools.
    ''' </summary>
    Friend Module DensityRasterBuilder
#Region "Features, contours and points to rasters"
        ''' <summary>
        ''' Burns the features into a new raster of square cells of dCellSize over oOutExtent, each
        ''' cell taking the value (oFC.FieldName) of the feature burnt last; features are burnt in
        ''' the order of sPriorityField's values, the highest last, so it wins a shared cell.
        ''' Polygons take the cells whose centres they hold, points their cell, lines one cell per
        ''' step, or every cell they touch when bThick. Cells without a feature are no-data.
        ''' </summary>
        Friend Function RasterizeFeatures(ByVal oFC As OgrLayerInfo, ByVal sOutRasterName As String, ByVal dCellSize As Double,
                                          ByVal oOutExtent As BoundingBox, ByVal sPriorityField As String, ByVal bThick As Boolean) As RasterFile
            Dim iCols, iRows As Integer
            Dim gt As Double() = RasterOperations.GridOver(oOutExtent, dCellSize, iCols, iRows, 0.000000001)
            Dim items As New List(Of Tuple(Of Double, OSGeo.OGR.Geometry, Double))
            oFC.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oFC.Layer.GetNextFeature()
            While f IsNot Nothing
                If f.GetGeometryRef() IsNot Nothing Then
                    Dim dPriority As Double = If(sPriorityField <> "", f.GetFieldAsDouble(sPriorityField), 0)
                    Dim dValue As Double = If(oFC.FieldName <> "", f.GetFieldAsDouble(oFC.FieldName), 1)
                    items.Add(Tuple.Create(dPriority, f.GetGeometryRef().Clone(), dValue))
                End If
                f = oFC.Layer.GetNextFeature()
            End While
            ' OrderBy is stable: features of equal priority keep the layer's order.
            Dim ordered As List(Of Tuple(Of Double, OSGeo.OGR.Geometry, Double)) = items.OrderBy(Function(t) t.Item1).ToList()

            OSGeo.GDAL.Gdal.AllRegister()
            Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.GetDriverByName("MEM").Create("", iCols, iRows, 1, OSGeo.GDAL.DataType.GDT_Float64, Nothing)
            ds.SetGeoTransform(gt)
            Dim values(iCols * iRows - 1) As Double
            For i As Integer = 0 To values.Length - 1
                values(i) = GridConstants.OutNoData
            Next
            ds.GetRasterBand(1).WriteRaster(0, 0, iCols, iRows, values, iCols, iRows, 0, 0)
            ' Runs of features that burn the same way go to GDAL together, in priority order.
            Dim iStart As Integer = 0
            While iStart < ordered.Count
                Dim bTouched As Boolean = bThick AndAlso IsLine(ordered(iStart).Item2)
                Dim iEnd As Integer = iStart
                While iEnd + 1 < ordered.Count AndAlso (bThick AndAlso IsLine(ordered(iEnd + 1).Item2)) = bTouched
                    iEnd += 1
                End While
                Dim run As List(Of Tuple(Of Double, OSGeo.OGR.Geometry, Double)) = ordered.GetRange(iStart, iEnd - iStart + 1)
                OSGeo.GDAL.Gdal.RasterizeGeometries(ds, 1, run.Select(Function(t) t.Item2).ToArray(), run.Select(Function(t) t.Item3).ToArray(),
                                                    If(bTouched, New String() {"ALL_TOUCHED=TRUE"}, Nothing))
                iStart = iEnd + 1
            End While
            ds.GetRasterBand(1).ReadRaster(0, 0, iCols, iRows, values, iCols, iRows, 0, 0)
            ds.Dispose()
            Return RasterFile.Create(sOutRasterName, iCols, iRows, gt, oFC.Projection, values, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' Interpolates a surface from contour lines (their oFC.FieldName) onto a raster of cells of
        ''' dCellSize over the layer's extent. A cell centre at distance d1 from the nearest contour
        ''' (value z1) and d2 from the nearest contour of another value (z2) takes
        ''' (z1 * d2 + z2 * d1) / (d1 + d2), so the surface runs linearly between neighbouring
        ''' contours; z1 where no other value exists.
        ''' </summary>
        Friend Function RasterizeContours(ByVal oFC As OgrLayerInfo, ByVal sOutRasterName As String, ByVal dCellSize As Double) As RasterFile
            Dim iCols, iRows As Integer
            Dim gt As Double() = RasterOperations.GridOver(oFC.GetExtent(), dCellSize, iCols, iRows, 0.000000001)
            ' Each segment: x1, y1, x2, y2, value.
            Dim segs As New List(Of Double())
            For Each v As Tuple(Of OSGeo.OGR.Geometry, Double) In ReadGeometries(oFC)
                AddSegments(v.Item1, v.Item2, segs)
            Next
            Dim values(iCols * iRows - 1) As Double
            For r As Integer = 0 To iRows - 1
                For c As Integer = 0 To iCols - 1
                    Dim x As Double = gt(0) + (c + 0.5) * dCellSize
                    Dim y As Double = gt(3) - (r + 0.5) * dCellSize
                    Dim d1 As Double = Double.MaxValue, z1 As Double = GridConstants.OutNoData
                    For Each s As Double() In segs
                        Dim d As Double = SegmentDistance(x, y, s)
                        If d < d1 Then d1 = d : z1 = s(4)
                    Next
                    Dim d2 As Double = Double.MaxValue, z2 As Double = z1
                    For Each s As Double() In segs
                        If s(4) <> z1 Then
                            Dim d As Double = SegmentDistance(x, y, s)
                            If d < d2 Then d2 = d : z2 = s(4)
                        End If
                    Next
                    values(r * iCols + c) = If(d2 = Double.MaxValue OrElse d1 = 0, z1, (z1 * d2 + z2 * d1) / (d1 + d2))
                Next
            Next
            Return RasterFile.Create(sOutRasterName, iCols, iRows, gt, oFC.Projection, values, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' Inverse distance weighting of the features' vertices (their oFC.FieldName) onto a raster
        ''' of cells of dCellSize over the layer's extent: each cell centre takes the mean of the
        ''' iNumPoints nearest vertices (all when 0) within dCutoff (any distance when 0), weighted
        ''' by 1 / distance ^ dPower. A vertex on a centre gives its value; a centre with no vertex
        ''' within dCutoff is no-data.
        ''' </summary>
        Friend Function InterpolateIdw(ByVal oFC As OgrLayerInfo, ByVal sOutRasterName As String, ByVal dCellSize As Double,
                                       ByVal dPower As Double, ByVal iNumPoints As Integer, ByVal dCutoff As Double) As RasterFile
            Dim iCols, iRows As Integer
            Dim gt As Double() = RasterOperations.GridOver(oFC.GetExtent(), dCellSize, iCols, iRows, 0.000000001)
            ' Each point: x, y, value.
            Dim pts As New List(Of Double())
            For Each v As Tuple(Of OSGeo.OGR.Geometry, Double) In ReadGeometries(oFC)
                Dim segs As New List(Of Double())
                AddSegments(v.Item1, v.Item2, segs)
                Dim start As Double() = Nothing
                For Each s As Double() In segs
                    If start Is Nothing Then start = s
                    pts.Add(New Double() {s(0), s(1), s(4)})
                    ' A segment's end is the next one's start, so only the last end is added, and
                    ' not when it closes a ring on the part's first vertex.
                    If s(5) = 1 AndAlso (s(2) <> start(0) OrElse s(3) <> start(1)) Then pts.Add(New Double() {s(2), s(3), s(4)})
                    If s(5) = 1 Then start = Nothing
                Next
            Next
            Dim values(iCols * iRows - 1) As Double
            For r As Integer = 0 To iRows - 1
                For c As Integer = 0 To iCols - 1
                    Dim x As Double = gt(0) + (c + 0.5) * dCellSize
                    Dim y As Double = gt(3) - (r + 0.5) * dCellSize
                    Dim near As New List(Of Double())
                    For Each p As Double() In pts
                        Dim d As Double = Math.Sqrt((p(0) - x) ^ 2 + (p(1) - y) ^ 2)
                        If dCutoff <= 0 OrElse d <= dCutoff Then near.Add(New Double() {d, p(2)})
                    Next
                    near.Sort(Function(a, b) a(0).CompareTo(b(0)))
                    If iNumPoints > 0 AndAlso near.Count > iNumPoints Then near.RemoveRange(iNumPoints, near.Count - iNumPoints)
                    If near.Count = 0 Then
                        values(r * iCols + c) = GridConstants.OutNoData
                    ElseIf near(0)(0) = 0 Then
                        values(r * iCols + c) = near(0)(1)
                    Else
                        Dim dSum As Double = 0, dWeights As Double = 0
                        For Each n As Double() In near
                            dSum += n(1) / n(0) ^ dPower
                            dWeights += 1 / n(0) ^ dPower
                        Next
                        values(r * iCols + c) = dSum / dWeights
                    End If
                Next
            Next
            Return RasterFile.Create(sOutRasterName, iCols, iRows, gt, oFC.Projection, values, GridConstants.OutNoData)
        End Function

        Private Function IsLine(ByVal g As OSGeo.OGR.Geometry) As Boolean
            Dim t As Integer = (CInt(g.GetGeometryType()) And &H7FFFFFFF) Mod 1000
            Return t = OSGeo.OGR.wkbGeometryType.wkbLineString OrElse t = OSGeo.OGR.wkbGeometryType.wkbMultiLineString
        End Function

        ''' <summary>
        ''' Each feature's geometry with its value from oFC.FieldName.
        ''' </summary>
        Private Function ReadGeometries(ByVal oFC As OgrLayerInfo) As List(Of Tuple(Of OSGeo.OGR.Geometry, Double))
            Dim result As New List(Of Tuple(Of OSGeo.OGR.Geometry, Double))
            oFC.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oFC.Layer.GetNextFeature()
            While f IsNot Nothing
                If f.GetGeometryRef() IsNot Nothing Then result.Add(Tuple.Create(f.GetGeometryRef().Clone(), f.GetFieldAsDouble(oFC.FieldName)))
                f = oFC.Layer.GetNextFeature()
            End While
            Return result
        End Function

        ''' <summary>
        ''' Adds the geometry's segments as {x1, y1, x2, y2, value, 1 for a part's last segment}; a
        ''' point gives a segment of zero length.
        ''' </summary>
        Private Sub AddSegments(ByVal g As OSGeo.OGR.Geometry, ByVal dValue As Double, ByVal segs As List(Of Double()))
            If g.GetGeometryCount() > 0 Then
                For i As Integer = 0 To g.GetGeometryCount() - 1
                    AddSegments(g.GetGeometryRef(i), dValue, segs)
                Next
                Return
            End If
            Dim n As Integer = g.GetPointCount()
            If n = 1 Then segs.Add(New Double() {g.GetX(0), g.GetY(0), g.GetX(0), g.GetY(0), dValue, 0})
            For i As Integer = 0 To n - 2
                segs.Add(New Double() {g.GetX(i), g.GetY(i), g.GetX(i + 1), g.GetY(i + 1), dValue, If(i = n - 2, 1, 0)})
            Next
        End Sub

        ''' <summary>
        ''' The distance from (x, y) to the segment {x1, y1, x2, y2, ...}.
        ''' </summary>
        Private Function SegmentDistance(ByVal x As Double, ByVal y As Double, ByVal s As Double()) As Double
            Dim dx As Double = s(2) - s(0), dy As Double = s(3) - s(1)
            Dim t As Double = 0
            If dx <> 0 OrElse dy <> 0 Then t = Math.Max(0, Math.Min(1, ((x - s(0)) * dx + (y - s(1)) * dy) / (dx * dx + dy * dy)))
            Return Math.Sqrt((s(0) + t * dx - x) ^ 2 + (s(1) + t * dy - y) ^ 2)
        End Function
        ''' <summary>
        ''' A new 3D point layer at sOut of points along the features every dStep (from each line's
        ''' or ring's start, plus its end point; a point feature gives itself), each with Z from the
        ''' raster cell under it. Points off the raster or on no-data are left out. The layer is held
        ''' open. Nothing when dStep is not positive or the layer cannot be made.
        ''' </summary>
        Friend Function FeaturesTo3DPoints(ByVal features As OgrLayerInfo, ByVal sOut As String, ByVal raster As RasterFile,
                                           ByVal dStep As Double) As OgrLayerInfo
            If dStep <= 0 Then Return Nothing
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOut, features.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbPoint25D, 0) Then Return Nothing
            Dim values As Double() = raster.ReadValues(1)
            Dim xy As New List(Of Double())
            features.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = features.Layer.GetNextFeature()
            While f IsNot Nothing
                If f.GetGeometryRef() IsNot Nothing Then SamplePointsAlong(f.GetGeometryRef(), dStep, xy)
                f.Dispose()
                f = features.Layer.GetNextFeature()
            End While
            For Each p As Double() In xy
                Dim z As Double = RasterOperations.TerrainCellValue(raster, values, p(0), p(1))
                If Double.IsNaN(z) Then Continue For
                Dim pt As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint25D)
                pt.AddPoint(p(0), p(1), z)
                TinOperations.AddFeature(info, pt, Nothing)
            Next
            Return info
        End Function

        ''' <summary>
        ''' Adds to xy the points every dStep along each line or ring of the geometry (and its end
        ''' point), or the geometry's point.
        ''' </summary>
        Private Sub SamplePointsAlong(ByVal g As OSGeo.OGR.Geometry, ByVal dStep As Double, ByVal xy As List(Of Double()))
            If g.GetGeometryCount() > 0 Then
                For i As Integer = 0 To g.GetGeometryCount() - 1
                    SamplePointsAlong(g.GetGeometryRef(i), dStep, xy)
                Next
                Return
            End If
            Dim n As Integer = g.GetPointCount()
            If n = 0 Then Return
            xy.Add(New Double() {g.GetX(0), g.GetY(0)})
            Dim dNext As Double = dStep
            Dim dDone As Double = 0
            For i As Integer = 1 To n - 1
                Dim x0 As Double = g.GetX(i - 1)
                Dim y0 As Double = g.GetY(i - 1)
                Dim dLen As Double = Math.Sqrt((g.GetX(i) - x0) ^ 2 + (g.GetY(i) - y0) ^ 2)
                While dNext <= dDone + dLen
                    Dim t As Double = (dNext - dDone) / dLen
                    xy.Add(New Double() {x0 + t * (g.GetX(i) - x0), y0 + t * (g.GetY(i) - y0)})
                    dNext += dStep
                End While
                dDone += dLen
            Next
            If n > 1 AndAlso dNext - dStep < dDone Then xy.Add(New Double() {g.GetX(n - 1), g.GetY(n - 1)})
        End Sub
#End Region

#Region "Density"
        ''' <summary>
        ''' The density raster of the polygons over their extent, in cells of dCellSize and their
        ''' spatial reference. Each polygon's value (the field the layer was opened with) is spread
        ''' evenly over its area; a cell holds the value that falls within dRadius of its centre,
        ''' divided by that circle's area in square map units times dAreaFactor (area units per
        ''' square map unit).
        ''' </summary>
        Friend Function Build(ByVal oPolygons As OgrLayerInfo, ByVal sRasterOut As String, ByVal dCellSize As Double, ByVal dRadius As Double,
                              ByVal dAreaFactor As Double) As RasterFile
            Dim shapes As New List(Of OSGeo.OGR.Geometry)
            Dim weights As New List(Of Double)
            oPolygons.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oPolygons.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                If g IsNot Nothing AndAlso g.Area() > 0 Then
                    shapes.Add(g.Clone())
                    weights.Add(f.GetFieldAsDouble(oPolygons.FieldName) / g.Area())
                End If
                f.Dispose()
                f = oPolygons.Layer.GetNextFeature()
            End While
            Dim iWidth, iHeight As Integer
            Dim gt As Double() = RasterOperations.GridOver(oPolygons.GetExtent(), dCellSize, iWidth, iHeight)
            Dim values(iWidth * iHeight - 1) As Double
            Dim centre As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint)
            centre.AddPoint_2D(0, 0)
            For r As Integer = 0 To iHeight - 1
                For c As Integer = 0 To iWidth - 1
                    centre.SetPoint_2D(0, gt(0) + (c + 0.5) * dCellSize, gt(3) - (r + 0.5) * dCellSize)
                    Dim circle As OSGeo.OGR.Geometry = centre.Buffer(dRadius, 30)
                    Dim dSum As Double = 0
                    For k As Integer = 0 To shapes.Count - 1
                        If Not circle.Intersects(shapes(k)) Then Continue For
                        Dim part As OSGeo.OGR.Geometry = circle.Intersection(shapes(k))
                        If part IsNot Nothing Then dSum += weights(k) * part.Area() : part.Dispose()
                    Next
                    values(r * iWidth + c) = dSum / (circle.Area() * dAreaFactor)
                    circle.Dispose()
                Next
            Next
            centre.Dispose()
            Return RasterFile.Create(sRasterOut, iWidth, iHeight, gt, oPolygons.Projection, values, GridConstants.OutNoData)
        End Function
#End Region

#Region "Weighted Voronoi allocation"
        ''' <summary>
        ''' Weighted Voronoi allocation over the layer's extent in cells of dCellSize
        ''' (EuclideanTools.FeatureGrid, SourceCells): each cell gets the value, in the field the
        ''' layer was opened with (its FID when none), of the feature of least weighted distance,
        ''' the straight-line distance to its nearest cell divided by its sWeightField value.
        ''' Features of weight 0 or less take no cells. With dCutoff above 0, cells whose least
        ''' weighted distance is beyond it get no data (-9999).
        ''' </summary>
        Friend Function WeightedVoronoiAllocation(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal sWeightField As String,
                                                  ByVal dCellSize As Double, ByVal dCutoff As Double) As RasterFile
            Dim w, h As Integer
            Dim gt As Double() = EuclideanTools.FeatureGrid(layer, dCellSize, w, h)
            Dim owner As Integer() = EuclideanTools.SourceCells(layer, gt, w, h)
            Dim values As List(Of Double) = EuclideanTools.FeatureValues(layer, layer.FieldName)
            Dim weights As List(Of Double) = EuclideanTools.FeatureValues(layer, sWeightField)
            Dim best(owner.Length - 1) As Double
            Dim result(owner.Length - 1) As Double
            For i As Integer = 0 To owner.Length - 1
                best(i) = Double.PositiveInfinity
                result(i) = Double.NaN
            Next
            For f As Integer = 0 To values.Count - 1
                If weights(f) <= 0 OrElse Array.IndexOf(owner, f) < 0 Then Continue For
                Dim isSource(owner.Length - 1) As Boolean
                For i As Integer = 0 To owner.Length - 1
                    isSource(i) = owner(i) = f
                Next
                Dim nearest As Integer() = EuclideanTools.NearestSource(isSource, w, h)
                For i As Integer = 0 To owner.Length - 1
                    Dim dr As Double = nearest(i) \ w - i \ w
                    Dim dc As Double = nearest(i) Mod w - i Mod w
                    Dim d As Double = dCellSize * Math.Sqrt(dr * dr + dc * dc) / weights(f)
                    If d < best(i) Then
                        best(i) = d
                        result(i) = values(f)
                    End If
                Next
            Next
            For i As Integer = 0 To owner.Length - 1
                If dCutoff > 0 AndAlso best(i) > dCutoff Then result(i) = Double.NaN
            Next
            Return GridConstants.WriteGrid(sOutPath, w, h, gt, layer.Projection, result)
        End Function
#End Region

#Region "Projection of features"
        ''' <summary>
        ''' Writes every feature of the input layer, attributes kept, into a new layer at sOutPath in
        ''' the spatial reference srTo, with the geometries transformed into it. The new layer is
        ''' returned held open; Nothing when no transformation from the input's reference can be
        ''' made or the output cannot be created.
        ''' </summary>
        Friend Function ProjectLayer(ByVal pIn As OgrLayerInfo, ByVal sOutPath As String,
                                     ByVal srTo As OSGeo.OSR.SpatialReference) As OgrLayerInfo
            Dim ct As OSGeo.OSR.CoordinateTransformation = Nothing
            If Not CoordinateMatcher.IsSameReference(pIn.SpatialReference, srTo, ct) AndAlso ct Is Nothing Then Return Nothing

            Dim pOut As New OgrLayerInfo()
            If Not pOut.CreateLayer(sOutPath, srTo, pIn.Layer.GetGeomType(), 0) Then Return Nothing
            Dim defn As OSGeo.OGR.FeatureDefn = pIn.Layer.GetLayerDefn()
            For i As Integer = 0 To defn.GetFieldCount() - 1
                pOut.Layer.CreateField(defn.GetFieldDefn(i), 1)
            Next

            pIn.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = pIn.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                ' The transformed copy is set on the feature itself; the new feature copies it.
                If g IsNot Nothing AndAlso ct IsNot Nothing Then
                    g = g.Clone()
                    g.Transform(ct)
                    f.SetGeometry(g)
                    g.Dispose()
                End If
                Dim fOut As New OSGeo.OGR.Feature(pOut.Layer.GetLayerDefn())
                fOut.SetFrom(f, 1)
                pOut.Layer.CreateFeature(fOut)
                fOut.Dispose()
                f.Dispose()
                f = pIn.Layer.GetNextFeature()
            End While
            Return pOut
        End Function
#End Region

#Region "Z offset and multiply, polyline Z tools, contour gaps"
        ''' <summary>
        ''' A new layer at sOut of the geometry type, in the source layer's spatial reference, with
        ''' the source layer's fields. Nothing when it cannot be made.
        ''' </summary>
        Friend Function NewLayerLike(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal geomType As OSGeo.OGR.wkbGeometryType) As OgrLayerInfo
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOut, src.SpatialReference, geomType, 0) Then Return Nothing
            Dim defn As OSGeo.OGR.FeatureDefn = src.Layer.GetLayerDefn()
            For i As Integer = 0 To defn.GetFieldCount() - 1
                Dim fd As OSGeo.OGR.FieldDefn = defn.GetFieldDefn(i)
                Dim nf As New OSGeo.OGR.FieldDefn(fd.GetName(), fd.GetFieldType())
                nf.SetWidth(fd.GetWidth())
                nf.SetPrecision(fd.GetPrecision())
                info.Layer.CreateField(nf, 1)
            Next
            Return info
        End Function

        ''' <summary>
        ''' A new feature of the output layer with the source feature's field values and the
        ''' geometry (copied).
        ''' </summary>
        Friend Function CopyFeature(ByVal f As OSGeo.OGR.Feature, ByVal outInfo As OgrLayerInfo, ByVal geom As OSGeo.OGR.Geometry) As OSGeo.OGR.Feature
            Dim nf As New OSGeo.OGR.Feature(outInfo.Layer.GetLayerDefn())
            For i As Integer = 0 To f.GetFieldCount() - 1
                If f.IsFieldSet(i) Then nf.SetField(i, f.GetFieldAsString(i))
            Next
            If geom IsNot Nothing Then nf.SetGeometry(geom)
            Return nf
        End Function

        ''' <summary>
        ''' A copy of the layer with every vertex Z raised by dOffset (lowered when negative).
        ''' </summary>
        Friend Function OffsetFeatureZs(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal dOffset As Double) As OgrLayerInfo
            Return ChangeFeatureZs(src, sOut, 1, dOffset)
        End Function

        ''' <summary>
        ''' A copy of the layer with every vertex Z multiplied by dFactor.
        ''' </summary>
        Friend Function MultiplyFeatureZs(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal dFactor As Double) As OgrLayerInfo
            Return ChangeFeatureZs(src, sOut, dFactor, 0)
        End Function

        Private Function ChangeFeatureZs(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal dFactor As Double, ByVal dOffset As Double) As OgrLayerInfo
            Dim outInfo As OgrLayerInfo = NewLayerLike(src, sOut, src.Layer.GetGeomType())
            If outInfo Is Nothing Then Return Nothing
            src.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = src.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                If g IsNot Nothing Then
                    g = g.Clone()
                    ChangeZ(g, dFactor, dOffset)
                End If
                Dim nf As OSGeo.OGR.Feature = CopyFeature(f, outInfo, g)
                outInfo.Layer.CreateFeature(nf)
                nf.Dispose()
                f.Dispose()
                f = src.Layer.GetNextFeature()
            End While
            Return outInfo
        End Function

        ''' <summary>
        ''' Sets every vertex Z of the geometry and its parts to Z * dFactor + dOffset.
        ''' </summary>
        Private Sub ChangeZ(ByVal g As OSGeo.OGR.Geometry, ByVal dFactor As Double, ByVal dOffset As Double)
            For i As Integer = 0 To g.GetGeometryCount() - 1
                ChangeZ(g.GetGeometryRef(i), dFactor, dOffset)
            Next
            For i As Integer = 0 To g.GetPointCount() - 1
                g.SetPoint(i, g.GetX(i), g.GetY(i), g.GetZ(i) * dFactor + dOffset)
            Next
        End Sub

        ''' <summary>
        ''' The vertices (x, y, z) of each line part of a line or multi-line geometry.
        ''' </summary>
        Private Function LineParts(ByVal g As OSGeo.OGR.Geometry) As List(Of List(Of Double()))
            Dim parts As New List(Of List(Of Double()))
            If g Is Nothing Then Return parts
            Dim lines As New List(Of OSGeo.OGR.Geometry)
            If g.GetGeometryCount() = 0 Then lines.Add(g)
            For i As Integer = 0 To g.GetGeometryCount() - 1
                lines.Add(g.GetGeometryRef(i))
            Next
            For Each line As OSGeo.OGR.Geometry In lines
                Dim pts As New List(Of Double())
                For i As Integer = 0 To line.GetPointCount() - 1
                    pts.Add(New Double() {line.GetX(i), line.GetY(i), line.GetZ(i)})
                Next
                parts.Add(pts)
            Next
            Return parts
        End Function

        Private Function NewLine(ByVal pts As List(Of Double())) As OSGeo.OGR.Geometry
            Dim line As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLineString25D)
            For Each p As Double() In pts
                line.AddPoint(p(0), p(1), p(2))
            Next
            Return line
        End Function

        Private Function Length2D(ByVal a As Double(), ByVal b As Double()) As Double
            Return Math.Sqrt((b(0) - a(0)) ^ 2 + (b(1) - a(1)) ^ 2)
        End Function

        ''' <summary>
        ''' Per polyline, with its fields: LENGTH2D, LENGTH3D, MIN_Z, MAX_Z and the least, greatest
        ''' and length-weighted mean slope of its segments in degrees (MIN_SLOPE, MAX_SLOPE,
        ''' AVG_SLOPE). Vertices whose Z is dNodata have no Z: they are left out of the Z figures,
        ''' and their segments count flat in LENGTH3D and not in the slopes. A figure with nothing
        ''' to take it from is dNodata. Lengths and Z are rounded to iLinear decimals, slopes to
        ''' iAngular.
        ''' </summary>
        Friend Function PolylineZCharacteristics(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal iLinear As Integer,
                                                 ByVal iAngular As Integer, ByVal dNodata As Double) As OgrLayerInfo
            Dim outInfo As OgrLayerInfo = NewLayerLike(src, sOut, src.Layer.GetGeomType())
            If outInfo Is Nothing Then Return Nothing
            For Each sName As String In {"LENGTH2D", "LENGTH3D", "MIN_Z", "MAX_Z", "MIN_SLOPE", "MAX_SLOPE", "AVG_SLOPE"}
                outInfo.Layer.CreateField(New OSGeo.OGR.FieldDefn(sName, OSGeo.OGR.FieldType.OFTReal), 1)
            Next
            src.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = src.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim d2 As Double = 0
                Dim d3 As Double = 0
                Dim dSlopeSum As Double = 0
                Dim dSlopeLength As Double = 0
                Dim zs As New List(Of Double)
                Dim slopes As New List(Of Double)
                For Each pts As List(Of Double()) In LineParts(f.GetGeometryRef())
                    For i As Integer = 0 To pts.Count - 1
                        If pts(i)(2) <> dNodata Then zs.Add(pts(i)(2))
                        If i = 0 Then Continue For
                        Dim dFlat As Double = Length2D(pts(i - 1), pts(i))
                        Dim bZ As Boolean = pts(i - 1)(2) <> dNodata AndAlso pts(i)(2) <> dNodata
                        Dim dz As Double = If(bZ, pts(i)(2) - pts(i - 1)(2), 0)
                        d2 += dFlat
                        d3 += Math.Sqrt(dFlat * dFlat + dz * dz)
                        If bZ AndAlso dFlat > 0 Then
                            Dim dSlope As Double = Math.Atan(Math.Abs(dz) / dFlat) * 180 / Math.PI
                            slopes.Add(dSlope)
                            dSlopeSum += dSlope * dFlat
                            dSlopeLength += dFlat
                        End If
                    Next
                Next
                Dim nf As OSGeo.OGR.Feature = CopyFeature(f, outInfo, f.GetGeometryRef())
                nf.SetField("LENGTH2D", Math.Round(d2, iLinear))
                nf.SetField("LENGTH3D", Math.Round(d3, iLinear))
                nf.SetField("MIN_Z", If(zs.Count > 0, Math.Round(zs.Min(), iLinear), dNodata))
                nf.SetField("MAX_Z", If(zs.Count > 0, Math.Round(zs.Max(), iLinear), dNodata))
                nf.SetField("MIN_SLOPE", If(slopes.Count > 0, Math.Round(slopes.Min(), iAngular), dNodata))
                nf.SetField("MAX_SLOPE", If(slopes.Count > 0, Math.Round(slopes.Max(), iAngular), dNodata))
                nf.SetField("AVG_SLOPE", If(slopes.Count > 0, Math.Round(dSlopeSum / dSlopeLength, iAngular), dNodata))
                outInfo.Layer.CreateFeature(nf)
                nf.Dispose()
                f.Dispose()
                f = src.Layer.GetNextFeature()
            End While
            Return outInfo
        End Function

        ''' <summary>
        ''' The polylines cut at their ridge and valley vertices, so that Z only rises or only falls
        ''' along each piece (flat steps keep the trend before them; vertices whose Z is dNodata are
        ''' passed over). Each piece keeps its line's fields and gets LENGTH2D, LENGTH3D, START_Z,
        ''' END_Z (rounded to iLinear decimals) and SLOPE, its grade from start to end, signed, in
        ''' degrees or, with bPercent, in percent (rounded to iAngular); dNodata where an end has no
        ''' Z or the piece no length. When sOutRidgePoints is named, the cut vertices are written
        ''' there too as points Z with TYPE RIDGE or VALLEY.
        ''' </summary>
        Friend Function SplitPolylineZ(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal iLinear As Integer, ByVal iAngular As Integer,
                                       ByVal dNodata As Double, ByVal bPercent As Boolean, ByVal sOutRidgePoints As String) As OgrLayerInfo
            Dim outInfo As OgrLayerInfo = NewLayerLike(src, sOut, src.Layer.GetGeomType())
            If outInfo Is Nothing Then Return Nothing
            For Each sName As String In {"LENGTH2D", "LENGTH3D", "START_Z", "END_Z", "SLOPE"}
                outInfo.Layer.CreateField(New OSGeo.OGR.FieldDefn(sName, OSGeo.OGR.FieldType.OFTReal), 1)
            Next
            Dim ridges As OgrLayerInfo = Nothing
            If sOutRidgePoints <> "" Then
                ridges = New OgrLayerInfo()
                If Not ridges.CreateLayer(sOutRidgePoints, src.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbPoint25D, 0) Then Return Nothing
                ridges.Layer.CreateField(New OSGeo.OGR.FieldDefn("TYPE", OSGeo.OGR.FieldType.OFTString), 1)
            End If
            src.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = src.Layer.GetNextFeature()
            While f IsNot Nothing
                For Each pts As List(Of Double()) In LineParts(f.GetGeometryRef())
                    Dim iStart As Integer = 0
                    Dim iLast As Integer = -1
                    Dim iTrend As Integer = 0
                    For i As Integer = 0 To pts.Count - 1
                        If pts(i)(2) = dNodata Then Continue For
                        If iLast >= 0 Then
                            Dim iStep As Integer = Math.Sign(pts(i)(2) - pts(iLast)(2))
                            If iStep <> 0 AndAlso iStep = -iTrend Then
                                WritePiece(outInfo, f, pts.GetRange(iStart, iLast - iStart + 1), iLinear, iAngular, dNodata, bPercent)
                                If ridges IsNot Nothing Then WriteTurn(ridges, pts(iLast), If(iTrend > 0, "RIDGE", "VALLEY"))
                                iStart = iLast
                            End If
                            If iStep <> 0 Then iTrend = iStep
                        End If
                        iLast = i
                    Next
                    If pts.Count - iStart > 1 Then WritePiece(outInfo, f, pts.GetRange(iStart, pts.Count - iStart), iLinear, iAngular, dNodata, bPercent)
                Next
                f.Dispose()
                f = src.Layer.GetNextFeature()
            End While
            If ridges IsNot Nothing Then ridges.DataSource.Dispose()
            Return outInfo
        End Function

        Private Sub WritePiece(ByVal outInfo As OgrLayerInfo, ByVal f As OSGeo.OGR.Feature, ByVal pts As List(Of Double()), ByVal iLinear As Integer,
                               ByVal iAngular As Integer, ByVal dNodata As Double, ByVal bPercent As Boolean)
            Dim d2, d3 As Double
            For i As Integer = 1 To pts.Count - 1
                Dim dFlat As Double = Length2D(pts(i - 1), pts(i))
                Dim dz As Double = If(pts(i - 1)(2) <> dNodata AndAlso pts(i)(2) <> dNodata, pts(i)(2) - pts(i - 1)(2), 0)
                d2 += dFlat
                d3 += Math.Sqrt(dFlat * dFlat + dz * dz)
            Next
            Dim z0 As Double = pts(0)(2)
            Dim z1 As Double = pts(pts.Count - 1)(2)
            Dim dSlope As Double = dNodata
            If z0 <> dNodata AndAlso z1 <> dNodata AndAlso d2 > 0 Then
                dSlope = If(bPercent, (z1 - z0) / d2 * 100, Math.Atan((z1 - z0) / d2) * 180 / Math.PI)
                dSlope = Math.Round(dSlope, iAngular)
            End If
            Dim line As OSGeo.OGR.Geometry = NewLine(pts)
            Dim nf As OSGeo.OGR.Feature = CopyFeature(f, outInfo, line)
            nf.SetField("LENGTH2D", Math.Round(d2, iLinear))
            nf.SetField("LENGTH3D", Math.Round(d3, iLinear))
            nf.SetField("START_Z", If(z0 <> dNodata, Math.Round(z0, iLinear), dNodata))
            nf.SetField("END_Z", If(z1 <> dNodata, Math.Round(z1, iLinear), dNodata))
            nf.SetField("SLOPE", dSlope)
            outInfo.Layer.CreateFeature(nf)
            nf.Dispose()
            line.Dispose()
        End Sub

        Private Sub WriteTurn(ByVal ridges As OgrLayerInfo, ByVal p As Double(), ByVal sType As String)
            Dim pt As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint25D)
            pt.AddPoint(p(0), p(1), p(2))
            TinOperations.AddFeature(ridges, pt, New Dictionary(Of String, Object) From {{"TYPE", sType}})
            pt.Dispose()
        End Sub

        ''' <summary>
        ''' The contour lines with their ends joined, nearest first, where two ends of lines whose
        ''' sLinkField values agree lie less than dTolerance apart (2D); a line whose own two ends
        ''' lie so close is closed instead. A joined line keeps the fields of its first line.
        ''' Nothing when the layer has no such field.
        ''' </summary>
        Friend Function CleanContourGaps(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal sLinkField As String, ByVal dTolerance As Double) As OgrLayerInfo
            Dim iLink As Integer = src.Layer.GetLayerDefn().GetFieldIndex(sLinkField)
            If iLink < 0 Then Return Nothing
            Dim outInfo As OgrLayerInfo = NewLayerLike(src, sOut, src.Layer.GetGeomType())
            If outInfo Is Nothing Then Return Nothing
            Dim lines As New List(Of List(Of Double()))
            Dim owners As New List(Of OSGeo.OGR.Feature)
            Dim closed As New List(Of Boolean)
            src.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = src.Layer.GetNextFeature()
            While f IsNot Nothing
                For Each pts As List(Of Double()) In LineParts(f.GetGeometryRef())
                    If pts.Count < 2 Then Continue For
                    lines.Add(pts)
                    owners.Add(f)
                    closed.Add(Length2D(pts(0), pts(pts.Count - 1)) = 0)
                Next
                f = src.Layer.GetNextFeature()
            End While
            Do
                Dim a, b, endA, endB As Integer
                Dim dBest As Double = dTolerance
                a = -1
                For i As Integer = 0 To lines.Count - 1
                    If closed(i) Then Continue For
                    For j As Integer = i To lines.Count - 1
                        If closed(j) OrElse owners(i).GetFieldAsString(iLink) <> owners(j).GetFieldAsString(iLink) Then Continue For
                        For ei As Integer = 0 To 1
                            For ej As Integer = 0 To 1
                                If i = j AndAlso (ej <= ei OrElse lines(i).Count < 3) Then Continue For
                                Dim d As Double = Length2D(lines(i)(ei * (lines(i).Count - 1)), lines(j)(ej * (lines(j).Count - 1)))
                                If d < dBest Then dBest = d : a = i : b = j : endA = ei : endB = ej
                            Next
                        Next
                    Next
                Next
                If a < 0 Then Exit Do
                If a = b Then
                    ' Ends that already coincide close the line without another vertex.
                    If dBest > 0 Then lines(a).Add(lines(a)(0))
                    closed(a) = True
                Else
                    If endA = 0 Then lines(a).Reverse()
                    If endB = 1 Then lines(b).Reverse()
                    If dBest = 0 Then lines(b).RemoveAt(0)
                    lines(a).AddRange(lines(b))
                    lines.RemoveAt(b)
                    owners.RemoveAt(b)
                    closed.RemoveAt(b)
                End If
            Loop
            For i As Integer = 0 To lines.Count - 1
                Dim line As OSGeo.OGR.Geometry = NewLine(lines(i))
                Dim nf As OSGeo.OGR.Feature = CopyFeature(owners(i), outInfo, line)
                outInfo.Layer.CreateFeature(nf)
                nf.Dispose()
                line.Dispose()
            Next
            Return outInfo
        End Function
#End Region

    End Module
End Namespace
