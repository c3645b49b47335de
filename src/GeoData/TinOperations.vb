Namespace GeoData
    ''' <summary>
    ''' The TIN jobs on GridSettings models: creation, editing, products and analysis.
    ''' </summary>
    Friend Module TinOperations
#Region "Creation and editing"
#End Region

#Region "Products"
#End Region

#Region "Slope, aspect, volume, visibility"
#End Region

#Region "Features, contours and polygons on the TIN"
#End Region

    End Module
End Namespace
