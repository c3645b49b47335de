Namespace GeoData
    ''' <summary>
    ''' Raster jobs: creation, clipping, editing, terrain, statistics and conversion, on GDAL rasters.
    ''' </summary>
    Friend Module RasterOperations
#Region "Constant, random and plane rasters, clipping"
#End Region

#Region "Erasing, smoothing, inverting, cleaning, type change, projection, resampling"
#End Region

#Region "Reclassification, cell values, polygons, slope, aspect, hillshade"
#End Region

#Region "Volume, cut and fill, plan curvature"
#End Region

#Region "Profile and general curvature"
#End Region

#Region "Focal and point statistics"
#End Region

#Region "Zonal statistics"
#End Region

    End Module
End Namespace
