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
            _description = _dataset.GetProjectionRef()

            ' An empty projection or one equal to _nullProjection gives no spatial reference and
            ' skips the projection-file step, so _sourcePath stays empty.
            If _description = "" Then
                _spatialReference = Nothing
            ElseIf _description = AppConstants._nullProjection Then
                _spatialReference = Nothing
            Else
                _spatialReference = New SpatialReference(_description)
                If Not _spatialReference Is Nothing Then
                    ' MorphFromESRI converts ESRI-style WKT naming to the standard OGC form.
                    Call _spatialReference.MorphFromESRI()

                End If

                '------------------------------------------------------------------
                'write extent data to the output projection file
                '------------------------------------------------------------------

                Dim pInf As OgrLayerInfo = New OgrLayerInfo
                ' This temporary point layer is created so that a projection file is written next
                ' to it. That file's text becomes _sourcePath.
                Dim sOutProjFile As String = PathHelper.GetTempFileName(ResourceLoader.GetString(1919), "")
                Dim bIsOk As Boolean

                bIsOk = pInf.CreateLayer(sOutProjFile, _spatialReference,
                                            OSGeo.OGR.wkbGeometryType.wkbPoint, 0)
                ' Sync and dispose before the read below, so the projection file is on disk and no
                ' handle is still open.
                pInf.Layer.SyncToDisk()
                pInf.Layer.Dispose()
                pInf.DataSource.Dispose()

                '------------------------------------------------------------------
                ' write the esri projection file
                '------------------------------------------------------------------

                Dim sSRSFile As String = ""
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
                bIsOk = pInf.DeleteDataSource()

            End If

            '  Get the coordinate transform between pixel/line (P,L) raster space, 
            '  <=> georeferenced coordinates (Xp,Yp) 

            _dataset.GetGeoTransform(_geoTransform)

            _originX = _geoTransform(1)
            _originY = _geoTransform(0)

            _rotation = _geoTransform(3)

            _pixelWidth = _originY + _width * _originX
            _pixelHeight = _rotation - _height * _originX

            _bands = New List(Of BandInfo)
            ' GDAL band numbers start at 1, hence i + 1.
            For i As Integer = 0 To _bandCount - 1
                _bands.Add(New BandInfo(_dataset.GetRasterBand(i + 1)))
            Next
            ' Band 1's data type stands for the whole raster. A dataset with no bands throws here.
            _dataType = _bands(0).DataType
            Debug.Print(ResourceLoader.GetString(13164) & _description)
            Debug.Print(ResourceLoader.GetString(13201) & _sourcePath)

        End Sub

    End Class
End Namespace
