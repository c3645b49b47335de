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
