Namespace GeoData
    ''' <summary>
    ''' Finishes the output of a run in limited (unregistered) mode.
    ''' </summary>
    Friend Module Materializer
        ''' <summary>
        ''' Marks a raster output as the limited output of the unregistered software: its metadata
        ''' item LIMITED holds AppConstants.NotLicensedLabel.
        ''' </summary>
        Friend Function Materialize(ByVal raster As RasterFile) As Boolean
            If raster Is Nothing OrElse raster.Dataset Is Nothing Then Return False
            Return raster.Dataset.SetMetadataItem("LIMITED", AppConstants.NotLicensedLabel, "") = 0
        End Function

#Region "Band buffers"
        ''' <summary>
        ''' Writes what the raster's band buffers hold to its file and marks it as the limited
        ''' output (Materialize). False when there is no open raster.
        ''' </summary>
        Friend Function BufferToOutput(ByVal raster As RasterFile) As Boolean
            If raster Is Nothing OrElse raster.Dataset Is Nothing Then Return False
            raster.Dataset.FlushCache()
            Return Materialize(raster)
        End Function
#End Region

#Region "Messages to the analyst"
        ''' <summary>
        ''' Tells the analyst that the output is the limited output of the unregistered software, and
        ''' marks the raster so (Materialize).
        ''' </summary>
        Friend Function MsgToAnalyst(ByVal raster As RasterFile) As Boolean
            Win32Helper.ShowMessage(AppConstants.NotLicensedLabel, "", False)
            Return Materialize(raster)
        End Function
#End Region

#Region "Memory outputs"
        ''' <summary>
        ''' Deletes the data of a limited run's raster output: every cell of its first band becomes
        ''' the band's no-data value (-9999 when it has none), and the output is stamped as in
        ''' Materialize. The file is written through a second handle opened for update, so the
        ''' raster stays open for its caller to close.
        ''' </summary>
        Friend Function DeleteMemOutput(ByVal raster As RasterFile) As Boolean
            If raster Is Nothing OrElse raster.Dataset Is Nothing Then Return False
            Dim noData As Double = If(raster.NoData(1).HasValue, raster.NoData(1).Value, GridConstants.OutNoData)
            Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(raster.Dataset.GetDescription(), OSGeo.GDAL.Access.GA_Update)
            If ds Is Nothing Then Return False
            Dim cells(raster.Width * raster.Height - 1) As Double
            For i As Integer = 0 To cells.Length - 1
                cells(i) = noData
            Next
            Dim band As OSGeo.GDAL.Band = ds.GetRasterBand(1)
            band.SetNoDataValue(noData)
            Dim bOk As Boolean = band.WriteRaster(0, 0, raster.Width, raster.Height, cells, raster.Width, raster.Height, 0, 0) = 0
            bOk = bOk And ds.SetMetadataItem("LIMITED", AppConstants.NotLicensedLabel, "") = 0
            ds.FlushCache()
            ds.Dispose()
            Return bOk
        End Function
#End Region

    End Module
End Namespace
