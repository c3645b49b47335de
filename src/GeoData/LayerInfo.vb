Namespace GeoData
Partial Friend Class LayerInfo
    ''' <summary>
    ''' Describes a reference dataset, raster or vector: its spatial reference, bounds, cell size
    ''' (rasters) and driver. Nothing when neither GDAL nor OGR opens it.
    ''' </summary>
    Friend Shared Function Open(ByVal sPath As String) As LayerInfo
        If String.IsNullOrEmpty(sPath) Then Return Nothing
        Dim info As New LayerInfo()
        info.FilePath = sPath
        info.Title = IO.Path.GetFileNameWithoutExtension(sPath)
        ' OGR is tried first, so a file it opens is described as a vector layer, never reaches
        ' GDAL, and keeps no Resolution.
        Dim vector As OgrLayerInfo = OgrLayerInfo.Open(sPath, "", False)
        If vector IsNot Nothing Then
            info.SpatialReference = vector.SpatialReference
            info.Bounds = vector.GetExtent()
            info.DriverName = vector.DriverName
            ' The data source is disposed once its reference, extent and driver have been copied
            ' into info.
            vector.DataSource.Dispose()
        Else
            OSGeo.GDAL.Gdal.AllRegister()
            Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(sPath, OSGeo.GDAL.Access.GA_ReadOnly)
            If ds Is Nothing Then Return Nothing
            Dim gt(5) As Double
            ds.GetGeoTransform(gt)
            Dim wkt As String = ds.GetProjectionRef()
            If wkt <> "" Then info.SpatialReference = New OSGeo.OSR.SpatialReference(wkt)
            ' The bounds come from the geotransform: origin (gt(0), gt(3)), cell sizes gt(1) and
            ' gt(5), with the rotation terms ignored. For example, gt = {500000, 30, 0, 4200000,
            ' 0, -30} over 100 x 200 cells gives x 500000 to 503000 and y 4194000 to 4200000.
            info.Bounds = New BoundingBox(gt(0), gt(0) + ds.RasterXSize * gt(1), gt(3) + ds.RasterYSize * gt(5), gt(3))
            ' Only the x cell size is kept.
            info.Resolution = gt(1)
            info.DriverName = ds.GetDriver().ShortName
            ds.Dispose()
        End If
        ' This is reached only when OGR or GDAL opened the path.
        info.IsReady = True
        Return info
    End Function
End Class
End Namespace
