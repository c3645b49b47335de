Namespace GeoData
    ''' <summary>
    ''' Rasters built from vector features, and the vector Z tools.
    ''' </summary>
    Friend Module DensityRasterBuilder
#Region "Features, contours and points to rasters"
        ''' <summary>
        ''' The no-data value of the rasters built from features.
        ''' </summary>
        Friend Const FeatureRasterNoData As Double = -9999

        ''' <summary>
        ''' Burns the features into a new raster of square cells of dCellSize over oRD, each cell
        ''' taking the value (oFC.FieldName) of the feature burnt last; features are burnt in the
        ''' order of sPriorityField's values, the highest last, so it wins a shared cell. Polygons
        ''' take the cells whose centres they hold, points their cell, lines one cell per step, or
        ''' every cell they touch when bThick. Cells without a feature are no-data.
        ''' </summary>
        Friend Function RasterizeFeatures(ByVal oFC As OgrLayerInfo, ByVal sOutRasterName As String, ByVal dCellSize As Double,
                                          ByVal oRD As BoundingBox, ByVal sPriorityField As String, ByVal bThick As Boolean) As RasterFile
            Dim iCols, iRows As Integer
            Dim gt As Double() = GridOver(oRD, dCellSize, iCols, iRows)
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
                values(i) = FeatureRasterNoData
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
            Return RasterFile.Create(sOutRasterName, iCols, iRows, gt, oFC.Projection, values, FeatureRasterNoData)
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
            Dim gt As Double() = GridOver(oFC.GetExtent(), dCellSize, iCols, iRows)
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
                    Dim d1 As Double = Double.MaxValue, z1 As Double = FeatureRasterNoData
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
            Return RasterFile.Create(sOutRasterName, iCols, iRows, gt, oFC.Projection, values, FeatureRasterNoData)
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
            Dim gt As Double() = GridOver(oFC.GetExtent(), dCellSize, iCols, iRows)
            ' Each point: x, y, value.
            Dim pts As New List(Of Double())
            For Each v As Tuple(Of OSGeo.OGR.Geometry, Double) In ReadGeometries(oFC)
                Dim segs As New List(Of Double())
                AddSegments(v.Item1, v.Item2, segs)
                For Each s As Double() In segs
                    pts.Add(New Double() {s(0), s(1), s(4)})
                    ' A segment's end is the next one's start, so only the last end is added.
                    If s(5) = 1 Then pts.Add(New Double() {s(2), s(3), s(4)})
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
                        values(r * iCols + c) = FeatureRasterNoData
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
            Return RasterFile.Create(sOutRasterName, iCols, iRows, gt, oFC.Projection, values, FeatureRasterNoData)
        End Function

        ''' <summary>
        ''' The geotransform of a grid of square cells of dCellSize from the box's top-left corner,
        ''' with enough columns and rows (at least one) to cover it.
        ''' </summary>
        Private Function GridOver(ByVal box As BoundingBox, ByVal dCellSize As Double, ByRef iCols As Integer, ByRef iRows As Integer) As Double()
            iCols = Math.Max(1, CInt(Math.Ceiling((box.MaxX - box.MinX) / dCellSize - 0.000000001)))
            iRows = Math.Max(1, CInt(Math.Ceiling((box.MaxY - box.MinY) / dCellSize - 0.000000001)))
            Return New Double() {box.MinX, dCellSize, 0, box.MaxY, 0, -dCellSize}
        End Function

        Private Function IsLine(ByVal g As OSGeo.OGR.Geometry) As Boolean
            Dim t As Integer = (CInt(g.GetGeometryType()) And &H7FFFFFFF) Mod 1000
            Return t = 2 OrElse t = 5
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
        Friend Function FeaturesToIPointFeatures(ByVal features As OgrLayerInfo, ByVal sOut As String, ByVal raster As RasterFile,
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
                Dim fOut As New OSGeo.OGR.Feature(info.Layer.GetLayerDefn())
                fOut.SetGeometry(pt)
                info.Layer.CreateFeature(fOut)
                fOut.Dispose()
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
#End Region

    End Module
End Namespace
