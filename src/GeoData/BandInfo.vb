Namespace GeoData
Partial Friend Class BandInfo
    ''' <summary>
    ''' The least value among the band's cells, no-data cells left out. The cost tools refuse a cost
    ''' raster whose least cost is not above 0.
    ''' </summary>
    Friend ReadOnly Property ComputedMinimum() As Double
        Get
            Dim minMax(1) As Double
            _band.ComputeRasterMinMax(minMax, 0)
            Return minMax(0)
        End Get
    End Property

    ''' <summary>
    ''' The cell width of the raster that holds the band (geotransform coefficient 1).
    ''' </summary>
    Friend ReadOnly Property dXCellSize() As Double
        Get
            Dim gt(5) As Double
            _band.GetDataset().GetGeoTransform(gt)
            Return gt(1)
        End Get
    End Property
End Class
End Namespace
