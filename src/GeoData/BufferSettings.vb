Namespace GeoData
    Friend Module BufferSettings
        ''' <summary>
        ''' 2560 * 1024 bytes is 2.5 MiB, which is below BufferLimit's 4 MiB.
        ''' </summary>
        Private _bufferSize As Integer = 2560 * 1024

        Friend ReadOnly Property BufferSize() As Integer
            Get
                Return _bufferSize
            End Get
        End Property

        ''' <summary>
        ''' A new line layer at sOut of the raster's contour lines at dBaseValue plus every multiple of
        ''' dInterval (GDAL's contouring; no-data cells left out), with the fields ID and Elevation;
        ''' with bZ the lines are 3D at their level. iSmooth passes each move every inner vertex to a
        ''' quarter of each neighbour plus half of itself (the ends stay). The layer is held open.
        ''' Nothing when dInterval is not positive or the layer cannot be made.
        ''' </summary>
        Friend Function RasterContours(ByVal raster As RasterFile, ByVal sOut As String, ByVal dBaseValue As Double,
                                       ByVal dInterval As Double, ByVal iSmooth As Integer, ByVal bZ As Boolean) As OgrLayerInfo
            If dInterval <= 0 Then Return Nothing
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sOut, raster.SpatialReference,
                                    If(bZ, OSGeo.OGR.wkbGeometryType.wkbLineString25D, OSGeo.OGR.wkbGeometryType.wkbLineString), 0) Then Return Nothing
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn("ID", OSGeo.OGR.FieldType.OFTInteger), 1)
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn("Elevation", OSGeo.OGR.FieldType.OFTReal), 1)
            Dim nd As Double? = raster.NoData(1)
            If OSGeo.GDAL.Gdal.ContourGenerate(raster.Bands(0).Band, dInterval, dBaseValue, If(nd.HasValue, 1, 0),
                                               If(nd.HasValue, nd.Value, 0), info.Layer, 0, 1) <> 0 Then
                info.DeleteDataSource()
                Return Nothing
            End If
            If iSmooth <= 0 Then Return info
            info.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = info.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                Dim n As Integer = g.GetPointCount()
                For pass As Integer = 1 To iSmooth
                    Dim xs(n - 1) As Double
                    Dim ys(n - 1) As Double
                    For i As Integer = 0 To n - 1
                        xs(i) = g.GetX(i)
                        ys(i) = g.GetY(i)
                    Next
                    For i As Integer = 1 To n - 2
                        Dim x As Double = (xs(i - 1) + 2 * xs(i) + xs(i + 1)) / 4
                        Dim y As Double = (ys(i - 1) + 2 * ys(i) + ys(i + 1)) / 4
                        If bZ Then g.SetPoint(i, x, y, g.GetZ(i)) Else g.SetPoint_2D(i, x, y)
                    Next
                Next
                f.SetGeometry(g)
                info.Layer.SetFeature(f)
                f.Dispose()
                f = info.Layer.GetNextFeature()
            End While
            Return info
        End Function
    End Module
End Namespace
