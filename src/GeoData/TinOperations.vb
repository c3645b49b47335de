Namespace GeoData
    ''' <summary>
    ''' The TIN jobs on GridSettings models: creation, editing, products and analysis.
    ''' </summary>
    Friend Module TinOperations
#Region "Creation and editing"
        ''' <summary>
        ''' Builds a TIN from every vertex of the layer's features, heights from sZfield (the
        ''' geometry's Z when sZfield is empty), and saves it at sOutTinName. sInterpolate is not read:
        ''' every vertex is a mass point. With bLimited the first AppConstants._limitCount nodes are
        ''' kept. Nothing when no triangle can be made or the file cannot be written.
        ''' </summary>
        Friend Function CreateTin(ByVal layer As OgrLayerInfo, ByVal sOutTinName As String, ByVal sZfield As String, ByVal sInterpolate As String, ByVal bLimited As Boolean) As GridSettings
            Dim tin As New GridSettings()
            tin.SpatialReference = layer.SpatialReference
            tin.Wkt = layer.Projection
            AddFeatureNodes(tin, layer, sZfield, bLimited)
            Return SaveNew(tin, sOutTinName)
        End Function

        ''' <summary>
        ''' A new TIN of the nodes of tin and the layer's vertices (as CreateTin reads them), saved at
        ''' sOutTinName; tin itself is left as it was. Where a new vertex falls on a node, the node stays.
        ''' </summary>
        Friend Function ModifyTin(ByVal tin As GridSettings, ByVal layer As OgrLayerInfo, ByVal sOutTinName As String, ByVal sZfield As String, ByVal sInterpolate As String, ByVal bLimited As Boolean) As GridSettings
            Dim outTin As New GridSettings()
            outTin.SpatialReference = tin.SpatialReference
            outTin.Wkt = tin.Wkt
            For Each p As Point In tin.Samples
                outTin.Samples.Add(New Point(p.X, p.Y, p.Elevation, 0))
            Next
            AddFeatureNodes(outTin, layer, sZfield, bLimited)
            Return SaveNew(outTin, sOutTinName)
        End Function

        ''' <summary>
        ''' Adds each vertex of the layer's features to tin's nodes; with bLimited keeps the first
        ''' AppConstants._limitCount nodes.
        ''' </summary>
        Private Sub AddFeatureNodes(ByVal tin As GridSettings, ByVal layer As OgrLayerInfo, ByVal sZfield As String, ByVal bLimited As Boolean)
            layer.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layer.Layer.GetNextFeature()
            While f IsNot Nothing
                If f.GetGeometryRef() IsNot Nothing Then AddGeometryNodes(tin, f.GetGeometryRef(), If(sZfield = "", Double.NaN, f.GetFieldAsDouble(sZfield)))
                f.Dispose()
                f = layer.Layer.GetNextFeature()
            End While
            If bLimited AndAlso tin.Samples.Count > AppConstants._limitCount Then tin.Samples.RemoveRange(AppConstants._limitCount, tin.Samples.Count - AppConstants._limitCount)
        End Sub

        Private Sub AddGeometryNodes(ByVal tin As GridSettings, ByVal g As OSGeo.OGR.Geometry, ByVal z As Double)
            For i As Integer = 0 To g.GetGeometryCount() - 1
                AddGeometryNodes(tin, g.GetGeometryRef(i), z)
            Next
            For i As Integer = 0 To g.GetPointCount() - 1
                tin.Samples.Add(New Point(g.GetX(i), g.GetY(i), CSng(If(Double.IsNaN(z), g.GetZ(i), z)), 0))
            Next
        End Sub

        ''' <summary>
        ''' Triangulates tin and saves it at sPath; Nothing when it has no triangle or is not written.
        ''' </summary>
        Private Function SaveNew(ByVal tin As GridSettings, ByVal sPath As String) As GridSettings
            tin.Triangulate()
            If tin.Indices.Count = 0 OrElse Not tin.Save(sPath) Then Return Nothing
            Return tin
        End Function

        ''' <summary>
        ''' Keeps the TIN's part inside the polygons of the layer, saved at sOutTinName: each triangle
        ''' is cut along the polygons' edges, and the new corners take their heights from its plane.
        ''' </summary>
        Friend Function ClipWithPolygons(ByVal tin As GridSettings, ByVal sOutTinName As String, ByVal polygons As OgrLayerInfo) As GridSettings
            Return CutByPolygons(tin, sOutTinName, polygons, True)
        End Function

        ''' <summary>
        ''' Keeps the TIN's part outside the polygons of the layer, cut as in ClipWithPolygons, saved at
        ''' sOutTinName.
        ''' </summary>
        Friend Function EraseWithPolygons(ByVal tin As GridSettings, ByVal sOutTinName As String, ByVal polygons As OgrLayerInfo) As GridSettings
            Return CutByPolygons(tin, sOutTinName, polygons, False)
        End Function

        ''' <summary>
        ''' Intersects (bInside) or differences each triangle with the union of the polygons and splits
        ''' the pieces into triangles (ear clipping); corners within ToleranceValue are one node.
        ''' </summary>
        Private Function CutByPolygons(ByVal tin As GridSettings, ByVal sOutTinName As String, ByVal polygons As OgrLayerInfo, ByVal bInside As Boolean) As GridSettings
            Dim area As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon)
            polygons.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = polygons.Layer.GetNextFeature()
            While f IsNot Nothing
                If f.GetGeometryRef() IsNot Nothing Then area = area.Union(f.GetGeometryRef())
                f.Dispose()
                f = polygons.Layer.GetNextFeature()
            End While
            Dim outTin As New GridSettings()
            outTin.SpatialReference = tin.SpatialReference
            outTin.Wkt = tin.Wkt
            Dim nodes As New Dictionary(Of String, Integer)
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                Dim tri As OSGeo.OGR.Geometry = TrianglePolygon(tin, t)
                Dim piece As OSGeo.OGR.Geometry = If(bInside, tri.Intersection(area), tri.Difference(area))
                For Each corner As Double() In EarClip(Polygons2D(piece))
                    Dim z As Double = PlaneZ(tin, t, corner(0), corner(1))
                    Dim sKey As String = Math.Round(corner(0) / tin.ToleranceValue) & " " & Math.Round(corner(1) / tin.ToleranceValue)
                    If Not nodes.ContainsKey(sKey) Then
                        nodes(sKey) = outTin.Samples.Count
                        outTin.Samples.Add(New Point(corner(0), corner(1), CSng(z), 0))
                    End If
                    outTin.Indices.Add(nodes(sKey))
                Next
            Next
            outTin.UpdateBounds()
            If outTin.Indices.Count = 0 OrElse Not outTin.Save(sOutTinName) Then Return Nothing
            Return outTin
        End Function

        ''' <summary>
        ''' The polygons in a geometry (searching collections), each as its rings: lists of x, y
        ''' corners without the closing one.
        ''' </summary>
        Private Function Polygons2D(ByVal g As OSGeo.OGR.Geometry) As List(Of List(Of List(Of Double())))
            Dim result As New List(Of List(Of List(Of Double())))
            If g Is Nothing OrElse g.IsEmpty() Then Return result
            If g.GetGeometryType() = OSGeo.OGR.wkbGeometryType.wkbPolygon Then
                Dim rings As New List(Of List(Of Double()))
                For r As Integer = 0 To g.GetGeometryCount() - 1
                    Dim ring As OSGeo.OGR.Geometry = g.GetGeometryRef(r)
                    rings.Add(Enumerable.Range(0, ring.GetPointCount() - 1).Select(Function(i) New Double() {ring.GetX(i), ring.GetY(i)}).ToList())
                Next
                result.Add(rings)
            ElseIf g.GetGeometryType() = OSGeo.OGR.wkbGeometryType.wkbMultiPolygon OrElse g.GetGeometryType() = OSGeo.OGR.wkbGeometryType.wkbGeometryCollection Then
                For i As Integer = 0 To g.GetGeometryCount() - 1
                    result.AddRange(Polygons2D(g.GetGeometryRef(i)))
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Splits polygons into counterclockwise triangles, three corners each in turn. A polygon with
        ''' holes first has each hole joined to its outer ring by a cut from the hole's rightmost corner
        ''' to the nearest outer corner it sees.
        ''' </summary>
        Private Function EarClip(ByVal polys As List(Of List(Of List(Of Double())))) As List(Of Double())
            Dim result As New List(Of Double())
            For Each rings As List(Of List(Of Double())) In polys
                Dim outer As List(Of Double()) = Oriented(rings(0), True)
                For Each hole As List(Of Double()) In rings.Skip(1).OrderByDescending(Function(h) h.Max(Function(p) p(0)))
                    Dim h As List(Of Double()) = Oriented(hole, False)
                    Dim hi As Integer = Enumerable.Range(0, h.Count).OrderByDescending(Function(i) h(i)(0)).First()
                    Dim best As Integer = -1
                    For i As Integer = 0 To outer.Count - 1
                        If Not SeesCut(outer, rings, h(hi), outer(i)) Then Continue For
                        If best < 0 OrElse Dist2(outer(i), h(hi)) < Dist2(outer(best), h(hi)) Then best = i
                    Next
                    If best < 0 Then Continue For
                    Dim joined As New List(Of Double())
                    joined.AddRange(outer.Take(best + 1))
                    For k As Integer = 0 To h.Count
                        joined.Add(h((hi + k) Mod h.Count))
                    Next
                    joined.AddRange(outer.Skip(best))
                    outer = joined
                Next
                Dim v As List(Of Double()) = outer
                While v.Count >= 3
                    Dim found As Integer = -1
                    For i As Integer = 0 To v.Count - 1
                        Dim a As Double() = v((i + v.Count - 1) Mod v.Count), b As Double() = v(i), c As Double() = v((i + 1) Mod v.Count)
                        If Cross(a, b, c) <= 0 Then Continue For
                        If v.Any(Function(p) Not SamePlace(p, a) AndAlso Not SamePlace(p, b) AndAlso Not SamePlace(p, c) AndAlso Cross(a, b, p) >= 0 AndAlso Cross(b, c, p) >= 0 AndAlso Cross(c, a, p) >= 0) Then Continue For
                        found = i
                        Exit For
                    Next
                    If found < 0 Then Exit While
                    result.Add(v((found + v.Count - 1) Mod v.Count))
                    result.Add(v(found))
                    result.Add(v((found + 1) Mod v.Count))
                    v.RemoveAt(found)
                End While
            Next
            Return result
        End Function

        Private Function Cross(ByVal a As Double(), ByVal b As Double(), ByVal c As Double()) As Double
            Return (b(0) - a(0)) * (c(1) - a(1)) - (c(0) - a(0)) * (b(1) - a(1))
        End Function

        Private Function SamePlace(ByVal a As Double(), ByVal b As Double()) As Boolean
            Return a(0) = b(0) AndAlso a(1) = b(1)
        End Function

        Private Function Dist2(ByVal a As Double(), ByVal b As Double()) As Double
            Return (a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2
        End Function

        ''' <summary>
        ''' The ring turned counterclockwise (bCcw) or clockwise.
        ''' </summary>
        Private Function Oriented(ByVal ring As List(Of Double()), ByVal bCcw As Boolean) As List(Of Double())
            Dim area As Double = Enumerable.Range(0, ring.Count).Sum(Function(i) ring(i)(0) * ring((i + 1) Mod ring.Count)(1) - ring((i + 1) Mod ring.Count)(0) * ring(i)(1))
            If (area > 0) = bCcw Then Return New List(Of Double())(ring)
            Return Enumerable.Reverse(ring).ToList()
        End Function

        ''' <summary>
        ''' True when the cut from p to q crosses no edge of the outer ring or of any ring.
        ''' </summary>
        Private Function SeesCut(ByVal outer As List(Of Double()), ByVal rings As List(Of List(Of Double())), ByVal p As Double(), ByVal q As Double()) As Boolean
            For Each r As List(Of Double()) In rings.Skip(1).Concat(New List(Of Double())() {outer})
                For i As Integer = 0 To r.Count - 1
                    Dim a As Double() = r(i), b As Double() = r((i + 1) Mod r.Count)
                    If SamePlace(a, p) OrElse SamePlace(b, p) OrElse SamePlace(a, q) OrElse SamePlace(b, q) Then Continue For
                    If Cross(p, q, a) * Cross(p, q, b) < 0 AndAlso Cross(a, b, p) * Cross(a, b, q) < 0 Then Return False
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' A new TIN of the triangles of tin marked in keep and the nodes they use, saved at sPath;
        ''' Nothing when none is kept.
        ''' </summary>
        Friend Function KeepTriangles(ByVal tin As GridSettings, ByVal keep As Boolean(), ByVal sPath As String) As GridSettings
            Dim outTin As New GridSettings()
            outTin.SpatialReference = tin.SpatialReference
            outTin.Wkt = tin.Wkt
            Dim newIndex As New Dictionary(Of Integer, Integer)
            For t As Integer = 0 To keep.Length - 1
                If Not keep(t) Then Continue For
                For k As Integer = 0 To 2
                    Dim i As Integer = tin.Indices(3 * t + k)
                    If Not newIndex.ContainsKey(i) Then
                        newIndex(i) = outTin.Samples.Count
                        outTin.Samples.Add(New Point(tin.Samples(i).X, tin.Samples(i).Y, tin.Samples(i).Elevation, 0))
                    End If
                    outTin.Indices.Add(newIndex(i))
                Next
            Next
            outTin.UpdateBounds()
            If outTin.Indices.Count = 0 OrElse Not outTin.Save(sPath) Then Return Nothing
            Return outTin
        End Function

        ''' <summary>
        ''' The TIN with its nodes transformed into target (heights kept), saved at sTinOut. Nothing
        ''' when the TIN has no spatial reference.
        ''' </summary>
        Friend Function Project(ByVal tin As GridSettings, ByVal sTinOut As String, ByVal target As OSGeo.OSR.SpatialReference) As GridSettings
            If tin.SpatialReference Is Nothing Then Return Nothing
            Dim ct As New OSGeo.OSR.CoordinateTransformation(tin.SpatialReference, target)
            Dim outTin As New GridSettings()
            outTin.SpatialReference = target
            Dim sWkt As String = ""
            target.ExportToWkt(sWkt)
            outTin.Wkt = sWkt
            For Each p As Point In tin.Samples
                Dim xyz(2) As Double
                ct.TransformPoint(xyz, p.X, p.Y, 0)
                outTin.Samples.Add(New Point(xyz(0), xyz(1), p.Elevation, 0))
            Next
            outTin.Indices.AddRange(tin.Indices)
            ' A transformation that mirrors the plane turns the triangles clockwise: turn them back.
            For t As Integer = 0 To outTin.Indices.Count \ 3 - 1
                If SignedArea(outTin, t) < 0 Then
                    Dim i As Integer = outTin.Indices(3 * t + 1)
                    outTin.Indices(3 * t + 1) = outTin.Indices(3 * t + 2)
                    outTin.Indices(3 * t + 2) = i
                End If
            Next
            outTin.UpdateBounds()
            If Not outTin.Save(sTinOut) Then Return Nothing
            Return outTin
        End Function

        ''' <summary>
        ''' Twice the signed area of triangle t, positive when counterclockwise.
        ''' </summary>
        Friend Function SignedArea(ByVal tin As GridSettings, ByVal t As Integer) As Double
            Dim a As Point = tin.Samples(tin.Indices(3 * t))
            Dim b As Point = tin.Samples(tin.Indices(3 * t + 1))
            Dim c As Point = tin.Samples(tin.Indices(3 * t + 2))
            Return (b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)
        End Function

        ''' <summary>
        ''' A TIN of height tin1 minus tin2 over their overlap: the nodes of each that the other
        ''' covers, triangulated anew, saved at sOutTinName.
        ''' </summary>
        Friend Function Difference(ByVal tin1 As GridSettings, ByVal tin2 As GridSettings, ByVal sOutTinName As String) As GridSettings
            Dim outTin As New GridSettings()
            outTin.SpatialReference = tin1.SpatialReference
            outTin.Wkt = tin1.Wkt
            For Each p As Point In tin1.Samples.Concat(tin2.Samples)
                Dim d As Double = tin1.HeightAt(p.X, p.Y) - tin2.HeightAt(p.X, p.Y)
                If Not Double.IsNaN(d) Then outTin.Samples.Add(New Point(p.X, p.Y, CSng(d), 0))
            Next
            Return SaveNew(outTin, sOutTinName)
        End Function

        ''' <summary>
        ''' Writes the TIN's nodes to a new point layer at sOutFeatureName, PointZ with their heights
        ''' when bZ. The layer is returned open.
        ''' </summary>
        Friend Function ExtractNodes(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal bZ As Boolean) As OgrLayerInfo
            Dim gType As OSGeo.OGR.wkbGeometryType = If(bZ, OSGeo.OGR.wkbGeometryType.wkbPoint25D, OSGeo.OGR.wkbGeometryType.wkbPoint)
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOutFeatureName, tin.SpatialReference, gType, 0) Then Return Nothing
            For Each p As Point In tin.Samples
                Dim g As New OSGeo.OGR.Geometry(gType)
                If bZ Then g.AddPoint(p.X, p.Y, p.Elevation) Else g.AddPoint_2D(p.X, p.Y)
                AddFeature(info, g, Nothing)
            Next
            Return info
        End Function
#End Region

#Region "Products"
        ''' <summary>
        ''' The edges of the TIN, each once: {node a, node b, triangle on one side, triangle on the
        ''' other or -1 on the hull}.
        ''' </summary>
        Friend Function TinEdges(ByVal tin As GridSettings) As List(Of Integer())
            Dim found As New Dictionary(Of Long, Integer())
            Dim n As Long = tin.Samples.Count
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                For k As Integer = 0 To 2
                    Dim a As Integer = tin.Indices(3 * t + k)
                    Dim b As Integer = tin.Indices(3 * t + (k + 1) Mod 3)
                    Dim key As Long = Math.Min(a, b) * n + Math.Max(a, b)
                    If found.ContainsKey(key) Then found(key)(3) = t Else found(key) = New Integer() {a, b, t, -1}
                Next
            Next
            Return found.Values.ToList()
        End Function

        ''' <summary>
        ''' True when the edge is Delaunay: on the hull, or the node of the second triangle opposite
        ''' the edge lies outside the circumcircle of the first.
        ''' </summary>
        Private Function IsDelaunayEdge(ByVal tin As GridSettings, ByVal e As Integer()) As Boolean
            If e(3) < 0 Then Return True
            Dim d As Integer = Enumerable.Range(0, 3).Select(Function(k) tin.Indices(3 * e(3) + k)).First(Function(i) i <> e(0) AndAlso i <> e(1))
            Dim p As Point = tin.Samples(d)
            Dim q(2) As Point
            For k As Integer = 0 To 2
                q(k) = tin.Samples(tin.Indices(3 * e(2) + k))
            Next
            Dim ax As Double = q(0).X - p.X, ay As Double = q(0).Y - p.Y
            Dim bx As Double = q(1).X - p.X, by As Double = q(1).Y - p.Y
            Dim cx As Double = q(2).X - p.X, cy As Double = q(2).Y - p.Y
            Dim det As Double = (ax * ax + ay * ay) * (bx * cy - cx * by) - (bx * bx + by * by) * (ax * cy - cx * ay) + (cx * cx + cy * cy) * (ax * by - bx * ay)
            Return det <= 0.000000001 * (ax * ax + ay * ay + bx * bx + by * by + cx * cx + cy * cy) ^ 2
        End Function

        ''' <summary>
        ''' Writes the TIN's edges as lines (LineStringZ when bZ) to a new layer. sOption "All" writes
        ''' every edge, "Delaunay" those that meet the empty-circle rule, "NonDelaunay" the others.
        ''' </summary>
        Friend Function ExtractTinEdges(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal bZ As Boolean, ByVal sOption As String) As OgrLayerInfo
            Dim gType As OSGeo.OGR.wkbGeometryType = If(bZ, OSGeo.OGR.wkbGeometryType.wkbLineString25D, OSGeo.OGR.wkbGeometryType.wkbLineString)
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOutFeatureName, tin.SpatialReference, gType, 0) Then Return Nothing
            For Each e As Integer() In TinEdges(tin)
                If sOption = "Delaunay" AndAlso Not IsDelaunayEdge(tin, e) Then Continue For
                If sOption = "NonDelaunay" AndAlso IsDelaunayEdge(tin, e) Then Continue For
                Dim g As New OSGeo.OGR.Geometry(gType)
                For k As Integer = 0 To 1
                    Dim p As Point = tin.Samples(e(k))
                    If bZ Then g.AddPoint(p.X, p.Y, p.Elevation) Else g.AddPoint_2D(p.X, p.Y)
                Next
                AddFeature(info, g, Nothing)
            Next
            Return info
        End Function

        ''' <summary>
        ''' Adds a feature of the geometry to the layer, setting the named fields to the values.
        ''' </summary>
        Friend Sub AddFeature(ByVal info As OgrLayerInfo, ByVal g As OSGeo.OGR.Geometry, ByVal values As Dictionary(Of String, Object))
            Dim f As New OSGeo.OGR.Feature(info.Layer.GetLayerDefn())
            f.SetGeometry(g)
            If values IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Object) In values
                    f.SetField(kv.Key, kv.Value)
                Next
            End If
            info.Layer.CreateFeature(f)
            f.Dispose()
        End Sub

        ''' <summary>
        ''' Writes the peaks (nodes higher than all their neighbours) and sinks (lower than all) to a
        ''' new point layer (PointZ when bZ), field TYPE "Peak" or "Sink". With bNoFlat a neighbour at
        ''' the same height rules the node out; without, it does not (a node level with all its
        ''' neighbours is neither).
        ''' </summary>
        Friend Function ExtractTinPeaksAndSinks(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal bZ As Boolean, ByVal bNoFlat As Boolean) As OgrLayerInfo
            Dim gType As OSGeo.OGR.wkbGeometryType = If(bZ, OSGeo.OGR.wkbGeometryType.wkbPoint25D, OSGeo.OGR.wkbGeometryType.wkbPoint)
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOutFeatureName, tin.SpatialReference, gType, 0) Then Return Nothing
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn("TYPE", OSGeo.OGR.FieldType.OFTString), 1)
            Dim neighbours As New Dictionary(Of Integer, List(Of Integer))
            For Each e As Integer() In TinEdges(tin)
                For k As Integer = 0 To 1
                    If Not neighbours.ContainsKey(e(k)) Then neighbours(e(k)) = New List(Of Integer)
                    neighbours(e(k)).Add(e(1 - k))
                Next
            Next
            For Each kv As KeyValuePair(Of Integer, List(Of Integer)) In neighbours
                Dim p As Point = tin.Samples(kv.Key)
                Dim higher As Integer = kv.Value.Where(Function(i) tin.Samples(i).Elevation > p.Elevation).Count()
                Dim lower As Integer = kv.Value.Where(Function(i) tin.Samples(i).Elevation < p.Elevation).Count()
                Dim sType As String = Nothing
                If higher = 0 AndAlso lower > 0 AndAlso (lower = kv.Value.Count OrElse Not bNoFlat) Then sType = "Peak"
                If lower = 0 AndAlso higher > 0 AndAlso (higher = kv.Value.Count OrElse Not bNoFlat) Then sType = "Sink"
                If sType Is Nothing Then Continue For
                Dim g As New OSGeo.OGR.Geometry(gType)
                If bZ Then g.AddPoint(p.X, p.Y, p.Elevation) Else g.AddPoint_2D(p.X, p.Y)
                AddFeature(info, g, New Dictionary(Of String, Object) From {{"TYPE", sType}})
            Next
            Return info
        End Function

        ''' <summary>
        ''' A Float32 GeoTIFF over the TIN's bounds with cells of dCellSize, each holding the height
        ''' at its centre, linear in the triangle there; -9999 (no data) outside the TIN.
        ''' </summary>
        Friend Function TinToRaster(ByVal tin As GridSettings, ByVal sOutRasterName As String, ByVal dCellSize As Double) As RasterFile
            If dCellSize <= 0 OrElse tin.Indices.Count = 0 Then Return Nothing
            tin.UpdateBounds()
            Dim w As Integer, h As Integer
            Dim gt As Double() = RasterOperations.GridOver(New BoundingBox(tin.MinX, tin.MaxX, tin.MinY, tin.MaxY), dCellSize, w, h, 0)
            Dim values(w * h - 1) As Double
            For i As Integer = 0 To values.Length - 1
                values(i) = GridConstants.OutNoData
            Next
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                Dim xs As Double() = Enumerable.Range(0, 3).Select(Function(k) tin.Samples(tin.Indices(3 * t + k)).X).ToArray()
                Dim ys As Double() = Enumerable.Range(0, 3).Select(Function(k) tin.Samples(tin.Indices(3 * t + k)).Y).ToArray()
                Dim c0 As Integer = Math.Max(0, CInt(Math.Floor((xs.Min() - tin.MinX) / dCellSize - 0.5)))
                Dim c1 As Integer = Math.Min(w - 1, CInt(Math.Ceiling((xs.Max() - tin.MinX) / dCellSize - 0.5)))
                Dim r0 As Integer = Math.Max(0, CInt(Math.Floor((tin.MaxY - ys.Max()) / dCellSize - 0.5)))
                Dim r1 As Integer = Math.Min(h - 1, CInt(Math.Ceiling((tin.MaxY - ys.Min()) / dCellSize - 0.5)))
                For r As Integer = r0 To r1
                    For c As Integer = c0 To c1
                        Dim wt As Double() = tin.Barycentric(t, tin.MinX + (c + 0.5) * dCellSize, tin.MaxY - (r + 0.5) * dCellSize)
                        If wt(0) < -0.000000001 OrElse wt(1) < -0.000000001 OrElse wt(2) < -0.000000001 Then Continue For
                        values(r * w + c) = Enumerable.Range(0, 3).Sum(Function(k) wt(k) * tin.Samples(tin.Indices(3 * t + k)).Elevation)
                    Next
                Next
            Next
            Return RasterFile.Create(sOutRasterName, w, h, gt, tin.Wkt, values, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' Loads the TIN at sInTINName and drops its nodes one by one, in order, wherever the TIN
        ''' left after the drop still holds the heights of every dropped node within dTolerance; saves
        ''' the rest, triangulated, at sOutTinName. Nothing when the input does not load.
        ''' </summary>
        Friend Function Decimate(ByVal sInTINName As String, ByVal sOutTinName As String, ByVal dTolerance As Double) As GridSettings
            Dim tin As New GridSettings()
            If Not tin.Load(sInTINName) Then Return Nothing
            Dim dropped As New List(Of Point)
            Dim i As Integer = 0
            While i < tin.Samples.Count
                Dim trial As New GridSettings()
                trial.Samples = tin.Samples.Where(Function(p, j) j <> i).ToList()
                trial.Triangulate()
                Dim tests As List(Of Point) = dropped.Concat(New Point() {tin.Samples(i)}).ToList()
                If trial.Indices.Count > 0 AndAlso tests.All(Function(p) Math.Abs(trial.HeightAt(p.X, p.Y) - p.Elevation) <= dTolerance) Then
                    dropped.Add(tin.Samples(i))
                    tin.Samples = trial.Samples
                Else
                    i += 1
                End If
            End While
            Return SaveNew(tin, sOutTinName)
        End Function

        ''' <summary>
        ''' Loads the TIN at sInTINName and removes, again and again, the triangles that have a hull
        ''' edge longer than dTolerance, so the TIN keeps the area the data cover; saves it at
        ''' sOutTinName. Nothing when the input does not load or no triangle is left.
        ''' </summary>
        Friend Function Delineate(ByVal sInTINName As String, ByVal sOutTinName As String, ByVal dTolerance As Double) As GridSettings
            Dim tin As New GridSettings()
            If Not tin.Load(sInTINName) Then Return Nothing
            Dim keep(tin.Indices.Count \ 3 - 1) As Boolean
            For t As Integer = 0 To keep.Length - 1
                keep(t) = True
            Next
            Dim changed As Boolean = True
            While changed
                changed = False
                Dim kept As New GridSettings()
                kept.Samples = tin.Samples
                For t As Integer = 0 To keep.Length - 1
                    If keep(t) Then kept.Indices.AddRange(tin.Indices.GetRange(3 * t, 3))
                Next
                Dim place As List(Of Integer) = Enumerable.Range(0, keep.Length).Where(Function(t) keep(t)).ToList()
                For Each e As Integer() In TinEdges(kept)
                    Dim a As Point = tin.Samples(e(0)), b As Point = tin.Samples(e(1))
                    If e(3) < 0 AndAlso Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2) > dTolerance Then
                        keep(place(e(2))) = False
                        changed = True
                    End If
                Next
            End While
            Return KeepTriangles(tin, keep, sOutTinName)
        End Function

        ''' <summary>
        ''' Writes each triangle as a PolygonZ to a new layer with fields SLOPE (degrees), ASPECT
        ''' (degrees clockwise from north the face looks to, -1 when flat) and HILLSHADE (0 to 255,
        ''' the light from dAzimuth clockwise from north at dAltitude degrees above the horizon).
        ''' </summary>
        Friend Function TinToPolygonZTin(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal dAzimuth As Double, ByVal dAltitude As Double) As OgrLayerInfo
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOutFeatureName, tin.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbPolygon25D, 0) Then Return Nothing
            For Each sName As String In New String() {"SLOPE", "ASPECT", "HILLSHADE"}
                info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sName, OSGeo.OGR.FieldType.OFTReal), 1)
            Next
            Dim az As Double = dAzimuth * Math.PI / 180, alt As Double = dAltitude * Math.PI / 180
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                Dim a As Point = tin.Samples(tin.Indices(3 * t)), b As Point = tin.Samples(tin.Indices(3 * t + 1)), c As Point = tin.Samples(tin.Indices(3 * t + 2))
                ' The plane's gradient (dz/dx, dz/dy).
                Dim gr As Double() = Gradient(tin, t)
                Dim p As Double = gr(0), q As Double = gr(1)
                Dim aspect As Double = -1
                If p <> 0 OrElse q <> 0 Then aspect = (Math.Atan2(-p, -q) * 180 / Math.PI + 360) Mod 360
                Dim shade As Double = 255 * (-p * Math.Sin(az) * Math.Cos(alt) - q * Math.Cos(az) * Math.Cos(alt) + Math.Sin(alt)) / Math.Sqrt(p * p + q * q + 1)
                Dim ring As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLinearRing)
                For Each v As Point In New Point() {a, b, c, a}
                    ring.AddPoint(v.X, v.Y, v.Elevation)
                Next
                Dim g As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon25D)
                g.AddGeometry(ring)
                AddFeature(info, g, New Dictionary(Of String, Object) From {{"SLOPE", Math.Atan(Math.Sqrt(p * p + q * q)) * 180 / Math.PI}, {"ASPECT", aspect}, {"HILLSHADE", Math.Max(0, shade)}})
            Next
            Return info
        End Function

        ''' <summary>
        ''' Rebuilds a TIN from a PolygonZ layer of triangles (as TinToPolygonZTin writes them): each
        ''' polygon of three corners is a triangle, heights from the corners' Z; corners at the same
        ''' place are one node. sField, sTag and bLimited are not read. Saved at sOutTinName.
        ''' </summary>
        Friend Function PolygonZTinToTin(ByVal layer As OgrLayerInfo, ByVal sOutTinName As String, ByVal sField As String, ByVal sTag As String, ByVal bLimited As Boolean) As GridSettings
            Dim tin As New GridSettings()
            tin.SpatialReference = layer.SpatialReference
            tin.Wkt = layer.Projection
            Dim nodes As New Dictionary(Of String, Integer)
            layer.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layer.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                If g IsNot Nothing AndAlso g.GetGeometryCount() > 0 AndAlso g.GetGeometryRef(0).GetPointCount() = 4 Then
                    Dim ring As OSGeo.OGR.Geometry = g.GetGeometryRef(0)
                    For k As Integer = 0 To 2
                        Dim sKey As String = ring.GetX(k).ToString("R") & " " & ring.GetY(k).ToString("R")
                        If Not nodes.ContainsKey(sKey) Then
                            nodes(sKey) = tin.Samples.Count
                            tin.Samples.Add(New Point(ring.GetX(k), ring.GetY(k), CSng(ring.GetZ(k)), 0))
                        End If
                        tin.Indices.Add(nodes(sKey))
                    Next
                    Dim t As Integer = tin.Indices.Count \ 3 - 1
                    If SignedArea(tin, t) < 0 Then tin.Indices.Reverse(3 * t, 3)
                End If
                f.Dispose()
                f = layer.Layer.GetNextFeature()
            End While
            tin.UpdateBounds()
            If tin.Indices.Count = 0 OrElse Not tin.Save(sOutTinName) Then Return Nothing
            Return tin
        End Function
#End Region

#Region "Slope, aspect, volume, visibility"
        ''' <summary>
        ''' Each triangle of the TIN as a polygon in a new layer at sOutFeatureName, with its slope in
        ''' field SLOPE: degrees, or percent (rise over run times 100) when bPercent. When
        ''' sClassBreakFile is named, five classes of equal width from the least to the greatest slope
        ''' are written there (see WriteClassBreaks).
        ''' </summary>
        Friend Function SlopeToPolygons(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal bPercent As Boolean, ByVal sClassBreakFile As String) As OgrLayerInfo
            Dim values As New List(Of Double)
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                Dim g As Double() = Gradient(tin, t)
                Dim dRise As Double = Math.Sqrt(g(0) * g(0) + g(1) * g(1))
                values.Add(If(bPercent, 100 * dRise, Math.Atan(dRise) * 180 / Math.PI))
            Next
            Dim info As OgrLayerInfo = TrianglesWithValues(tin, sOutFeatureName, "SLOPE", values)
            If info IsNot Nothing AndAlso sClassBreakFile <> "" AndAlso values.Count > 0 Then
                Dim dMin As Double = values.Min(), dStep As Double = (values.Max() - values.Min()) / 5
                WriteClassBreaks(sClassBreakFile, Enumerable.Range(0, 5).Select(Function(i) New Double() {dMin + i * dStep, dMin + (i + 1) * dStep}).ToList())
            End If
            Return info
        End Function

        ''' <summary>
        ''' Each triangle of the TIN as a polygon in a new layer at sOutFeatureName, with its aspect in
        ''' field ASPECT: the compass direction the triangle faces downhill, degrees clockwise from
        ''' north (0 up to 360); -1 for a flat triangle. When sClassBreakFile is named, the flat class
        ''' and the eight compass sectors of 45 degrees (north from 337.5 to 22.5) are written there.
        ''' </summary>
        Friend Function AspectToPolygons(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal sClassBreakFile As String) As OgrLayerInfo
            Dim values As New List(Of Double)
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                Dim g As Double() = Gradient(tin, t)
                If g(0) = 0 AndAlso g(1) = 0 Then
                    values.Add(-1)
                Else
                    values.Add((Math.Atan2(-g(0), -g(1)) * 180 / Math.PI + 360) Mod 360)
                End If
            Next
            Dim info As OgrLayerInfo = TrianglesWithValues(tin, sOutFeatureName, "ASPECT", values)
            If info IsNot Nothing AndAlso sClassBreakFile <> "" Then
                Dim breaks As New List(Of Double()) From {New Double() {-1, -1}, New Double() {337.5, 22.5}}
                For i As Integer = 1 To 7
                    breaks.Add(New Double() {i * 45 - 22.5, i * 45 + 22.5})
                Next
                WriteClassBreaks(sClassBreakFile, breaks)
            End If
            Return info
        End Function

        ''' <summary>
        ''' Writes the classes as tab-separated lines "class, from, to", classes numbered from 1,
        ''' under a heading line.
        ''' </summary>
        Private Sub WriteClassBreaks(ByVal sPath As String, ByVal breaks As List(Of Double()))
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim lines As New List(Of String) From {"CLASS" & vbTab & "FROM" & vbTab & "TO"}
            For i As Integer = 0 To breaks.Count - 1
                lines.Add((i + 1).ToString() & vbTab & breaks(i)(0).ToString(inv) & vbTab & breaks(i)(1).ToString(inv))
            Next
            IO.File.WriteAllLines(sPath, lines)
        End Sub

        ''' <summary>
        ''' The triangles as polygons in a new layer at sOut, each with its value in the field.
        ''' </summary>
        Private Function TrianglesWithValues(ByVal tin As GridSettings, ByVal sOut As String, ByVal sField As String, ByVal values As List(Of Double)) As OgrLayerInfo
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOut, tin.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbPolygon, 0) Then Return Nothing
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sField, OSGeo.OGR.FieldType.OFTReal), 1)
            For t As Integer = 0 To values.Count - 1
                AddFeature(info, TrianglePolygon(tin, t), New Dictionary(Of String, Object) From {{sField, values(t)}})
            Next
            Return info
        End Function

        ''' <summary>
        ''' The TIN against the level dLevel: Coefficient1 the volume between the surface and the
        ''' level where the surface lies below it, Coefficient2 that part's surface area, Coefficient3
        ''' its area in plan; Coefficient4 to 6 the same where the surface lies above the level.
        ''' </summary>
        Friend Function ComputeVolume(ByVal tin As GridSettings, ByVal dLevel As Double) As AffineParameters
            Dim below As Double() = LevelParts(tin, dLevel, True, Nothing)
            Dim above As Double() = LevelParts(tin, dLevel, False, Nothing)
            Dim result As New AffineParameters()
            result.Coefficient1 = below(2) : result.Coefficient2 = below(1) : result.Coefficient3 = below(0)
            result.Coefficient4 = above(2) : result.Coefficient5 = above(1) : result.Coefficient6 = above(0)
            Return result
        End Function

        ''' <summary>
        ''' For the part of the TIN below (bBelow) or above dLevel, inside oClip when one is given:
        ''' {area in plan, surface area, volume between the surface and the level}.
        ''' </summary>
        Friend Function LevelParts(ByVal tin As GridSettings, ByVal dLevel As Double, ByVal bBelow As Boolean, ByVal oClip As OSGeo.OGR.Geometry) As Double()
            Dim result As Double() = {0, 0, 0}
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                ' Where the plane is below the level is a half-plane, so that part of the triangle is
                ' a convex polygon; cut it at the level edge by edge.
                Dim ring As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLinearRing)
                For k As Integer = 0 To 2
                    Dim a As Point = tin.Samples(tin.Indices(3 * t + k)), b As Point = tin.Samples(tin.Indices(3 * t + (k + 1) Mod 3))
                    Dim bA As Boolean = (a.Elevation <= dLevel) = bBelow OrElse a.Elevation = dLevel
                    Dim bB As Boolean = (b.Elevation <= dLevel) = bBelow OrElse b.Elevation = dLevel
                    If bA Then ring.AddPoint_2D(a.X, a.Y)
                    If bA <> bB Then
                        Dim s As Double = (dLevel - a.Elevation) / (b.Elevation - a.Elevation)
                        ring.AddPoint_2D(a.X + s * (b.X - a.X), a.Y + s * (b.Y - a.Y))
                    End If
                Next
                If ring.GetPointCount() < 3 Then Continue For
                ring.AddPoint_2D(ring.GetX(0), ring.GetY(0))
                Dim piece As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon)
                piece.AddGeometry(ring)
                If oClip IsNot Nothing Then piece = piece.Intersection(oClip)
                If piece Is Nothing OrElse piece.IsEmpty() Then Continue For
                Dim dArea As Double = piece.Area()
                If dArea <= 0 Then Continue For
                Dim g As Double() = Gradient(tin, t)
                Dim c As OSGeo.OGR.Geometry = piece.Centroid()
                result(0) += dArea
                result(1) += dArea * Math.Sqrt(1 + g(0) * g(0) + g(1) * g(1))
                ' The height is linear over the piece, so its mean is the height at the centroid.
                result(2) += dArea * Math.Abs(dLevel - PlaneZ(tin, t, c.GetX(0), c.GetY(0)))
            Next
            Return result
        End Function

        ''' <summary>
        ''' The polygons in a new layer at sOutFeatureName, fields kept, each with its level (the
        ''' sLevelField value, or dLevel when no field is named) in LEVEL and the volume between the
        ''' TIN and that level, where the TIN lies below it inside the polygon, in VOLUME.
        ''' </summary>
        Friend Function PolygonVolume(ByVal oFC As OgrLayerInfo, ByVal sOutFeatureName As String, ByVal tin As GridSettings, ByVal sLevelField As String, ByVal dLevel As Double) As OgrLayerInfo
            Return PolygonLevels(oFC, sOutFeatureName, tin, sLevelField, dLevel, False)
        End Function

        ''' <summary>
        ''' The polygons in a new layer at sOutFeatureName, fields kept, each with its level (as in
        ''' PolygonVolume) in LEVEL, the volume of the TIN above the level inside the polygon in CUT
        ''' and the volume between the TIN and the level where it lies below in FILL.
        ''' </summary>
        Friend Function PolygonCutFill(ByVal oFC As OgrLayerInfo, ByVal sOutFeatureName As String, ByVal tin As GridSettings, ByVal sLevelField As String, ByVal dLevel As Double) As OgrLayerInfo
            Return PolygonLevels(oFC, sOutFeatureName, tin, sLevelField, dLevel, True)
        End Function

        Private Function PolygonLevels(ByVal oFC As OgrLayerInfo, ByVal sOut As String, ByVal tin As GridSettings, ByVal sLevelField As String,
                                       ByVal dLevel As Double, ByVal bCutFill As Boolean) As OgrLayerInfo
            Dim info As OgrLayerInfo = NewLayerLike(oFC, sOut, oFC.Layer.GetGeomType())
            If info Is Nothing Then Return Nothing
            Dim names As String() = If(bCutFill, New String() {"LEVEL", "CUT", "FILL"}, New String() {"LEVEL", "VOLUME"})
            For Each s As String In names
                info.Layer.CreateField(New OSGeo.OGR.FieldDefn(s, OSGeo.OGR.FieldType.OFTReal), 1)
            Next
            oFC.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oFC.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                Dim dLev As Double = If(sLevelField <> "", f.GetFieldAsDouble(sLevelField), dLevel)
                Dim dFill As Double = If(g Is Nothing, 0, LevelParts(tin, dLev, True, g)(2))
                Dim fOut As OSGeo.OGR.Feature = WriteFeature(info, f, g, False)
                fOut.SetField("LEVEL", dLev)
                If bCutFill Then
                    fOut.SetField("CUT", If(g Is Nothing, 0, LevelParts(tin, dLev, False, g)(2)))
                    fOut.SetField("FILL", dFill)
                Else
                    fOut.SetField("VOLUME", dFill)
                End If
                info.Layer.CreateFeature(fOut)
                fOut.Dispose()
                f = oFC.Layer.GetNextFeature()
            End While
            Return info
        End Function

        ''' <summary>
        ''' A line from each observer to each target, both on the TIN, in a new line layer at
        ''' sOutFeatureName with OBSERVER and TARGET (the feature ids) and VISIBLE (1 or 0). The eye
        ''' and the target stand sObserverField and sTargetField above the surface (0 when no field
        ''' is named). The target is visible when no point of the surface where the line crosses a TIN
        ''' edge rises above the sight line. With bCurv the surface at distance d drops by
        ''' d * d * (1 - dRefraction) / 12740000 / dRadio, the earth's diameter in metres times
        ''' dRadio (map units per metre). Pairs with an end off the TIN are left out.
        ''' </summary>
        Friend Function LineOfSight(ByVal oObservers As OgrLayerInfo, ByVal oTargets As OgrLayerInfo, ByVal tin As GridSettings, ByVal sOutFeatureName As String,
                                    ByVal sObserverField As String, ByVal sTargetField As String, ByVal bCurv As Boolean,
                                    ByVal dRefraction As Double, ByVal dRadio As Double) As OgrLayerInfo
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOutFeatureName, tin.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbLineString25D, 0) Then Return Nothing
            For Each s As String In {"OBSERVER", "TARGET", "VISIBLE"}
                info.Layer.CreateField(New OSGeo.OGR.FieldDefn(s, OSGeo.OGR.FieldType.OFTInteger), 1)
            Next
            Dim observers As List(Of Double()) = EyePoints(oObservers, tin, sObserverField)
            Dim targets As List(Of Double()) = EyePoints(oTargets, tin, sTargetField)
            Dim edges As List(Of Integer()) = TinEdges(tin)
            Dim dDrop As Double = If(bCurv, (1 - dRefraction) / (12740000.0 * dRadio), 0)
            For Each o As Double() In observers
                For Each tg As Double() In targets
                    Dim dLength As Double = Math.Sqrt((tg(0) - o(0)) ^ 2 + (tg(1) - o(1)) ^ 2)
                    Dim dTarget As Double = tg(2) - dDrop * dLength * dLength
                    Dim bVisible As Boolean = True
                    For Each c As Double() In EdgeCrossings(tin, edges, o(0), o(1), tg(0), tg(1))
                        If c(0) <= 0.000000001 OrElse c(0) >= 1 - 0.000000001 Then Continue For
                        Dim d As Double = c(0) * dLength
                        Dim dSight As Double = o(2) + c(0) * (dTarget - o(2))
                        If c(3) - dDrop * d * d > dSight + 0.000000001 Then bVisible = False : Exit For
                    Next
                    Dim g As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLineString25D)
                    g.AddPoint(o(0), o(1), o(2))
                    g.AddPoint(tg(0), tg(1), tg(2))
                    AddFeature(info, g, New Dictionary(Of String, Object) From {{"OBSERVER", CInt(o(3))}, {"TARGET", CInt(tg(3))}, {"VISIBLE", If(bVisible, 1, 0)}})
                Next
            Next
            Return info
        End Function

        ''' <summary>
        ''' The first vertex of each feature on the TIN as {x, y, surface height plus the field's
        ''' offset, feature id}.
        ''' </summary>
        Private Function EyePoints(ByVal oFC As OgrLayerInfo, ByVal tin As GridSettings, ByVal sField As String) As List(Of Double())
            Dim result As New List(Of Double())
            oFC.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oFC.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                If g IsNot Nothing Then
                    Dim p As Double() = Vertices(g)(0)
                    Dim z As Double = tin.HeightAt(p(0), p(1))
                    If Not Double.IsNaN(z) Then result.Add(New Double() {p(0), p(1), z + If(sField <> "", f.GetFieldAsDouble(sField), 0), f.GetFID()})
                End If
                f = oFC.Layer.GetNextFeature()
            End While
            Return result
        End Function
#End Region

#Region "Features, contours and polygons on the TIN"
        ''' <summary>
        ''' Writes the features to a new layer at sOutFeatureName with heights from the TIN, fields
        ''' kept. With bVertex only the vertices get heights; otherwise a vertex is also added
        ''' wherever a segment crosses a TIN edge, so the lines follow the surface. Vertices off the
        ''' TIN get height 0.
        ''' </summary>
        Friend Function FeaturesTo3D(ByVal oFC As OgrLayerInfo, ByVal sOutFeatureName As String, ByVal tin As GridSettings, ByVal bVertex As Boolean) As OgrLayerInfo
            Dim gType As OSGeo.OGR.wkbGeometryType = CType(CInt(oFC.Layer.GetGeomType()) Or &H80000000, OSGeo.OGR.wkbGeometryType)
            Dim info As OgrLayerInfo = NewLayerLike(oFC, sOutFeatureName, gType)
            If info Is Nothing Then Return Nothing
            Dim edges As List(Of Integer()) = If(bVertex, New List(Of Integer()), TinEdges(tin))
            oFC.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oFC.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                WriteFeature(info, f, If(g Is Nothing, Nothing, Drape(g, tin, edges)))
                f = oFC.Layer.GetNextFeature()
            End While
            Return info
        End Function

        ''' <summary>
        ''' The geometry rebuilt in 3D on the TIN, with the crossings of the edges given added to its
        ''' segments. A polygon's rings (which OGR types as line strings) are rebuilt as rings (bRing).
        ''' </summary>
        Private Function Drape(ByVal g As OSGeo.OGR.Geometry, ByVal tin As GridSettings, ByVal edges As List(Of Integer()), Optional ByVal bRing As Boolean = False) As OSGeo.OGR.Geometry
            Dim flat As OSGeo.OGR.wkbGeometryType = CType(CInt(g.GetGeometryType()) And &H7FFFFFFF, OSGeo.OGR.wkbGeometryType)
            Dim result As New OSGeo.OGR.Geometry(If(bRing, OSGeo.OGR.wkbGeometryType.wkbLinearRing, flat))
            If g.GetGeometryCount() > 0 Then
                For i As Integer = 0 To g.GetGeometryCount() - 1
                    result.AddGeometry(Drape(g.GetGeometryRef(i), tin, edges, flat = OSGeo.OGR.wkbGeometryType.wkbPolygon))
                Next
                Return result
            End If
            Dim n As Integer = g.GetPointCount()
            For i As Integer = 0 To n - 1
                Dim x As Double = g.GetX(i), y As Double = g.GetY(i)
                result.AddPoint(x, y, HeightOrZero(tin, x, y))
                If i = n - 1 Then Exit For
                Dim dLast As Double = 0
                For Each c As Double() In EdgeCrossings(tin, edges, x, y, g.GetX(i + 1), g.GetY(i + 1))
                    ' Edges that meet at a node on the segment cross it at one place: it is added once.
                    If c(0) > dLast + 0.000000001 AndAlso c(0) < 1 - 0.000000001 Then result.AddPoint(c(1), c(2), c(3)) : dLast = c(0)
                Next
            Next
            Return result
        End Function

        Private Function HeightOrZero(ByVal tin As GridSettings, ByVal x As Double, ByVal y As Double) As Double
            Dim z As Double = tin.HeightAt(x, y)
            Return If(Double.IsNaN(z), 0, z)
        End Function

        ''' <summary>
        ''' Where the segment (x1, y1)-(x2, y2) crosses the edges, in order along it: {place 0..1 on
        ''' the segment, x, y, height on the edge}.
        ''' </summary>
        Friend Function EdgeCrossings(ByVal tin As GridSettings, ByVal edges As List(Of Integer()), ByVal x1 As Double, ByVal y1 As Double,
                                      ByVal x2 As Double, ByVal y2 As Double) As List(Of Double())
            Dim result As New List(Of Double())
            Dim dx As Double = x2 - x1, dy As Double = y2 - y1
            For Each e As Integer() In edges
                Dim a As Point = tin.Samples(e(0)), b As Point = tin.Samples(e(1))
                Dim ex As Double = b.X - a.X, ey As Double = b.Y - a.Y
                Dim den As Double = dx * ey - dy * ex
                If den = 0 Then Continue For
                Dim t As Double = ((a.X - x1) * ey - (a.Y - y1) * ex) / den
                Dim s As Double = ((a.X - x1) * dy - (a.Y - y1) * dx) / den
                If t >= 0 AndAlso t <= 1 AndAlso s >= 0 AndAlso s <= 1 Then
                    result.Add(New Double() {t, a.X + s * ex, a.Y + s * ey, a.Elevation + s * (b.Elevation - a.Elevation)})
                End If
            Next
            result.Sort(Function(p, q) p(0).CompareTo(q(0)))
            Return result
        End Function

        ''' <summary>
        ''' Contour lines of the TIN at dBaseValue + k * dInterval, in a new line layer at
        ''' sOutFeatureName with the height in field CONTOUR, as 3D lines at that height when bZ.
        ''' Each line is smoothed iSmooth times: every inner vertex moves to the mean of itself and its
        ''' two neighbours (all vertices of a closed line).
        ''' </summary>
        Friend Function CreateContours(ByVal tin As GridSettings, ByVal sOutFeatureName As String, ByVal dBaseValue As Double, ByVal dInterval As Double,
                                       ByVal bZ As Boolean, ByVal iSmooth As Integer) As OgrLayerInfo
            If dInterval <= 0 OrElse tin.Samples.Count = 0 Then Return Nothing
            Dim gType As OSGeo.OGR.wkbGeometryType = If(bZ, OSGeo.OGR.wkbGeometryType.wkbLineString25D, OSGeo.OGR.wkbGeometryType.wkbLineString)
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOutFeatureName, tin.SpatialReference, gType, 0) Then Return Nothing
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn("CONTOUR", OSGeo.OGR.FieldType.OFTReal), 1)
            Dim zMin As Double = tin.Samples.Min(Function(p) CDbl(p.Elevation))
            Dim zMax As Double = tin.Samples.Max(Function(p) CDbl(p.Elevation))
            For k As Long = CLng(Math.Ceiling((zMin - dBaseValue) / dInterval)) To CLng(Math.Floor((zMax - dBaseValue) / dInterval))
                Dim dLevel As Double = dBaseValue + k * dInterval
                For Each line As List(Of Double()) In ContourLines(tin, dLevel)
                    Dim bClosed As Boolean = line.Count > 2 AndAlso line(0) Is line(line.Count - 1)
                    If bClosed Then line.RemoveAt(line.Count - 1)
                    For s As Integer = 1 To iSmooth
                        Dim prev As List(Of Double()) = line.Select(Function(p) CType(p.Clone(), Double())).ToList()
                        For i As Integer = If(bClosed, 0, 1) To If(bClosed, line.Count - 1, line.Count - 2)
                            Dim a As Double() = prev((i + line.Count - 1) Mod line.Count), b As Double() = prev((i + 1) Mod line.Count)
                            line(i) = New Double() {(a(0) + prev(i)(0) + b(0)) / 3, (a(1) + prev(i)(1) + b(1)) / 3}
                        Next
                    Next
                    If bClosed Then line.Add(line(0))
                    Dim g As New OSGeo.OGR.Geometry(gType)
                    For Each p As Double() In line
                        If bZ Then g.AddPoint(p(0), p(1), dLevel) Else g.AddPoint_2D(p(0), p(1))
                    Next
                    AddFeature(info, g, New Dictionary(Of String, Object) From {{"CONTOUR", dLevel}})
                Next
            Next
            Return info
        End Function

        ''' <summary>
        ''' The contour lines at dLevel as lists of points {x, y}; a closed line ends with the same
        ''' point object it starts with. A node at the level counts as above it; a peak just at the
        ''' level gives a line of one place only, which is left out.
        ''' </summary>
        Private Function ContourLines(ByVal tin As GridSettings, ByVal dLevel As Double) As List(Of List(Of Double()))
            ' The crossing on each edge is made once, keyed by the edge, so that the two triangles of
            ' an edge share it; each triangle gives one segment between two edge keys.
            Dim points As New Dictionary(Of Long, Double())
            Dim links As New Dictionary(Of Long, List(Of Long))
            Dim n As Long = tin.Samples.Count
            For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                Dim keys As New List(Of Long)
                For k As Integer = 0 To 2
                    Dim i As Integer = Math.Min(tin.Indices(3 * t + k), tin.Indices(3 * t + (k + 1) Mod 3))
                    Dim j As Integer = Math.Max(tin.Indices(3 * t + k), tin.Indices(3 * t + (k + 1) Mod 3))
                    Dim a As Point = tin.Samples(i), b As Point = tin.Samples(j)
                    If (a.Elevation >= dLevel) = (b.Elevation >= dLevel) Then Continue For
                    Dim key As Long = i * n + j
                    If Not points.ContainsKey(key) Then
                        Dim s As Double = (dLevel - a.Elevation) / (b.Elevation - a.Elevation)
                        points(key) = New Double() {a.X + s * (b.X - a.X), a.Y + s * (b.Y - a.Y)}
                        links(key) = New List(Of Long)
                    End If
                    keys.Add(key)
                Next
                If keys.Count = 2 Then
                    links(keys(0)).Add(keys(1))
                    links(keys(1)).Add(keys(0))
                End If
            Next
            Dim lines As New List(Of List(Of Double()))
            Dim used As New HashSet(Of Long)
            ' Open lines start at an end (one link); what is left afterwards are closed loops.
            For Each bEnds As Boolean In {True, False}
                For Each start As Long In links.Keys
                    If used.Contains(start) OrElse (bEnds AndAlso links(start).Count <> 1) Then Continue For
                    Dim line As New List(Of Double())
                    Dim cur As Long = start
                    Do
                        used.Add(cur)
                        line.Add(points(cur))
                        Dim nextKey As Long = -1
                        For Each k As Long In links(cur)
                            If Not used.Contains(k) Then nextKey = k : Exit For
                        Next
                        If nextKey < 0 Then
                            If Not bEnds AndAlso line.Count > 2 Then line.Add(points(start))
                            Exit Do
                        End If
                        cur = nextKey
                    Loop
                    If line.Any(Function(p) p(0) <> line(0)(0) OrElse p(1) <> line(0)(1)) Then lines.Add(line)
                Next
            Next
            Return lines
        End Function

        ''' <summary>
        ''' Writes the polygons to a new layer at sOutFeatureName, fields kept, with what the TIN
        ''' holds inside each: SURF_AREA (area on the surface), PLAN_AREA (area in plan), MIN_Z, MAX_Z
        ''' and MEAN_Z (the area-weighted mean height). All are 0 for a polygon off the TIN.
        ''' </summary>
        Friend Function PolygonCharacteristics(ByVal oFC As OgrLayerInfo, ByVal sOutFeatureName As String, ByVal tin As GridSettings) As OgrLayerInfo
            Dim info As OgrLayerInfo = NewLayerLike(oFC, sOutFeatureName, oFC.Layer.GetGeomType())
            If info Is Nothing Then Return Nothing
            Dim names As String() = {"SURF_AREA", "PLAN_AREA", "MIN_Z", "MAX_Z", "MEAN_Z"}
            For Each s As String In names
                info.Layer.CreateField(New OSGeo.OGR.FieldDefn(s, OSGeo.OGR.FieldType.OFTReal), 1)
            Next
            oFC.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = oFC.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                Dim dSurf As Double = 0, dPlan As Double = 0, dSumZ As Double = 0
                Dim zMin As Double = Double.MaxValue, zMax As Double = Double.MinValue
                For t As Integer = 0 To tin.Indices.Count \ 3 - 1
                    If g Is Nothing Then Exit For
                    Dim piece As OSGeo.OGR.Geometry = TrianglePolygon(tin, t).Intersection(g)
                    If piece Is Nothing OrElse piece.IsEmpty() Then Continue For
                    Dim dArea As Double = piece.Area()
                    If dArea <= 0 Then Continue For
                    Dim gr As Double() = Gradient(tin, t)
                    dPlan += dArea
                    dSurf += dArea * Math.Sqrt(1 + gr(0) * gr(0) + gr(1) * gr(1))
                    Dim c As OSGeo.OGR.Geometry = piece.Centroid()
                    dSumZ += dArea * PlaneZ(tin, t, c.GetX(0), c.GetY(0))
                    For Each p As Double() In Vertices(piece)
                        Dim z As Double = PlaneZ(tin, t, p(0), p(1))
                        zMin = Math.Min(zMin, z) : zMax = Math.Max(zMax, z)
                    Next
                Next
                Dim values As Double() = If(dPlan > 0, New Double() {dSurf, dPlan, zMin, zMax, dSumZ / dPlan}, New Double() {0, 0, 0, 0, 0})
                Dim fOut As OSGeo.OGR.Feature = WriteFeature(info, f, g, False)
                For i As Integer = 0 To names.Length - 1
                    fOut.SetField(names(i), values(i))
                Next
                info.Layer.CreateFeature(fOut)
                fOut.Dispose()
                f = oFC.Layer.GetNextFeature()
            End While
            Return info
        End Function

        ''' <summary>
        ''' A new layer at sOut of the geometry type, in the source layer's reference, with its
        ''' fields; Nothing when it cannot be made.
        ''' </summary>
        Friend Function NewLayerLike(ByVal src As OgrLayerInfo, ByVal sOut As String, ByVal gType As OSGeo.OGR.wkbGeometryType) As OgrLayerInfo
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOut, src.SpatialReference, gType, 0) Then Return Nothing
            Dim defn As OSGeo.OGR.FeatureDefn = src.Layer.GetLayerDefn()
            For i As Integer = 0 To defn.GetFieldCount() - 1
                info.Layer.CreateField(defn.GetFieldDefn(i), 1)
            Next
            Return info
        End Function

        ''' <summary>
        ''' A feature of the layer with the geometry and the source feature's fields (the source
        ''' fields come first in the layer), written at once unless bWrite is False.
        ''' </summary>
        Friend Function WriteFeature(ByVal info As OgrLayerInfo, ByVal src As OSGeo.OGR.Feature, ByVal g As OSGeo.OGR.Geometry,
                                     Optional ByVal bWrite As Boolean = True) As OSGeo.OGR.Feature
            Dim fOut As New OSGeo.OGR.Feature(info.Layer.GetLayerDefn())
            For i As Integer = 0 To src.GetFieldCount() - 1
                fOut.SetField(i, src.GetFieldAsString(i))
            Next
            If g IsNot Nothing Then fOut.SetGeometry(g)
            If bWrite Then
                info.Layer.CreateFeature(fOut)
                fOut.Dispose()
            End If
            Return fOut
        End Function

        ''' <summary>
        ''' Triangle t as a 2D polygon.
        ''' </summary>
        Friend Function TrianglePolygon(ByVal tin As GridSettings, ByVal t As Integer) As OSGeo.OGR.Geometry
            Dim ring As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLinearRing)
            For k As Integer = 0 To 3
                Dim p As Point = tin.Samples(tin.Indices(3 * t + k Mod 3))
                ring.AddPoint_2D(p.X, p.Y)
            Next
            Dim poly As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon)
            poly.AddGeometry(ring)
            Return poly
        End Function

        ''' <summary>
        ''' The height of triangle t's plane at (x, y).
        ''' </summary>
        Friend Function PlaneZ(ByVal tin As GridSettings, ByVal t As Integer, ByVal x As Double, ByVal y As Double) As Double
            Dim w As Double() = tin.Barycentric(t, x, y)
            Return w(0) * tin.Samples(tin.Indices(3 * t)).Elevation + w(1) * tin.Samples(tin.Indices(3 * t + 1)).Elevation + w(2) * tin.Samples(tin.Indices(3 * t + 2)).Elevation
        End Function

        ''' <summary>
        ''' The rise of triangle t's plane per unit of x and of y: {dz/dx, dz/dy}.
        ''' </summary>
        Friend Function Gradient(ByVal tin As GridSettings, ByVal t As Integer) As Double()
            Dim a As Point = tin.Samples(tin.Indices(3 * t)), b As Point = tin.Samples(tin.Indices(3 * t + 1)), c As Point = tin.Samples(tin.Indices(3 * t + 2))
            Dim ux As Double = b.X - a.X, uy As Double = b.Y - a.Y, uz As Double = b.Elevation - a.Elevation
            Dim vx As Double = c.X - a.X, vy As Double = c.Y - a.Y, vz As Double = c.Elevation - a.Elevation
            Dim det As Double = ux * vy - vx * uy
            Return New Double() {(uz * vy - vz * uy) / det, (vz * ux - uz * vx) / det}
        End Function

        ''' <summary>
        ''' Every vertex {x, y} of the geometry and its parts.
        ''' </summary>
        Friend Function Vertices(ByVal g As OSGeo.OGR.Geometry) As List(Of Double())
            Dim result As New List(Of Double())
            For i As Integer = 0 To g.GetGeometryCount() - 1
                result.AddRange(Vertices(g.GetGeometryRef(i)))
            Next
            For i As Integer = 0 To g.GetPointCount() - 1
                result.Add(New Double() {g.GetX(i), g.GetY(i)})
            Next
            Return result
        End Function
#End Region

    End Module
End Namespace
