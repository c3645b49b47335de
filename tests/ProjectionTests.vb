''' <summary>
''' PrivoViaRun.ProjectionAndSettings.vb: reprojection of features behind the licence gate, then the
''' settings, log and licence functions of the same file.
''' </summary>
Public Class ProjectionTests
    ' Web Mercator: x = R * longitude in radians, y = R * asinh(tan(latitude)), R = 6378137.
    ' 15 degrees east gives R * pi / 12; 45 degrees north gives R * asinh(1) = R * ln(1 + sqrt 2).
    Private Const X15 As Double = 1669792.3618991
    ''' <summary>
    ''' pi / 12 is about 0.2617994 and asinh(1) about 0.8813736; each times 6378137 gives these
    ''' values, which are compared to three decimal places.
    ''' </summary>
    Private Const Y45 As Double = 5621521.4861928

    ''' <summary>Each feature's points as x, y pairs, in reading order.</summary>
    Private Shared Function Coords(ByVal sPath As String) As List(Of Double())
        ' Reads a layer back as one flat array per feature, x0, y0, x1, y1 and so on, so a whole
        ' geometry can be compared by index.
        Dim info As OgrLayerInfo = OgrLayerInfo.Open(sPath, "", False)
        Dim result As New List(Of Double())
        info.Layer.ResetReading()
        Dim f As OSGeo.OGR.Feature = info.Layer.GetNextFeature()
        While f IsNot Nothing
            Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
            ' A polygon holds its rings as sub-geometries, so only its first ring is read; a
            ' linestring has none and its own points are read.
            If g.GetGeometryCount() > 0 Then g = g.GetGeometryRef(0)
            Dim xy As New List(Of Double)
            For i As Integer = 0 To g.GetPointCount() - 1
                xy.Add(g.GetX(i))
                xy.Add(g.GetY(i))
            Next
            result.Add(xy.ToArray())
            f = info.Layer.GetNextFeature()
        End While
        info.DataSource.Dispose()
        Return result
    End Function

    ''' <summary>The engine call that ProjectFeatures makes after the gate, with its arguments.</summary>
    Private Shared Function Project(ByVal sIn As String, ByVal sOut As String, ByVal sRef As String) As Boolean
        Dim pIn As OgrLayerInfo = OgrLayerInfo.OpenLayer(sIn, "", False)
        ' Only the reference's spatial reference is passed, so the reference may be a raster or a
        ' vector layer. ProjectLayer returns Nothing for an input without a spatial reference, as
        ' the last check below shows, and Project then gives False.
        Dim pOut As OgrLayerInfo = DensityRasterBuilder.ProjectLayer(pIn, sOut, LayerInfo.Open(sRef).SpatialReference)
        pIn.DataSource.Dispose()
        If pOut Is Nothing Then Return False
        pOut.Layer.Dispose()
        pOut.DataSource.Dispose()
        Return True
    End Function

    <Fact>
    Public Sub ProjectFeatures_ChecksInputsIsRefusedThenReprojectsKeepingAttributes()
        Dim d As String = TestData.NewFolder()
        Dim sIn As String = TestData.MakeLayer(IO.Path.Combine(d, "in.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
                                               {"LINESTRING (0 0,15 45)", "LINESTRING (-15 0,15 0)"}, {"height"},
                                               {New Double() {12.5}, New Double() {-3}}, 4326)
        ' sEmpty has no features; it serves both as an empty input and as an output path that
        ' already exists.
        Dim sEmpty As String = TestData.MakeLayer(IO.Path.Combine(d, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {}, epsg:=4326)
        Dim sRef As String = TestData.MakeRaster(IO.Path.Combine(d, "ref.tif"), 2, 2, {1, 2, 3, 4}, epsg:=3857)
        Dim sNoSrs As String = TestData.MakeRaster(IO.Path.Combine(d, "nosrs.tif"), 2, 2, {1, 2, 3, 4}, epsg:=0)
        Dim sOut As String = IO.Path.Combine(d, "out.shp")
        Dim run As New PelmeVik.PrivoViaRun()

        ' Each check returns 1: a missing input, an input without features, an existing output, a
        ' missing reference, and a reference raster made with epsg 0, which has no spatial
        ' reference.
        Assert.Equal(1, run.ProjectFeatures(IO.Path.Combine(d, "missing.shp"), sOut, sRef))
        Assert.Equal(1, run.ProjectFeatures(sEmpty, sOut, sRef))
        Assert.Equal(1, run.ProjectFeatures(sIn, sEmpty, sRef))
        Assert.Equal(1, run.ProjectFeatures(sIn, sOut, IO.Path.Combine(d, "missing.tif")))
        Assert.Equal(1, run.ProjectFeatures(sIn, sOut, sNoSrs))
        ' Valid inputs: refused by the licence, nothing written.
        Assert.Equal(1, run.ProjectFeatures(sIn, sOut, sRef))
        Assert.False(IO.File.Exists(sOut))

        ' Project runs the engine past the licence gate, so the output can be checked.
        Assert.True(Project(sIn, sOut, sRef))
        Dim xy As List(Of Double()) = Coords(sOut)
        Assert.Equal(2, xy.Count)
        ' Latitude 0 maps to y 0, and longitude -15 to -X15, so the second line runs from (-X15,
        ' 0) to (X15, 0).
        Dim expected As Double()() = {New Double() {0, 0, X15, Y45}, New Double() {-X15, 0, X15, 0}}
        For i As Integer = 0 To 1
            For j As Integer = 0 To 3
                Assert.Equal(expected(i)(j), xy(i)(j), 3)
            Next
        Next
        Dim heights As List(Of Double) = Nothing
        TestData.ReadLayer(sOut, "height", heights)
        Assert.Equal(New Double() {12.5, -3}, heights.ToArray())
        Dim srOut As OSGeo.OSR.SpatialReference = LayerInfo.Open(sOut).SpatialReference
        ' IsSame gives a nonzero integer when the two references match, so the output carries the
        ' reference's EPSG 3857, not the input's 4326.
        Assert.NotEqual(0, srOut.IsSame(LayerInfo.Open(sRef).SpatialReference))
        Assert.Equal(OSGeo.OGR.wkbGeometryType.wkbLineString, OgrLayerInfo.Open(sOut, "", False).GeometryType)
    End Sub

    <Fact>
    Public Sub ProjectLayer_FollowsTheReferenceAndStopsWithoutASource()
        ' The layer takes MakeLayer's default spatial reference, which the expected coordinates
        ' treat as UTM 33 north.
        Dim d As String = TestData.NewFolder()
        ' UTM 33 north to UTM 33 south differ only by the false northing of 10000000 m. The ring
        ' runs clockwise, as a shapefile stores an outer ring.
        Dim sIn As String = TestData.MakeLayer(IO.Path.Combine(d, "in.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
                                               {"POLYGON ((500000 4000000,500000 4000100,500100 4000000,500000 4000000))"},
                                               {"a", "b"}, {New Double() {1, 2}})
        ' Only this point layer's spatial reference matters; its point plays no part.
        Dim sSouth As String = TestData.MakeLayer(IO.Path.Combine(d, "south.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {"POINT (0 0)"}, epsg:=32733)
        Assert.True(Project(sIn, IO.Path.Combine(d, "s.shp"), sSouth))
        Dim south As Double() = Coords(IO.Path.Combine(d, "s.shp"))(0)
        ' Each northing gains exactly 10000000, so 4000000 becomes 14000000 and 4000100 becomes
        ' 14000100, while eastings stay; the fourth point repeats the first to close the ring.
        Dim expected As Double() = {500000, 14000000, 500000, 14000100, 500100, 14000000, 500000, 14000000}
        For i As Integer = 0 To 7
            Assert.Equal(expected(i), south(i), 6)
        Next
        Dim b As List(Of Double) = Nothing
        TestData.ReadLayer(IO.Path.Combine(d, "s.shp"), "b", b)
        Assert.Equal(2.0, b(0))

        ' The same reference: the geometry is copied as it is.
        Dim sSame As String = TestData.MakeRaster(IO.Path.Combine(d, "same.tif"), 1, 1, {0})
        Assert.True(Project(sIn, IO.Path.Combine(d, "n.shp"), sSame))
        Assert.Equal(New Double() {500000, 4000000, 500000, 4000100, 500100, 4000000, 500000, 4000000}, Coords(IO.Path.Combine(d, "n.shp"))(0))

        ' An input without a spatial reference has nothing to transform from: no output.
        Dim sBare As String = TestData.MakeLayer(IO.Path.Combine(d, "bare.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {"POINT (1 2)"}, epsg:=0)
        Assert.False(Project(sBare, IO.Path.Combine(d, "x.shp"), sSouth))
        Assert.False(IO.File.Exists(IO.Path.Combine(d, "x.shp")))
    End Sub

    <Fact>
    Public Sub UseProgressDialog_StoresTheFlag()
        Dim run As New PelmeVik.PrivoViaRun()
        Dim before As Boolean = SettingsModule.Settings.useProgress
        Assert.Equal(0, run.UseProgressDialog(False))
        Assert.False(SettingsModule.Settings.useProgress)
        Assert.Equal(0, run.UseProgressDialog(True))
        Assert.True(SettingsModule.Settings.useProgress)
        ' The setting is shared state, so its earlier value is put back for other tests.
        SettingsModule.Settings.useProgress = before
    End Sub

    <Fact>
    Public Sub WriteLogEntry_WritesTheMessageUnderTheFunctionName()
        Dim run As New PelmeVik.PrivoViaRun()
        Dim result As Integer
        ' The logged line is the function name, a colon and the message; the call itself returns
        ' 0.
        Assert.Contains("Caller.Step: entry 42", Printed(Sub() result = run.WriteLogEntry("entry 42", "Caller.Step")))
        Assert.Equal(0, result)
    End Sub

    <Fact>
    Public Sub SetTempFolder_StoresAWritableFolder()
        Dim run As New PelmeVik.PrivoViaRun()
        Dim d As String = TestData.NewFolder()
        Try
            Assert.Equal(0, run.SetTempFolder(d))
            Assert.Equal(d, Win32Helper.GetSetting("TempDirectory"))
        Finally
            ' The setting goes back to the system temp folder even when an assertion fails, so it
            ' never stays pointed at the test folder.
            Win32Helper.SetSetting("TempDirectory", IO.Path.GetTempPath())
        End Try
    End Sub

    <Fact>
    Public Sub IsLicensed_NoRegisteredKeyHere()
        ' 1 means not licensed, as no key is registered on the test machine.
        Assert.Equal(1, New PelmeVik.PrivoViaRun().IsLicensed())
    End Sub

    <Fact>
    Public Sub ReleaseLicense_NothingToReleaseReturnsOne()
        Assert.Equal(1, New PelmeVik.PrivoViaRun().ReleaseLicense())
    End Sub
End Class
