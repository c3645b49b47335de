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

        Friend Function yx(ByVal raster As RasterFile) As Boolean
            Return Materialize(raster)
        End Function
#Region "TIN copies"
        ''' <summary>
        ''' Finishes a raster made from a TIN on the limited path: it is marked as the limited output
        ''' (Materialize) while still open.
        ''' </summary>
        Friend Function SaveTinCopyInMemory(ByVal raster As RasterFile) As Boolean
            Return Materialize(raster)
        End Function
#End Region

#Region "Band buffers"
#End Region

#Region "Messages to the analyst"
#End Region

#Region "Memory outputs"
#End Region

    End Module
End Namespace
