Namespace GeoData
    ''' <summary>
    ''' Kinds of geometry the vector tools ask for.
    ''' </summary>
    Friend Enum ARGeometryType
        Line
    End Enum

    ''' <summary>
    ''' Names that go with the geometry kinds.
    ''' </summary>
    Friend Module ExtraMethods
        ''' <summary>
        ''' The OGR driver name that a layer must report (OgrLayerInfo.DriverName) to be taken as a
        ''' layer of this kind: the shapefile driver, whose line layers hold the polylines Z.
        ''' </summary>
        Friend Function DriverNameFor(ByVal geometryType As ARGeometryType) As String
            Return OgrLayerInfo.DriverFor(".shp")
        End Function
    End Module
End Namespace
