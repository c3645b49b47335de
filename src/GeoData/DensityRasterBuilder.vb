Namespace GeoData
    ''' <summary>
    ''' Rasters built from vector features, and the vector Z tools.
    ''' </summary>
    Friend Module DensityRasterBuilder
#Region "Features, contours and points to rasters"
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
