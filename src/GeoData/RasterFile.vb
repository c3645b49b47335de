Imports OSGeo.OSR

Namespace GeoData
    Partial Friend Class RasterFile
        Friend Sub New(ByVal dsPath As String)
            ' GetGeoTransform fills six coefficients, so the array needs six elements (New
            ' Double(5)).
            _geoTransform = New Double(5) {}
            _sourcePath = String.Empty
            ' Drivers must be registered before Gdal.Open can recognise the file format.
            OSGeo.GDAL.Gdal.AllRegister()

            '  Open the dataset
            _dataset = OSGeo.GDAL.Gdal.Open(dsPath, OSGeo.GDAL.Access.GA_ReadOnly)
            _name = dsPath
            _width = _dataset.RasterXSize
            _height = _dataset.RasterYSize
            _bandCount = _dataset.RasterCount
            _projectionWkt = _dataset.GetProjectionRef()

            ' An empty projection or one equal to _nullProjection gives no spatial reference and
            ' skips the projection-file step, so _sourcePath stays empty.
            If _projectionWkt = "" Then
                _spatialReference = Nothing
            ElseIf _projectionWkt = AppConstants._nullProjection Then
                _spatialReference = Nothing
            Else
                _spatialReference = New SpatialReference(_projectionWkt)
                If Not _spatialReference Is Nothing Then
                    ' MorphFromESRI converts ESRI-style WKT naming to the standard OGC form.
                    Call _spatialReference.MorphFromESRI()

                End If

                '------------------------------------------------------------------
                'create a temporary layer, so that its projection file is written
                '------------------------------------------------------------------

                Dim pInf As OgrLayerInfo = New OgrLayerInfo
                ' This temporary point layer is created so that a projection file is written next
                ' to it. That file's text becomes _sourcePath.
                Dim sOutProjFile As String = PathHelper.GetTempFileName(ResourceLoader.GetString(1919), "")
                pInf.CreateLayer(sOutProjFile, _spatialReference,
                                 OSGeo.OGR.wkbGeometryType.wkbPoint, 0)
                ' Sync and dispose before the read below, so the projection file is on disk and no
                ' handle is still open.
                pInf.Layer.SyncToDisk()
                pInf.Layer.Dispose()
                pInf.DataSource.Dispose()

                '------------------------------------------------------------------
                ' read the esri projection file
                '------------------------------------------------------------------

                Dim sESRIProjFile As String = System.IO.Path.GetDirectoryName(sOutProjFile) _
                            & ResourceLoader.GetString(2018) & System.IO.Path.GetFileNameWithoutExtension(sOutProjFile) _
                            & ResourceLoader.GetString(2021)

                ' If no projection file was written, _sourcePath is left empty rather than raising
                ' an error.
                If System.IO.File.Exists(sESRIProjFile) Then
                    Dim Fs As System.IO.FileStream = New System.IO.FileStream(sESRIProjFile, IO.FileMode.Open, IO.FileAccess.Read)
                    Dim sr As System.IO.StreamReader = New System.IO.StreamReader(Fs)
                    _sourcePath = sr.ReadToEnd
                    sr.Close()
                    Fs.Close()
                Else
                    _sourcePath = ""
                End If
                ' The temporary data source is deleted only after the projection text has been
                ' read.
                pInf.DeleteDataSource()

            End If

            '  Get the coordinate transform between pixel/line (P,L) raster space, 
            '  <=> georeferenced coordinates (Xp,Yp) 

            _dataset.GetGeoTransform(_geoTransform)

            _originX = _geoTransform(0)
            _originY = _geoTransform(3)

            _rotation = _geoTransform(2)

            _pixelWidth = _geoTransform(1)
            _pixelHeight = _geoTransform(5)

            _bands = New List(Of BandInfo)
            ' GDAL band numbers start at 1, hence i + 1.
            For i As Integer = 0 To _bandCount - 1
                _bands.Add(New BandInfo(_dataset.GetRasterBand(i + 1)))
            Next
            ' Band 1's data type stands for the whole raster. A dataset with no bands throws here.
            _dataType = _bands(0).DataType
            Debug.Print(ResourceLoader.GetString(13164) & _projectionWkt)
            Debug.Print(ResourceLoader.GetString(13201) & _sourcePath)

        End Sub

        ''' <summary>
        ''' True when a file or folder already stands at the path, so an output there would be
        ''' written over.
        ''' </summary>
        Friend Shared Function Exists(ByVal sPath As String) As Boolean
            If String.IsNullOrEmpty(sPath) Then Return False
            Return IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath)
        End Function

        Friend Shared Function PathExists(ByVal sPath As String) As Boolean
            Return Exists(sPath)
        End Function

        Friend Shared Function CheckExists(ByVal sPath As String) As Boolean
            Return Exists(sPath)
        End Function

        Friend Shared Function RasterExists(ByVal sPath As String) As Boolean
            Return Exists(sPath)
        End Function

        Friend Shared Function IsFileExist(ByVal sPath As String) As Boolean
            Return Exists(sPath)
        End Function

        ''' <summary>
        ''' Writes what is pending and releases the dataset and its bands.
        ''' </summary>
        Friend Function Close() As Boolean
            If _dataset Is Nothing Then Return False
            _dataset.FlushCache()
            _dataset.Dispose()
            _dataset = Nothing
            _bands.Clear()
            Return True
        End Function

        Friend Function CloseDS() As Boolean
            Return Close()
        End Function

        Friend Function CloseRasterLayer() As Boolean
            Return Close()
        End Function

        Friend Function CloseDataset() As Boolean
            Return Close()
        End Function

        ''' <summary>
        ''' The six GDAL geotransform coefficients: left, cell width, 0, top, 0, minus cell height.
        ''' </summary>
        Friend ReadOnly Property GeoTransform() As Double()
            Get
                Return _geoTransform
            End Get
        End Property

        ''' <summary>
        ''' The raster's extent.
        ''' </summary>
        Friend Function GetBounds() As BoundingBox
            Return New BoundingBox(_geoTransform(0), _geoTransform(0) + _width * _geoTransform(1),
                                   _geoTransform(3) + _height * _geoTransform(5), _geoTransform(3))
        End Function

        ''' <summary>
        ''' All cells of a band (1 for the first), row by row from the top.
        ''' </summary>
        Friend Function ReadValues(Optional ByVal iBand As Integer = 1) As Double()
            Dim values(_width * _height - 1) As Double
            _bands(iBand - 1).Band.ReadRaster(0, 0, _width, _height, values, _width, _height, 0, 0)
            Return values
        End Function

        ''' <summary>
        ''' The band's no-data value, or Nothing when it has none.
        ''' </summary>
        Friend Function NoData(Optional ByVal iBand As Integer = 1) As Double?
            If _bands(iBand - 1).NoDataFlag = 0 Then Return Nothing
            Return _bands(iBand - 1).NoDataValue
        End Function

        ''' <summary>
        ''' Writes a one-band GeoTIFF of the values (row by row from the top) at sPath, with the
        ''' geotransform, projection and no-data value (none when Nothing) given, and opens it.
        ''' </summary>
        Friend Shared Function Create(ByVal sPath As String, ByVal width As Integer, ByVal height As Integer,
                                      ByVal geoTransform As Double(), ByVal sWkt As String, ByVal values As Double(),
                                      ByVal noData As Double?,
                                      Optional ByVal dataType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32) As RasterFile
            Dim ds As OSGeo.GDAL.Dataset = CreateDataset(sPath, width, height, geoTransform, sWkt, values, noData, dataType)
            If ds Is Nothing Then Return Nothing
            ds.FlushCache()
            ds.Dispose()
            Return New RasterFile(sPath)
        End Function

        ''' <summary>
        ''' The GeoTIFF of Create, left open for update; Nothing when GDAL cannot create it.
        ''' </summary>
        Friend Shared Function CreateDataset(ByVal sPath As String, ByVal width As Integer, ByVal height As Integer,
                                             ByVal geoTransform As Double(), ByVal sWkt As String, ByVal values As Double(),
                                             ByVal noData As Double?, ByVal dataType As OSGeo.GDAL.DataType) As OSGeo.GDAL.Dataset
            OSGeo.GDAL.Gdal.AllRegister()
            Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.GetDriverByName("GTiff").Create(sPath, width, height, 1, dataType, Nothing)
            If ds Is Nothing Then Return Nothing
            ds.SetGeoTransform(geoTransform)
            If Not String.IsNullOrEmpty(sWkt) Then ds.SetProjection(sWkt)
            Dim band As OSGeo.GDAL.Band = ds.GetRasterBand(1)
            If noData.HasValue Then band.SetNoDataValue(noData.Value)
            band.WriteRaster(0, 0, width, height, values, width, height, 0, 0)
            Return ds
        End Function

        ''' <summary>
        ''' Create with the size, geotransform and projection of a template raster.
        ''' </summary>
        Friend Shared Function CreateLike(ByVal sPath As String, ByVal template As RasterFile, ByVal values As Double(),
                                          ByVal noData As Double?,
                                          Optional ByVal dataType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32) As RasterFile
            Return Create(sPath, template.Width, template.Height, template.GeoTransform, template.Dataset.GetProjectionRef(),
                          values, noData, dataType)
        End Function
    End Class
End Namespace
