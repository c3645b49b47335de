' Public enums for the resampling method, cell aggregation and extent handling, with fixed integer
' values that callers may pass as numbers.
Namespace PelmeVik
    Public Enum RasterResampleFunction
        NearestNeighbor = 0
        Bilinear = 1
    End Enum

    Public Enum RasterAggregation
        Sum = 0
        Maximum = 1
        Mean = 2
        Median = 3
        Minimum = 4
    End Enum

    Public Enum RasterExtentHandling
        Expand = 0
        Truncate = 1
    End Enum

End Namespace
