Namespace GeoData
''' <summary>
''' Opening, testing and creating vector layers through OGR. The one-name members stand for the same
''' thing under the names their callers use.
''' </summary>
Partial Friend Class OgrLayerInfo
    ''' <summary>
    ''' Opens the first layer of the data source at sPath. Nothing when it cannot be opened or has no
    ''' layer, or when sField is named and the layer has no such field.
    ''' </summary>
    Friend Shared Function Open(ByVal sPath As String, ByVal sField As String, ByVal bUpdate As Boolean) As OgrLayerInfo
        OSGeo.OGR.Ogr.RegisterAll()
        If String.IsNullOrEmpty(sPath) Then Return Nothing
        Dim ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.Open(sPath, If(bUpdate, 1, 0))
        If ds Is Nothing Then Return Nothing
        If ds.GetLayerCount() = 0 Then ds.Dispose() : Return Nothing
        Dim info As New OgrLayerInfo()
        info.Fill(sPath, ds, ds.GetLayerByIndex(0))
        If sField <> "" AndAlso info.Layer.GetLayerDefn().GetFieldIndex(sField) < 0 Then
            ds.Dispose()
            Return Nothing
        End If
        info._fieldName = sField
        Return info
    End Function

    Private _fieldName As String = String.Empty

    ''' <summary>
    ''' The field named when the layer was opened (empty when none was), for the engines that read
    ''' their values from it.
    ''' </summary>
    Friend ReadOnly Property FieldName() As String
        Get
            Return _fieldName
        End Get
    End Property

    Private Sub Fill(ByVal sPath As String, ByVal ds As OSGeo.OGR.DataSource, ByVal lyr As OSGeo.OGR.Layer)
        _path = sPath
        _dataSource = ds
        _layer = lyr
        _featureDefn = lyr.GetLayerDefn()
        _geometryType = lyr.GetGeomType()
        _layerName = lyr.GetName()
        _driverName = DriverFor(sPath)
        _spatialRef = lyr.GetSpatialRef()
        If _spatialRef IsNot Nothing Then _spatialRef.ExportToWkt(_projection)
    End Sub

    Friend Shared Function OpenLayer(ByVal sPath As String, ByVal sField As String, ByVal bUpdate As Boolean) As OgrLayerInfo
        Return Open(sPath, sField, bUpdate)
    End Function

    Friend Shared Function OpenInFC(ByVal sPath As String, ByVal sField As String, ByVal bUpdate As Boolean) As OgrLayerInfo
        Return Open(sPath, sField, bUpdate)
    End Function

    Friend Shared Function OpenFeatureClass(ByVal sPath As String, ByVal sField As String, ByVal bUpdate As Boolean) As OgrLayerInfo
        Return Open(sPath, sField, bUpdate)
    End Function

    ''' <summary>
    ''' True when something already stands at sPath (a file, a folder or a data source OGR opens),
    ''' so an output there would be written over. The driver name is not needed for the test.
    ''' </summary>
    Friend Shared Function Exists(ByVal sPath As String, Optional ByVal sDriver As String = "") As Boolean
        If String.IsNullOrEmpty(sPath) Then Return False
        If IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath) Then Return True
        Dim info As OgrLayerInfo = Open(sPath, "", False)
        If info Is Nothing Then Return False
        info.DataSource.Dispose()
        Return True
    End Function

    Friend Shared Function LayerExists(ByVal sPath As String, Optional ByVal sDriver As String = "") As Boolean
        Return Exists(sPath, sDriver)
    End Function

    Friend Shared Function OutputLayerExists(ByVal sPath As String, Optional ByVal sDriver As String = "") As Boolean
        Return Exists(sPath, sDriver)
    End Function

    Friend Shared Function FeatureLayerExists(ByVal sPath As String, Optional ByVal sDriver As String = "") As Boolean
        Return Exists(sPath, sDriver)
    End Function

    Friend Shared Function IsFileExist(ByVal sPath As String, Optional ByVal sDriver As String = "") As Boolean
        Return Exists(sPath, sDriver)
    End Function

    ''' <summary>
    ''' The OGR driver for a path, by its extension; shapefiles where the extension names no other.
    ''' </summary>
    Friend Shared Function DriverFor(ByVal sPath As String) As String
        Select Case IO.Path.GetExtension(sPath).ToLowerInvariant()
            Case ".gpkg" : Return "GPKG"
            Case ".geojson", ".json" : Return "GeoJSON"
            Case ".kml" : Return "KML"
            Case ".gml" : Return "GML"
            Case Else : Return "ESRI Shapefile"
        End Select
    End Function

    ''' <summary>
    ''' Creates a new data source at sPath with one layer of the geometry type, in the spatial
    ''' reference (none when Nothing), and holds it open for writing. iOptions is not read.
    ''' </summary>
    Friend Function CreateLayer(ByVal sPath As String, ByVal srs As OSGeo.OSR.SpatialReference,
                                ByVal geomType As OSGeo.OGR.wkbGeometryType, ByVal iOptions As Integer) As Boolean
        OSGeo.OGR.Ogr.RegisterAll()
        Dim drv As OSGeo.OGR.Driver = OSGeo.OGR.Ogr.GetDriverByName(DriverFor(sPath))
        If drv Is Nothing Then Return False
        Dim ds As OSGeo.OGR.DataSource = drv.CreateDataSource(sPath, Nothing)
        If ds Is Nothing Then Return False
        Dim lyr As OSGeo.OGR.Layer = ds.CreateLayer(IO.Path.GetFileNameWithoutExtension(sPath), srs, geomType, Nothing)
        If lyr Is Nothing Then ds.Dispose() : Return False
        Fill(sPath, ds, lyr)
        _driver = drv
        Return True
    End Function

    ''' <summary>
    ''' Closes this data source and deletes it with its files.
    ''' </summary>
    Friend Function DeleteDataSource() As Boolean
        If _dataSource IsNot Nothing Then _dataSource.Dispose()
        _dataSource = Nothing
        _layer = Nothing
        OSGeo.OGR.Ogr.RegisterAll()
        Dim drv As OSGeo.OGR.Driver = OSGeo.OGR.Ogr.GetDriverByName(DriverFor(_path))
        Return drv IsNot Nothing AndAlso drv.DeleteDataSource(_path) = 0
    End Function

    ''' <summary>
    ''' The extent of the layer's features.
    ''' </summary>
    Friend Function GetExtent() As BoundingBox
        Dim env As New OSGeo.OGR.Envelope()
        _layer.GetExtent(env, 1)
        Return New BoundingBox(env.MinX, env.MaxX, env.MinY, env.MaxY)
    End Function
End Class
End Namespace
