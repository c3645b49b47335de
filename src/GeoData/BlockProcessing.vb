' Declares a class, private to this module, that bundles an input raster's cell position, a float
' data buffer with its offset and size, and the matching output raster's cell position.
Namespace GeoData
    Friend Module BlockProcessing
        Private Class BlockParameters
            Public Property InRaster As RasterFile
            Public Property InCellX As Integer
            Public Property InCellY As Integer
            Public Property InData As Single()
            Public Property InOffsetX As Integer
            Public Property InOffsetY As Integer
            Public Property InDataSizeX As Integer
            Public Property InDataSizeY As Integer
            Public Property OutRaster As RasterFile
            Public Property OutCellX As Integer
            Public Property OutCellY As Integer
        End Class
    End Module
End Namespace
