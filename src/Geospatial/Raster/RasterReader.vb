Imports OSGeo
Imports OSGeo.OGR
Imports OSGeo.OSR
Imports OSGeo.GDAL
Imports System.IO

Namespace Geospatial.Raster
'Raster image management class
Friend Class RasterReader
    'the geotransform, cell size and extent of the raster
    Friend GeoTransform(0 To 5) As Double, PixelSize As Double, MinX As Double, MaxX As Double, MinY As Double, MaxY As Double
    'The projection of the raster layer
    Friend Projection As SpatialReference
    'the wkt text string of projection
    Friend ProjectionWkt As String
    'code page information
    Friend CodePage As String = String.Empty
    'the file path
    Friend FilePath As String
    'Raster image
    Friend RasterDataset As Dataset
    'Band querying results are stored in a list
    Friend Bands As List(Of BandInfo)
    ''' <summary>
    ''' Taken from Bands(0), so a raster with no bands fails in the constructor.
    ''' </summary>
    Friend FirstBand As Band
    'Raster image width
    Friend Width As Int32
    'Raster image height
    Friend Height As Int32
    'number of bands
    Friend BandCount As Integer

    ''' <summary>
    ''' Opens the raster read-only. GeoTransform(1) is used for both axes, so 1000 columns of 30
    ''' units from MinX 500000 give MaxX 530000.
    ''' </summary>
    Friend Sub New(ByVal rasterPath As String)
        'register
        Gdal.AllRegister()
        'open file
        Me.RasterDataset = Gdal.Open(rasterPath, Access.GA_ReadOnly)
        'raster path is recorded
        Me.FilePath = rasterPath
        'The image width of the record
        Me.Width = Me.RasterDataset.RasterXSize
        'The image height of record
        Me.Height = Me.RasterDataset.RasterYSize
        'Records the number of bands
        Me.BandCount = Me.RasterDataset.RasterCount
        'Read the projected WKT character string
        Me.ProjectionWkt = Me.RasterDataset.GetProjectionRef()
        '*********************** coordinate system *****************************
        If Me.ProjectionWkt = String.Empty Then
            ' Without a projection no temporary shapefile is written and CodePage stays empty.
            Me.Projection = Nothing
        ElseIf Me.ProjectionWkt = ProjectionConstants.EmptyProjectionWkt Then
            ' The empty-projection WKT constant is treated like a missing projection.
            Me.Projection = Nothing
        Else
            'the spatial reference of the projection
            Me.Projection = New SpatialReference(Me.ProjectionWkt)
            ' Converts ESRI-style WKT into the form OGR expects before it is written out.
            Me.Projection.MorphFromESRI()

            'coordinate system
            Dim prjhandle = New ProjectionWriter()
            Dim sPrgFileName = PathResolver.ResolvePath(StringTable.GetString(1919), String.Empty)


            ' A point shapefile is created only so that its companion files carry the coordinate
            ' system and code page.
            Dim bCreateShape = prjhandle.CreateShapefile(sPrgFileName, Me.Projection, wkbGeometryType.wkbPoint, 0.0)
            ' Flushed and released before the companion file is read, so its contents are on disk.
            prjhandle.Layer.SyncToDisk()
            prjhandle.Layer.Dispose()
            prjhandle.DataSource.Dispose()

            Dim sCPGFileContent As String = String.Empty
            ' The companion file shares the temporary shapefile's folder and base name.
            Dim sCPG As String = Path.GetDirectoryName(sPrgFileName) & StringTable.GetString(2018) _
                                & Path.GetFileNameWithoutExtension(sPrgFileName) & StringTable.GetString(2021)

            If File.Exists(sCPG) Then
                Dim lstCPG As New FileStream(sCPG, FileMode.Open, FileAccess.Read)
                Dim srCPGFile = New StreamReader(lstCPG)
                Me.CodePage = srCPGFile.ReadToEnd()
                srCPGFile.Close()
                lstCPG.Close()
            Else
                Me.CodePage = String.Empty
            End If


            ' The temporary files are removed only after the code page has been read.
            Dim bDeletePrj As Boolean = prjhandle.DeleteFiles()
        End If

        '**************** the top-left corner and the cell size ******************
        Me.RasterDataset.GetGeoTransform(Me.GeoTransform)

        'Image resolution
        Me.PixelSize = Me.GeoTransform(1)
        'The origin (upper left corner) x
        Me.MinX = Me.GeoTransform(0)
        'The upper left corner y
        Me.MaxY = Me.GeoTransform(3)

        'The lower right corner x
        Me.MaxX = Me.MinX + Me.Width * Me.PixelSize
        'The lower right corner y
        Me.MinY = Me.MaxY - Me.Height * Me.PixelSize

        'The bands, in order
        Me.Bands = New List(Of BandInfo)
        ' GDAL numbers bands from 1, while Bands is indexed from 0.
        For i = 0 To Me.BandCount - 1
            Me.Bands.Add(New BandInfo(Me.RasterDataset.GetRasterBand(i + 1)))
        Next


        'Keep the first band for reading
        Me.FirstBand = Me.Bands(0).Band

        Debug.Print(StringTable.GetString(13043) & Me.ProjectionWkt)
        Debug.Print(StringTable.GetString(13080) & Me.CodePage)

    End Sub

End Class

End Namespace
