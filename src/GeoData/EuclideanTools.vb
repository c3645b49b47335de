Namespace GeoData
    ''' <summary>
    ''' Straight-line distance, direction and allocation rasters from vector features, and the
    ''' feature grids that the distance and cost tools share.
    ''' </summary>
    Friend Module EuclideanTools
        ''' <summary>
        ''' The geotransform of a grid of square cells of cellSize over the layer's extent, from its
        ''' top-left corner, at least one cell each way; its size in w and h.
        ''' </summary>
        Friend Function FeatureGrid(ByVal layer As OgrLayerInfo, ByVal cellSize As Double, ByRef w As Integer, ByRef h As Integer) As Double()
            Return RasterOperations.GridOver(layer.GetExtent(), cellSize, w, h, 0)
        End Function

        ''' <summary>
        ''' Each feature's value of sField, in reading order; its FID when sField is empty.
        ''' </summary>
        Friend Function FeatureValues(ByVal layer As OgrLayerInfo, ByVal sField As String) As List(Of Double)
            Dim values As New List(Of Double)
            layer.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layer.Layer.GetNextFeature()
            While f IsNot Nothing
                values.Add(If(sField = "", CDbl(f.GetFID()), f.GetFieldAsDouble(sField)))
                f.Dispose()
                f = layer.Layer.GetNextFeature()
            End While
            Return values
        End Function

        ''' <summary>
        ''' For each cell of the grid (row by row from the top) the number, in reading order, of the
        ''' first feature on it, -1 for none. A point is on the cell it lies in (the last row or
        ''' column for a point on the grid's right or bottom side); other geometries are on every
        ''' cell whose inside they share, not on cells they only touch at the side.
        ''' </summary>
        Friend Function SourceCells(ByVal layer As OgrLayerInfo, ByVal gt As Double(), ByVal w As Integer, ByVal h As Integer) As Integer()
            Dim cs As Double = gt(1)
            Dim owner(w * h - 1) As Integer
            For i As Integer = 0 To owner.Length - 1
                owner(i) = -1
            Next
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim iFeature As Integer = 0
            layer.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layer.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                If g IsNot Nothing Then
                    Dim env As New OSGeo.OGR.Envelope()
                    g.GetEnvelope(env)
                    If (CInt(g.GetGeometryType()) And &HFF) = OSGeo.OGR.wkbGeometryType.wkbPoint Then
                        Dim c As Integer = CInt(Math.Floor((env.MinX - gt(0)) / cs))
                        Dim r As Integer = CInt(Math.Floor((gt(3) - env.MaxY) / cs))
                        If c = w AndAlso env.MinX <= gt(0) + w * cs Then c = w - 1
                        If r = h AndAlso env.MaxY >= gt(3) - h * cs Then r = h - 1
                        If c >= 0 AndAlso c < w AndAlso r >= 0 AndAlso r < h AndAlso owner(r * w + c) < 0 Then owner(r * w + c) = iFeature
                    Else
                        Dim c0 As Integer = Math.Max(0, CInt(Math.Floor((env.MinX - gt(0)) / cs)))
                        Dim c1 As Integer = Math.Min(w - 1, CInt(Math.Floor((env.MaxX - gt(0)) / cs)))
                        Dim r0 As Integer = Math.Max(0, CInt(Math.Floor((gt(3) - env.MaxY) / cs)))
                        Dim r1 As Integer = Math.Min(h - 1, CInt(Math.Floor((gt(3) - env.MinY) / cs)))
                        For r As Integer = r0 To r1
                            For c As Integer = c0 To c1
                                If owner(r * w + c) >= 0 Then Continue For
                                Dim x0 As Double = gt(0) + c * cs
                                Dim y0 As Double = gt(3) - r * cs
                                Dim cell As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(String.Format(inv,
                                    "POLYGON(({0} {1},{2} {1},{2} {3},{0} {3},{0} {1}))", x0, y0, x0 + cs, y0 - cs))
                                If g.Intersects(cell) AndAlso Not g.Touches(cell) Then owner(r * w + c) = iFeature
                            Next
                        Next
                    End If
                End If
                f.Dispose()
                iFeature += 1
                f = layer.Layer.GetNextFeature()
            End While
            Return owner
        End Function

        ''' <summary>
        ''' For each cell the index of the nearest source cell by straight-line distance between
        ''' cell centres (exact, in two passes: down the columns, then the lower envelope of
        ''' parabolas along the rows); -1 when there is no source.
        ''' </summary>
        Friend Function NearestSource(ByVal isSource As Boolean(), ByVal w As Integer, ByVal h As Integer) As Integer()
            ' Pass 1: the nearest source row in the cell's own column (-1 for none).
            Dim srcRow(w * h - 1) As Integer
            For c As Integer = 0 To w - 1
                Dim last As Integer = -1
                For r As Integer = 0 To h - 1
                    If isSource(r * w + c) Then last = r
                    srcRow(r * w + c) = last
                Next
                last = -1
                For r As Integer = h - 1 To 0 Step -1
                    If isSource(r * w + c) Then last = r
                    Dim i As Integer = r * w + c
                    If last >= 0 AndAlso (srcRow(i) < 0 OrElse last - r < r - srcRow(i)) Then srcRow(i) = last
                Next
            Next
            ' Pass 2: along each row, the column whose parabola (c - q)^2 + f(q) is lowest.
            Dim nearest(w * h - 1) As Integer
            Dim v(w - 1) As Integer
            Dim z(w) As Double
            Dim f(w - 1) As Double
            For r As Integer = 0 To h - 1
                Dim k As Integer = -1
                For q As Integer = 0 To w - 1
                    Dim sr As Integer = srcRow(r * w + q)
                    If sr < 0 Then Continue For
                    f(q) = CDbl(r - sr) * (r - sr)
                    If k < 0 Then
                        k = 0 : v(0) = q : z(0) = Double.NegativeInfinity : z(1) = Double.PositiveInfinity
                        Continue For
                    End If
                    Dim s As Double
                    Do
                        s = ((f(q) + CDbl(q) * q) - (f(v(k)) + CDbl(v(k)) * v(k))) / (2.0 * (q - v(k)))
                        If s > z(k) Then Exit Do
                        k -= 1
                    Loop
                    k += 1
                    v(k) = q : z(k) = s : z(k + 1) = Double.PositiveInfinity
                Next
                If k < 0 Then
                    For c As Integer = 0 To w - 1
                        nearest(r * w + c) = -1
                    Next
                    Continue For
                End If
                k = 0
                For c As Integer = 0 To w - 1
                    While z(k + 1) < c
                        k += 1
                    End While
                    nearest(r * w + c) = srcRow(r * w + v(k)) * w + v(k)
                Next
            Next
            Return nearest
        End Function

        ''' <summary>
        ''' The feature grid of the layer, each cell's feature number (owner) and the index of its
        ''' nearest feature cell.
        ''' </summary>
        Private Function NearestFeatureCells(ByVal layer As OgrLayerInfo, ByVal cellSize As Double, ByRef w As Integer, ByRef h As Integer,
                                             ByRef gt As Double(), ByRef owner As Integer()) As Integer()
            gt = FeatureGrid(layer, cellSize, w, h)
            owner = SourceCells(layer, gt, w, h)
            Dim isSource(owner.Length - 1) As Boolean
            For i As Integer = 0 To owner.Length - 1
                isSource(i) = owner(i) >= 0
            Next
            Return NearestSource(isSource, w, h)
        End Function

        ''' <summary>
        ''' Distance from each cell's centre to the centre of the nearest cell a feature is on, in map
        ''' units, over the layer's extent in cells of dCellSize (FeatureGrid, SourceCells).
        ''' </summary>
        Friend Function EuclideanDistance(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal dCellSize As Double) As RasterFile
            Dim w, h As Integer
            Dim gt As Double() = Nothing
            Dim owner As Integer() = Nothing
            Dim nearest As Integer() = NearestFeatureCells(layer, dCellSize, w, h, gt, owner)
            Dim values(nearest.Length - 1) As Double
            For i As Integer = 0 To nearest.Length - 1
                Dim dr As Double = nearest(i) \ w - i \ w
                Dim dc As Double = nearest(i) Mod w - i Mod w
                values(i) = If(nearest(i) < 0, Double.NaN, dCellSize * Math.Sqrt(dr * dr + dc * dc))
            Next
            Return GridConstants.WriteGrid(sOutPath, w, h, gt, layer.Projection, values)
        End Function

        ''' <summary>
        ''' Direction from each cell to its nearest feature cell (as in EuclideanDistance), in degrees
        ''' clockwise from north, above 0 up to 360 (due north); 0 on the feature cells.
        ''' </summary>
        Friend Function EuclideanDirection(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal dCellSize As Double) As RasterFile
            Dim w, h As Integer
            Dim gt As Double() = Nothing
            Dim owner As Integer() = Nothing
            Dim nearest As Integer() = NearestFeatureCells(layer, dCellSize, w, h, gt, owner)
            Dim values(nearest.Length - 1) As Double
            For i As Integer = 0 To nearest.Length - 1
                If nearest(i) < 0 Then values(i) = Double.NaN : Continue For
                If nearest(i) = i Then Continue For
                Dim east As Double = nearest(i) Mod w - i Mod w
                Dim north As Double = i \ w - nearest(i) \ w
                values(i) = Math.Atan2(east, north) * 180 / Math.PI
                If values(i) <= 0 Then values(i) += 360
            Next
            Return GridConstants.WriteGrid(sOutPath, w, h, gt, layer.Projection, values)
        End Function

        ''' <summary>
        ''' Each cell gets the value, in the field the layer was opened with (its FID when none), of
        ''' the feature on its nearest feature cell (as in EuclideanDistance).
        ''' </summary>
        Friend Function EuclideanAllocation(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal dCellSize As Double) As RasterFile
            Dim w, h As Integer
            Dim gt As Double() = Nothing
            Dim owner As Integer() = Nothing
            Dim nearest As Integer() = NearestFeatureCells(layer, dCellSize, w, h, gt, owner)
            Dim byFeature As List(Of Double) = FeatureValues(layer, layer.FieldName)
            Dim values(nearest.Length - 1) As Double
            For i As Integer = 0 To nearest.Length - 1
                values(i) = If(nearest(i) < 0, Double.NaN, byFeature(owner(nearest(i))))
            Next
            Return GridConstants.WriteGrid(sOutPath, w, h, gt, layer.Projection, values)
        End Function
    End Module
End Namespace
