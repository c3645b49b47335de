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
#End Region

#Region "Z offset and multiply, polyline Z tools, contour gaps"
#End Region

    End Module
End Namespace
