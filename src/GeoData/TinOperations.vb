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
        ''' Keeps the triangles whose centroid lies inside a polygon of the layer, saved at sOutTinName.
        ''' </summary>
        Friend Function ClipWithPolygons(ByVal tin As GridSettings, ByVal sOutTinName As String, ByVal polygons As OgrLayerInfo) As GridSettings
            Return SelectByPolygons(tin, sOutTinName, polygons, True)
        End Function

        ''' <summary>
        ''' Keeps the triangles whose centroid lies outside every polygon of the layer, saved at sOutTinName.
        ''' </summary>
        Friend Function EraseWithPolygons(ByVal tin As GridSettings, ByVal sOutTinName As String, ByVal polygons As OgrLayerInfo) As GridSettings
            Return SelectByPolygons(tin, sOutTinName, polygons, False)
        End Function

        Private Function SelectByPolygons(ByVal tin As GridSettings, ByVal sOutTinName As String, ByVal polygons As OgrLayerInfo, ByVal bInside As Boolean) As GridSettings
            Dim shapes As New List(Of OSGeo.OGR.Geometry)
            polygons.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = polygons.Layer.GetNextFeature()
            While f IsNot Nothing
                If f.GetGeometryRef() IsNot Nothing Then shapes.Add(f.GetGeometryRef().Clone())
                f.Dispose()
                f = polygons.Layer.GetNextFeature()
            End While
            Dim nTri As Integer = tin.Indices.Count \ 3
            Dim keep(nTri - 1) As Boolean
            For t As Integer = 0 To nTri - 1
                Dim pt As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint)
                pt.AddPoint_2D((tin.Samples(tin.Indices(3 * t)).X + tin.Samples(tin.Indices(3 * t + 1)).X + tin.Samples(tin.Indices(3 * t + 2)).X) / 3,
                               (tin.Samples(tin.Indices(3 * t)).Y + tin.Samples(tin.Indices(3 * t + 1)).Y + tin.Samples(tin.Indices(3 * t + 2)).Y) / 3)
                keep(t) = (shapes.Any(Function(s) s.Contains(pt)) = bInside)
            Next
            Return KeepTriangles(tin, keep, sOutTinName)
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
                Dim f As New OSGeo.OGR.Feature(info.Layer.GetLayerDefn())
                f.SetGeometry(g)
                info.Layer.CreateFeature(f)
                f.Dispose()
            Next
            Return info
        End Function
#End Region

#Region "Products"
#End Region

#Region "Slope, aspect, volume, visibility"
#End Region

#Region "Features, contours and polygons on the TIN"
#End Region

    End Module
End Namespace
