' The tests share one GDAL in one process: run them one at a time (test classes in parallel
' have crashed the runner now and then).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes the tests' small inputs through GDAL and OGR, in a new temp folder each: GeoTIFF rasters,
''' vector layers from WKT with numeric fields, and reads rasters back.
''' </summary>
Public Module TestData
    Public Const Utm33 As Integer = 32633

    ''' <summary>The top-left corner MakeRaster puts a raster at; the WKT helpers below count from it.</summary>
    Public Const X0 As Double = 500000
    Public Const Y0 As Double = 4000000

    ''' <summary>A square polygon of side size from (X0 + x, Y0 + y), counterclockwise.</summary>
    Public Function Sq(ByVal x As Double, ByVal y As Double, ByVal size As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POLYGON (({0} {1},{2} {1},{2} {3},{0} {3},{0} {1}))", X0 + x, Y0 + y, X0 + x + size, Y0 + y + size)
    End Function

    ''' <summary>A rectangle polygon, its corners given relative to (X0, Y0), clockwise.</summary>
    Public Function Box(ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POLYGON (({0} {1},{0} {3},{2} {3},{2} {1},{0} {1}))", X0 + ax, Y0 + ay, X0 + bx, Y0 + by)
    End Function

    ''' <summary>The point (X0 + x, Y0 + y).</summary>
    Public Function Pt(ByVal x As Double, ByVal y As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POINT ({0} {1})", X0 + x, Y0 + y)
    End Function

    ''' <summary>A new empty folder under the temp folder.</summary>
    Public Function NewFolder() As String
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pvtest_" & Guid.NewGuid().ToString("N").Substring(0, 10))
        IO.Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Public Function Wkt(ByVal epsg As Integer) As String
        Dim sr As New OSGeo.OSR.SpatialReference("")
        sr.ImportFromEPSG(epsg)
        Dim s As String = ""
        sr.ExportToWkt(s)
        Return s
    End Function

    ''' <summary>
    ''' A one-band Float64 GeoTIFF of values (row by row from the top), with square cells of
    ''' cellSize whose top-left corner is (left, top).
    ''' </summary>
    Public Function MakeRaster(ByVal sPath As String, ByVal width As Integer, ByVal height As Integer, ByVal values As Double(),
                               Optional ByVal cellSize As Double = 10, Optional ByVal left As Double = 500000,
                               Optional ByVal top As Double = 4000000, Optional ByVal noData As Double = -9999,
                               Optional ByVal epsg As Integer = Utm33) As String
        OSGeo.GDAL.Gdal.AllRegister()
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.GetDriverByName("GTiff").Create(sPath, width, height, 1, OSGeo.GDAL.DataType.GDT_Float64, Nothing)
        ds.SetGeoTransform(New Double() {left, cellSize, 0, top, 0, -cellSize})
        If epsg <> 0 Then ds.SetProjection(Wkt(epsg))
        Dim band As OSGeo.GDAL.Band = ds.GetRasterBand(1)
        band.SetNoDataValue(noData)
        band.WriteRaster(0, 0, width, height, values, width, height, 0, 0)
        ds.FlushCache()
        ds.Dispose()
        Return sPath
    End Function

    ''' <summary>All cells of band 1, row by row from the top.</summary>
    Public Function ReadRaster(ByVal sPath As String, Optional ByRef width As Integer = 0, Optional ByRef height As Integer = 0) As Double()
        OSGeo.GDAL.Gdal.AllRegister()
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(sPath, OSGeo.GDAL.Access.GA_ReadOnly)
        width = ds.RasterXSize
        height = ds.RasterYSize
        Dim values(width * height - 1) As Double
        ds.GetRasterBand(1).ReadRaster(0, 0, width, height, values, width, height, 0, 0)
        ds.Dispose()
        Return values
    End Function

    ''' <summary>A raster at name in the folder of values, w cells across (MakeRaster's grid).</summary>
    Public Function Grid(ByVal sDir As String, ByVal name As String, ByVal values As Double(), Optional ByVal w As Integer = 3) As String
        Return MakeRaster(IO.Path.Combine(sDir, name), w, values.Length \ w, values)
    End Function

    ''' <summary>The raster's cells match the expected ones within 0.001.</summary>
    Public Sub AssertGrid(ByVal expected As Double(), ByVal sPath As String)
        Dim actual As Double() = ReadRaster(sPath)
        Assert.Equal(expected.Length, actual.Length)
        For i As Integer = 0 To expected.Length - 1
            Assert.True(Math.Abs(expected(i) - actual(i)) < 0.001, "cell " & i & ": expected " & expected(i) & ", got " & actual(i))
        Next
    End Sub

    ''' <summary>The job refused valid inputs behind the licence (returned 1) and wrote nothing.</summary>
    Public Sub Refused(ByVal result As Integer, ByVal sOut As String)
        Assert.Equal(1, result)
        Assert.False(IO.File.Exists(sOut))
    End Sub

    ''' <summary>
    ''' The job refuses at its own checks (1), before the licence, whose refusal would print
    ''' NoLicenseMessage.
    ''' </summary>
    Public Sub StopsBeforeLicence(ByVal job As Func(Of Integer))
        Dim result As Integer
        Dim sPrinted As String = Printed(Sub() result = job())
        Assert.Equal(1, result)
        Assert.DoesNotContain(AppConstants.NoLicenseMessage, sPrinted)
    End Sub

    ''' <summary>What the action writes to standard output.</summary>
    Public Function Printed(ByVal action As Action) As String
        Dim was As IO.TextWriter = Console.Out
        Dim sw As New IO.StringWriter()
        Console.SetOut(sw)
        Try
            action()
        Finally
            Console.SetOut(was)
        End Try
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' A job's last checks on valid input sIn: an existing output is refused (1); with it gone the
    ''' licence refuses (1) and nothing is written.
    ''' </summary>
    Public Sub OutputThenLicenceRefused(ByVal job As Func(Of String, String, Integer), ByVal sIn As String, ByVal sOut As String)
        IO.File.WriteAllText(sOut, "")
        Assert.Equal(1, job(sIn, sOut))
        IO.File.Delete(sOut)
        Refused(job(sIn, sOut), sOut)
    End Sub

    ''' <summary>
    ''' A layer (shapefile unless the extension names another driver) of the WKT geometries, with
    ''' one Real field per name in fields, each feature taking its row of values.
    ''' </summary>
    Public Function MakeLayer(ByVal sPath As String, ByVal geomType As OSGeo.OGR.wkbGeometryType, ByVal wkts As String(),
                              Optional ByVal fields As String() = Nothing, Optional ByVal values As Double()() = Nothing,
                              Optional ByVal epsg As Integer = Utm33) As String
        OSGeo.OGR.Ogr.RegisterAll()
        Dim info As New OgrLayerInfo()
        Dim sr As OSGeo.OSR.SpatialReference = Nothing
        If epsg <> 0 Then sr = New OSGeo.OSR.SpatialReference(Wkt(epsg))
        info.CreateLayer(sPath, sr, geomType, 0)
        If fields Is Nothing Then fields = New String() {}
        For Each name As String In fields
            info.Layer.CreateField(New OSGeo.OGR.FieldDefn(name, OSGeo.OGR.FieldType.OFTReal), 1)
        Next
        For i As Integer = 0 To wkts.Length - 1
            Dim f As New OSGeo.OGR.Feature(info.Layer.GetLayerDefn())
            f.SetGeometry(OSGeo.OGR.Geometry.CreateFromWkt(wkts(i)))
            For j As Integer = 0 To fields.Length - 1
                f.SetField(fields(j), values(i)(j))
            Next
            info.Layer.CreateFeature(f)
            f.Dispose()
        Next
        info.DataSource.Dispose()
        Return sPath
    End Function

    ''' <summary>The geometries of a layer as WKT, and the named field's values.</summary>
    Public Function ReadLayer(ByVal sPath As String, Optional ByVal field As String = "", Optional ByRef fieldValues As List(Of Double) = Nothing) As List(Of String)
        Dim info As OgrLayerInfo = OgrLayerInfo.Open(sPath, "", False)
        Dim result As New List(Of String)
        fieldValues = New List(Of Double)
        info.Layer.ResetReading()
        Dim f As OSGeo.OGR.Feature = info.Layer.GetNextFeature()
        While f IsNot Nothing
            Dim s As String = ""
            If f.GetGeometryRef() IsNot Nothing Then f.GetGeometryRef().ExportToWkt(s)
            result.Add(s)
            If field <> "" Then fieldValues.Add(f.GetFieldAsDouble(field))
            f = info.Layer.GetNextFeature()
        End While
        info.DataSource.Dispose()
        Return result
    End Function

    ''' <summary>A TIN file of the nodes {x, y, z}, triangulated, in the reference of epsg (none when 0).</summary>
    Public Function MakeTin(ByVal sPath As String, ByVal nodes As Double()(), Optional ByVal epsg As Integer = Utm33) As String
        Dim tin As New GridSettings()
        For Each p As Double() In nodes
            tin.Samples.Add(New Point(p(0), p(1), CSng(p(2)), 0))
        Next
        If epsg <> 0 Then
            tin.Wkt = Wkt(epsg)
            tin.SpatialReference = New OSGeo.OSR.SpatialReference(tin.Wkt)
        End If
        tin.Triangulate()
        tin.Save(sPath)
        Return sPath
    End Function

    ''' <summary>The TIN file at sPath, loaded.</summary>
    Friend Function LoadTin(ByVal sPath As String) As GridSettings
        Dim tin As New GridSettings()
        Assert.True(tin.Load(sPath))
        Return tin
    End Function
End Module
