''' <summary>
''' TIN products (PrivoViaRun.TinProducts.vb): each job's input checks and licence refusal, then the
''' engine behind the gate on small TINs, and the rules the products rest on.
''' </summary>
Public Class TinProductTests
    ''' <summary>A TIN file of the points (x, y, z), triangulated, in UTM 33N.</summary>
    Private Function MakeTin(ByVal sPath As String, ByVal xyz As Double(,)) As String
        ' Each Point takes its height as a Single, so the small whole-number heights used here
        ' survive the round trip exactly; Triangulate then fills Indices with three node indices
        ' per triangle.
        Dim tin As New GridSettings()
        For i As Integer = 0 To xyz.GetLength(0) - 1
            tin.Samples.Add(New Point(xyz(i, 0), xyz(i, 1), CSng(xyz(i, 2)), 0))
        Next
        tin.Triangulate()
        ' Wkt must be set first, because the SpatialReference on the next line is built from it.
        tin.Wkt = TestData.Wkt(TestData.Utm33)
        tin.SpatialReference = New OSGeo.OSR.SpatialReference(tin.Wkt)
        ' Asserting the save makes a failed write stop the test here instead of at a later
        ' LoadTin.
        Assert.True(tin.Save(sPath))
        Return sPath
    End Function

    ''' <summary>The square 0..10 with a centre node: heights 0, 10, 20, 30 at the corners, 5 in the centre.</summary>
    Private ReadOnly Hub As Double(,) = {{0, 0, 0}, {10, 0, 10}, {10, 10, 20}, {0, 10, 30}, {5, 5, 5}}
    ''' <summary>The square 0..10 on the plane z = x.</summary>
    Private ReadOnly Ramp As Double(,) = {{0, 0, 0}, {10, 0, 10}, {10, 10, 10}, {0, 10, 0}}

    <Fact>
    Public Sub ExtractTinEdges()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), Hub)
        Dim sOut As String = IO.Path.Combine(sDir, "edges.shp")
        Dim job As New PelmeVik.PrivoViaRun()
        ' Three refusals in turn: a missing input, an output equal to the input, and a valid pair,
        ' which still returns 1 because the job is refused before the engine runs.
        Assert.Equal(1, job.ExtractTinEdges(IO.Path.Combine(sDir, "none.tin"), sOut, True, "All"))
        Assert.Equal(1, job.ExtractTinEdges(sTin, sTin, True, "All"))
        Assert.Equal(1, job.ExtractTinEdges(sTin, sOut, True, "All"))
        ' None of the three job calls may leave an output file behind.
        Assert.False(IO.File.Exists(sOut))

        ' The engine is called directly past the gate; disposing the DataSource closes the
        ' shapefile so ReadLayer can reopen it complete.
        TinOperations.ExtractTinEdges(LoadTin(sTin), sOut, True, "All").DataSource.Dispose()
        Dim wkts As List(Of String) = TestData.ReadLayer(sOut)
        ' The hub has four triangles, giving 12 edge uses: the 4 hull edges are used once and the
        ' 4 spokes twice, so there are 8 distinct edges, each written once.
        Assert.Equal(8, wkts.Count)
        ' With the Z flag True the lines carry heights, and each edge runs in node order, e.g. (10
        ' 10 20) before the centre (5 5 5).
        Assert.Contains("LINESTRING (0 0 0,10 0 10)", wkts)
        Assert.Contains("LINESTRING (10 10 20,5 5 5)", wkts)
        ' The kite's long diagonal (0 0)-(20 0) is not Delaunay: (10 1) lies inside the circle of (0 0)-(10 -1)-(20 0).
        Dim kite As New GridSettings()
        kite.Samples.AddRange(New Point() {New Point(0, 0, 0, 0), New Point(10, -1, 0, 0), New Point(20, 0, 0, 0), New Point(10, 1, 0, 0)})
        ' Indices are set by hand instead of calling Triangulate, so the kite keeps triangles
        ' (0,1,2) and (0,2,3) with the diagonal 0-2 between them.
        kite.Indices.AddRange(New Integer() {0, 1, 2, 0, 2, 3})
        ' The kite has 5 distinct edges; the NonDelaunay and Delaunay filters split them 1 and 4,
        ' and the False flag writes 2D lines.
        TinOperations.ExtractTinEdges(kite, IO.Path.Combine(sDir, "non.shp"), False, "NonDelaunay").DataSource.Dispose()
        TinOperations.ExtractTinEdges(kite, IO.Path.Combine(sDir, "del.shp"), False, "Delaunay").DataSource.Dispose()
        ' A TIN made by Triangulate is Delaunay throughout, so the NonDelaunay filter finds
        ' nothing in the hub.
        TinOperations.ExtractTinEdges(LoadTin(sTin), IO.Path.Combine(sDir, "hubnon.shp"), False, "NonDelaunay").DataSource.Dispose()
        ' Either direction of the diagonal is accepted, since only the edge itself is checked.
        Assert.Contains(Assert.Single(TestData.ReadLayer(IO.Path.Combine(sDir, "non.shp"))), New String() {"LINESTRING (0 0,20 0)", "LINESTRING (20 0,0 0)"})
        Assert.Equal(4, TestData.ReadLayer(IO.Path.Combine(sDir, "del.shp")).Count)
        Assert.Empty(TestData.ReadLayer(IO.Path.Combine(sDir, "hubnon.shp")))
    End Sub

    <Fact>
    Public Sub ExtractTinPeaksAndSinks()
        Dim sDir As String = TestData.NewFolder()
        ' Centre 10 above all; corner (0 10) at -5 below all; corner (10 0) level with two neighbours, below the centre.
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), {{0, 0, 0}, {10, 0, 0}, {10, 10, 0}, {0, 10, -5}, {5, 5, 10}})
        Dim sOut As String = IO.Path.Combine(sDir, "ps.shp")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ExtractTinPeaksAndSinks(IO.Path.Combine(sDir, "none.tin"), sOut, True, True))
        Assert.Equal(1, job.ExtractTinPeaksAndSinks(sTin, sTin, True, True))
        Assert.Equal(1, job.ExtractTinPeaksAndSinks(sTin, sOut, True, True))
        Assert.False(IO.File.Exists(sOut))

        ' Both flags are True: heights are written and flat nodes are excluded. (10 0) at 0 has
        ' neighbours (0 0) at 0, (10 10) at 0 and the centre at 10, so it is not strictly below
        ' all of them.
        TinOperations.ExtractTinPeaksAndSinks(LoadTin(sTin), sOut, True, True).DataSource.Dispose()
        Dim wkts As List(Of String) = TestData.ReadLayer(sOut)
        Assert.Equal(2, wkts.Count)
        Assert.Contains("POINT (5 5 10)", wkts)
        Assert.Contains("POINT (0 10 -5)", wkts)
        ' The layer is opened with the TYPE field so each feature's label can be read.
        Dim info As OgrLayerInfo = OgrLayerInfo.Open(sOut, "TYPE", False)
        Dim types As New List(Of String)
        Dim f As OSGeo.OGR.Feature = info.Layer.GetNextFeature()
        While f IsNot Nothing
            types.Add(f.GetFieldAsString("TYPE"))
            f = info.Layer.GetNextFeature()
        End While
        ' The DataSource is disposed only after the last feature has been read.
        info.DataSource.Dispose()
        ' The labels are sorted because the order of the features is not part of the contract.
        Assert.Equal(New String() {"Peak", "Sink"}, types.OrderBy(Function(s) s).ToArray())
        ' Without bNoFlat the level corner (10 0) counts as a sink too.
        TinOperations.ExtractTinPeaksAndSinks(LoadTin(sTin), IO.Path.Combine(sDir, "flat.shp"), False, False).DataSource.Dispose()
        Dim flat As List(Of String) = TestData.ReadLayer(IO.Path.Combine(sDir, "flat.shp"))
        Assert.Equal(3, flat.Count)
        Assert.Contains("POINT (10 0)", flat)
    End Sub

    <Fact>
    Public Sub TinToRaster()
        Dim sDir As String = TestData.NewFolder()
        ' The triangle (0 0)-(10 0)-(0 8) on the plane z = x + 2 y.
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), {{0, 0, 0}, {10, 0, 10}, {0, 8, 16}})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.TinToRaster(IO.Path.Combine(sDir, "none.tin"), sOut, 2))
        Assert.Equal(1, job.TinToRaster(sTin, sTin, 2))
        Assert.Equal(1, job.TinToRaster(sTin, sOut, 2))
        Assert.False(IO.File.Exists(sOut))

        ' Cell size 2 over the extent 0..10 by 0..8 gives 5 columns and 4 rows; the engine returns
        ' a RasterFile that Materialize must write before anything can be read.
        Dim ras As RasterFile = TinOperations.TinToRaster(LoadTin(sTin), sOut, 2)
        Assert.True(Materializer.Materialize(ras))
        ' The written dataset carries the LIMITED metadata item set to the not-licensed label.
        Assert.Equal(AppConstants.NotLicensedLabel, ras.Dataset.GetMetadataItem("LIMITED", ""))
        ' The raster is closed before ReadRaster opens the same file.
        ras.Close()
        Dim w, h As Integer
        Dim v As Double() = TestData.ReadRaster(sOut, w, h)
        Assert.Equal(5, w)
        Assert.Equal(4, h)
        ' Cell centres x = 1, 3, 5, 7, 9 and y = 7, 5, 3, 1 (top row first).
        Assert.Equal(15.0, v(0), 4)
        ' (3 7) gives 0.3 + 0.875 = 1.175, outside the triangle, so the cell holds -9999.
        Assert.Equal(-9999.0, v(1))
        ' Row 3, column 3 is (7 1): 0.825 is inside, z = 7 + 2 = 9.
        Assert.Equal(9.0, v(3 * 5 + 3), 4)
        ' (9 1) gives 1.025, just outside, so no data.
        Assert.Equal(-9999.0, v(3 * 5 + 4))
        ' (5 3): z = 5 + 6 = 11.
        Assert.Equal(11.0, v(2 * 5 + 2), 4)
        Dim back As New RasterFile(sOut)
        Assert.Contains("UTM zone 33N", back.Dataset.GetProjectionRef())
        back.Close()
    End Sub

    <Fact>
    Public Sub DecimateTin()
        Dim sDir As String = TestData.NewFolder()
        ' The plane z = x with two more nodes on it.
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), {{0, 0, 0}, {10, 0, 10}, {10, 10, 10}, {0, 10, 0}, {5, 5, 5}, {2, 7, 2}})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        ' DecimateTin is not tried with a missing input here; the engine call below covers that
        ' case by returning Nothing.
        Assert.Equal(1, job.DecimateTin(sTin, sTin, 0.01))
        Assert.Equal(1, job.DecimateTin(sTin, sOut, 0.01))
        Assert.False(IO.File.Exists(sOut))
        Assert.Null(TinOperations.Decimate(IO.Path.Combine(sDir, "none.tin"), sOut, 0.01))

        ' Every node lies on z = x, so a tolerance of 0.01 drops (5 5) and (2 7). The four corners
        ' remain, and they still give z = 2 at (2 7).
        Assert.NotNull(TinOperations.Decimate(sTin, sOut, 0.01))
        Dim tin As GridSettings = LoadTin(sOut)
        Assert.Equal(4, tin.Samples.Count)
        Assert.Equal(2.0, tin.HeightAt(2, 7), 5)
        ' The hub's centre (5 at 5 5) lies 5 or 15 below either diagonal of the corners (0, 10, 20, 30):
        ' a tolerance of 4 keeps it, 16 drops it. The corners hold the hull.
        Dim sHub As String = MakeTin(IO.Path.Combine(sDir, "hub.tin"), Hub)
        ' 4 is below the centre's smaller gap of 5, so all 5 nodes stay.
        Assert.Equal(5, TinOperations.Decimate(sHub, IO.Path.Combine(sDir, "hub4.tin"), 4).Samples.Count)
        ' 16 exceeds the larger gap of 15, so only the 4 corners stay.
        Assert.Equal(4, TinOperations.Decimate(sHub, IO.Path.Combine(sDir, "hub16.tin"), 16).Samples.Count)
    End Sub

    <Fact>
    Public Sub DelineateTin()
        Dim sDir As String = TestData.NewFolder()
        ' Heights z = y; (20 30) stands off, joined to the rest by hull edges of 28 and 30.
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), {{0, 0, 0}, {10, 0, 0}, {20, 0, 0}, {0, 10, 10}, {10, 10, 10}, {20, 30, 30}})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.DelineateTin(sTin, sTin, 15))
        Assert.Equal(1, job.DelineateTin(sTin, sOut, 15))
        Assert.False(IO.File.Exists(sOut))
        Assert.Null(TinOperations.Delineate(IO.Path.Combine(sDir, "none.tin"), sOut, 15))

        ' A tolerance of 15 lies below both long hull edges, so the triangles on them go, and (20
        ' 30) goes too once no triangle uses it.
        Assert.NotNull(TinOperations.Delineate(sTin, sOut, 15))
        Dim tin As GridSettings = LoadTin(sOut)
        Assert.Equal(5, tin.Samples.Count)
        ' Three triangles remain: the square 0..10 split in two, plus (10 0)-(20 0)-(10 10).
        Assert.Equal(3, tin.Indices.Count \ 3)
        ' (15 5) lies on the edge of the kept triangle (10 0)-(20 0)-(10 10), where z = y = 5.
        Assert.Equal(5.0, tin.HeightAt(15, 5), 5)
        ' (12 15) is outside every kept triangle.
        Assert.True(Double.IsNaN(tin.HeightAt(12, 15)))
        ' A tolerance above every hull edge keeps the whole TIN.
        Assert.Equal(LoadTin(sTin).Indices.Count, TinOperations.Delineate(sTin, IO.Path.Combine(sDir, "all.tin"), 31).Indices.Count)
    End Sub

    <Fact>
    Public Sub TinToPolygonZTinAndBack()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), Ramp)
        Dim sPoly As String = IO.Path.Combine(sDir, "tri.shp")
        Dim sBack As String = IO.Path.Combine(sDir, "back.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.TinToPolygonZTin(IO.Path.Combine(sDir, "none.tin"), sPoly))
        Assert.Equal(1, job.TinToPolygonZTin(sTin, sTin))
        Assert.Equal(1, job.TinToPolygonZTin(sTin, sPoly))
        Assert.False(IO.File.Exists(sPoly))

        ' 315 and 45 are the light direction and height used by the hillshade; the job call above
        ' takes no such arguments.
        TinOperations.TinToPolygonZTin(LoadTin(sTin), sPoly, 315, 45).DataSource.Dispose()
        Dim slope As List(Of Double) = Nothing, aspect As List(Of Double) = Nothing, shade As List(Of Double) = Nothing
        ' This ReadLayer overload fills a list with one field value per feature; the ramp gives
        ' one polygon per triangle, two in all.
        Assert.Equal(2, TestData.ReadLayer(sPoly, "SLOPE", slope).Count)
        TestData.ReadLayer(sPoly, "ASPECT", aspect)
        TestData.ReadLayer(sPoly, "HILLSHADE", shade)
        ' z = x: slope 45 degrees, facing west; light from the north-west at 45 degrees gives
        ' 255 (0.5 + sqrt(2) / 2) / sqrt(2) = 217.656.
        Assert.All(slope, Sub(s) Assert.Equal(45.0, s, 6))
        Assert.All(aspect, Sub(s) Assert.Equal(270.0, s, 6))
        Assert.All(shade, Sub(s) Assert.Equal(217.656, s, 3))

        ' A 2.5D polygon layer with no features, refused by the job below as an input.
        Dim sEmpty As String = TestData.MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon25D, New String() {})
        Assert.Equal(1, job.PolygonZTinToTin(IO.Path.Combine(sDir, "none.shp"), sBack))
        Assert.Equal(1, job.PolygonZTinToTin(sEmpty, sBack))
        Assert.Equal(1, job.PolygonZTinToTin(sPoly, sTin))
        Assert.Equal(1, job.PolygonZTinToTin(sPoly, sBack))
        Assert.False(IO.File.Exists(sBack))

        ' Two triangles with six corners merge into 4 shared nodes; at (3 4) the plane z = x gives
        ' 3.
        Assert.NotNull(TinOperations.PolygonZTinToTin(OgrLayerInfo.Open(sPoly, "", False), sBack, "", "", False))
        Dim back As GridSettings = LoadTin(sBack)
        Assert.Equal(4, back.Samples.Count)
        Assert.Equal(2, back.Indices.Count \ 3)
        Assert.Equal(3.0, back.HeightAt(3, 4), 5)
        ' Both rebuilt triangles come back counterclockwise.
        Assert.True(TinOperations.SignedArea(back, 0) > 0 AndAlso TinOperations.SignedArea(back, 1) > 0)
    End Sub

    <Fact>
    Public Sub LandXmlExportAndImport()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin As String = MakeTin(IO.Path.Combine(sDir, "in.tin"), Hub)
        Dim sXml As String = IO.Path.Combine(sDir, "out.xml")
        Dim sBack As String = IO.Path.Combine(sDir, "back.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ExportTinToLandXML(IO.Path.Combine(sDir, "none.tin"), sXml))
        Assert.Equal(1, job.ExportTinToLandXML(sTin, sTin))
        Assert.Equal(1, job.ExportTinToLandXML(sTin, sXml))
        Assert.False(IO.File.Exists(sXml))

        ' LandXMLFile returns 0 on success.
        Assert.Equal(0, LandXmlIO.LandXMLFile(LoadTin(sTin), sXml))
        ' The hub's second node (10 0 10) is written northing first as "0 10 10", under id 2, so
        ' ids count from 1.
        Assert.Contains("<P id=""2"">0 10 10</P>", IO.File.ReadAllText(sXml))
        ' The count of 4 matches the hub's four triangles.
        Assert.Equal(4, LandXmlIO.Count(sXml))

        Assert.Equal(1, job.ImportTinFromLandXML(IO.Path.Combine(sDir, "none.xml"), sBack))
        Assert.Equal(1, job.ImportTinFromLandXML(sXml, sTin))
        Assert.Equal(1, job.ImportTinFromLandXML(sXml, sBack))
        Assert.False(IO.File.Exists(sBack))

        ' Reading back with False gives 5 nodes and 4 faces again; (9 5) falls in (10 0)-(10
        ' 10)-(5 5), where z = 2 x + y - 10 = 13.
        Assert.NotNull(LandXmlIO.LoadLandXMLFeature(sXml, sBack, False))
        Dim back As GridSettings = LoadTin(sBack)
        Assert.Equal(5, back.Samples.Count)
        Assert.Equal(4, back.Indices.Count \ 3)
        Assert.Equal(13.0, back.HeightAt(9, 5), 5)
        Assert.Contains("UTM zone 33N", back.Wkt)
        ' Points are northing first; a clockwise face is turned; an invisible face (i="1") is left out;
        ' only the first Surface is read, though the second reuses its point ids.
        Dim sHand As String = IO.Path.Combine(sDir, "hand.xml")
        IO.File.WriteAllText(sHand, "<LandXML xmlns=""http://www.landxml.org/schema/LandXML-1.2""><Surfaces><Surface name=""s""><Definition surfType=""TIN""><Pnts>" &
            "<P id=""a"">0 0 1</P><P id=""b"">0 10 2</P><P id=""c"">10 0 3</P><P id=""d"">10 10 4</P></Pnts>" &
            "<Faces><F>a c b</F><F i=""1"">b c d</F></Faces></Definition></Surface>" &
            "<Surface name=""t""><Definition surfType=""TIN""><Pnts><P id=""a"">0 0 100</P><P id=""b"">0 20 100</P><P id=""c"">20 0 100</P></Pnts>" &
            "<Faces><F>a c b</F></Faces></Definition></Surface></Surfaces></LandXML>")
        Dim hand As GridSettings = LandXmlIO.LoadLandXMLFeature(sHand, IO.Path.Combine(sDir, "hand.tin"), False)
        ' Northing first, b becomes (10 0) at height 2 and c becomes (0 10) at height 3. All four
        ' points are kept, even d, which only the dropped face uses.
        Assert.Equal(4, hand.Samples.Count)
        Assert.Equal(1, hand.Indices.Count \ 3)
        ' (0 10) is c, so its height is 3.
        Assert.Equal(3.0, hand.HeightAt(0, 10), 5)
        Assert.True(TinOperations.SignedArea(hand, 0) > 0)
        ' (9 9) lay only in the invisible face, so it has no height.
        Assert.True(Double.IsNaN(hand.HeightAt(9, 9)))
    End Sub
End Class
