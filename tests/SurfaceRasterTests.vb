''' <summary>
''' Raster volume, cut/fill, viewshed, raster contours, features to 3D from a raster, plan
''' curvature. Each job's public call for its input errors and its licence refusal, then the engine
''' it calls after the gate on small inputs, checked against values worked out by hand.
''' </summary>
Public Class SurfaceRasterTests
    Private ReadOnly _run As New PelmeVik.PrivoViaRun()

    ''' <summary>Missing input, geographic input, existing output, then the licence refusal (output not written).</summary>
    Private Shared Sub CheckRefusals(ByVal dir As String, ByVal sOutName As String, ByVal job As Func(Of String, String, Integer))
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "in.tif"), 2, 2, New Double() {1, 2, 3, 4})
        Dim sGeo As String = TestData.MakeRaster(IO.Path.Combine(dir, "geo.tif"), 2, 2, New Double() {1, 2, 3, 4}, 0.1, 15, 45, epsg:=4326)
        Dim sOut As String = IO.Path.Combine(dir, sOutName)
        Assert.Equal(1000098, job(IO.Path.Combine(dir, "missing.tif"), sOut))
        Assert.Equal(1, job(sGeo, sOut))
        OutputThenLicenceRefused(job, sIn, sOut)
    End Sub

    Private Shared Function Metadata(ByVal sPath As String, ByVal sName As String) As String
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(sPath, OSGeo.GDAL.Access.GA_ReadOnly)
        Dim s As String = ds.GetMetadataItem(sName, "")
        ds.Dispose()
        Return s
    End Function

    <Fact>
    Public Sub RasterVolume_RefusedThenVolumesAgainstLevelOrAfterRaster()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, "v.tif", Function(a, b) _run.RasterVolume(a, b, 2.5))
        Dim sIn As String = IO.Path.Combine(dir, "in.tif")
        Dim sAfter As String = TestData.MakeRaster(IO.Path.Combine(dir, "after.tif"), 2, 2, New Double() {2, 2, 2, -9999})

        ' 10 m cells (100 m2) at 1, 2, 3, 4 against the level 2.5.
        Dim outR As RasterFile = RasterOperations.RasterVolume(New RasterFile(sIn), IO.Path.Combine(dir, "both.tif"), "", 2.5, Nothing)
        Assert.True(Materializer.MsgToAnalyst(outR))
        outR.Close()
        Assert.Equal(New Double() {-150, -50, 50, 150}, TestData.ReadRaster(IO.Path.Combine(dir, "both.tif")))
        Assert.Equal("200", Metadata(IO.Path.Combine(dir, "both.tif"), "VOLUME_ABOVE"))
        Assert.Equal("200", Metadata(IO.Path.Combine(dir, "both.tif"), "VOLUME_BELOW"))
        Assert.Equal(AppConstants.NotLicensedLabel, Metadata(IO.Path.Combine(dir, "both.tif"), "LIMITED"))
        RasterOperations.RasterVolume(New RasterFile(sIn), IO.Path.Combine(dir, "above.tif"), "Above", 2.5, Nothing).Close()
        Assert.Equal(New Double() {0, 0, 50, 150}, TestData.ReadRaster(IO.Path.Combine(dir, "above.tif")))
        RasterOperations.RasterVolume(New RasterFile(sIn), IO.Path.Combine(dir, "below.tif"), "below", 2.5, Nothing).Close()
        Assert.Equal(New Double() {150, 50, 0, 0}, TestData.ReadRaster(IO.Path.Combine(dir, "below.tif")))
        ' Against the after raster the level is not read; its no-data cell gives no-data.
        RasterOperations.RasterVolume(New RasterFile(sIn), IO.Path.Combine(dir, "ba.tif"), "", 1000, New RasterFile(sAfter)).Close()
        Assert.Equal(New Double() {-100, 0, 100, -9999}, TestData.ReadRaster(IO.Path.Combine(dir, "ba.tif")))
        Assert.Equal("100", Metadata(IO.Path.Combine(dir, "ba.tif"), "VOLUME_BELOW"))
    End Sub

    <Fact>
    Public Sub RasterCutFill_RefusedThenDepthAgainstNearestPointLevel()
        Dim dir As String = TestData.NewFolder()
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "in.tif"), 3, 1, New Double() {10, 12, 14})
        Dim sPts As String = TestData.MakeLayer(IO.Path.Combine(dir, "p.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
            New String() {"POINT (500000 3999995)", "POINT (500028 3999995)"}, New String() {"Level"}, New Double()() {New Double() {11}, New Double() {13}})
        Dim sOut As String = IO.Path.Combine(dir, "cf.tif")
        Assert.Equal(1, _run.RasterCutFill(sIn, sOut, IO.Path.Combine(dir, "none.shp"), "Level"))
        Assert.Equal(1, _run.RasterCutFill(sIn, sOut, sPts, "NoSuchField"))
        ' A shapefile is not the driver the job asks for (a hidden name): refused before the licence.
        Assert.Equal(1, _run.RasterCutFill(sIn, sOut, sPts, "Level"))
        Assert.False(IO.File.Exists(sOut))

        Dim pts As OgrLayerInfo = OgrLayerInfo.Open(sPts, "Level", False)
        RasterOperations.RasterCutFill(New RasterFile(sIn), sOut, pts, "Level").Close()
        ' Cell centres 500005 (nearest level 11), 500015 and 500025 (nearest level 13).
        Assert.Equal(New Double() {-1, -1, 1}, TestData.ReadRaster(sOut))
        Assert.Equal("100", Metadata(sOut, "CUT"))
        Assert.Equal("200", Metadata(sOut, "FILL"))
    End Sub

    <Fact>
    Public Sub RasterViewshed_RefusedThenCellsSeenPastARidge()
        Dim dir As String = TestData.NewFolder()
        ' A 10 m high wall in the middle of a flat 5 x 1 strip of 10 m cells; observers 1 m tall.
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "in.tif"), 5, 1, New Double() {0, 0, 10, 0, 0})
        Dim sObs As String = TestData.MakeLayer(IO.Path.Combine(dir, "o.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
            New String() {"POINT (500005 3999995)"}, New String() {"Eye"}, New Double()() {New Double() {1}})
        Dim sOut As String = IO.Path.Combine(dir, "vs.tif")
        Assert.Equal(1, _run.RasterViewshed(sIn, sOut, IO.Path.Combine(dir, "none.shp"), "Eye"))
        Assert.Equal(1, _run.RasterViewshed(sIn, sOut, sObs, "Eye"))
        Assert.False(IO.File.Exists(sOut))

        Dim results As New List(Of Double)
        For Each c As Double() In New Double()() {New Double() {0, 0}, New Double() {20, 0}, New Double() {20, 25}}
            Dim obs As OgrLayerInfo = OgrLayerInfo.Open(sObs, "Eye", False)
            Dim s As String = IO.Path.Combine(dir, "v" & results.Count & ".tif")
            ViewshedRunner.Viewshed(obs, New RasterFile(sIn), s, c(0), False, 0, 1, c(1)).Close()
            obs.DataSource.Dispose()
            results.AddRange(TestData.ReadRaster(s))
        Next
        ' Behind the wall ground is hidden; 20 m high targets show over it; a 25 m cut-off hides the far two.
        Assert.Equal(New Double() {1, 1, 1, 0, 0, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0}, results.ToArray())
    End Sub

    <Fact>
    Public Sub Viewshed_ObserversAddUpNoDataAndEarthCurvature()
        Dim dir As String = TestData.NewFolder()
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "in.tif"), 5, 1, New Double() {0, 0, 10, -9999, 0})
        Dim sObs As String = TestData.MakeLayer(IO.Path.Combine(dir, "o.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
            New String() {"POINT (500005 3999995)", "POINT (500045 3999995)", "POINT (400000 3999995)"})
        Dim obs As OgrLayerInfo = OgrLayerInfo.Open(sObs, "", False)
        ViewshedRunner.Viewshed(obs, New RasterFile(sIn), IO.Path.Combine(dir, "two.tif"), 0, False, 0, 1, 0).Close()
        ' Each ground observer sees up to the wall; the third stands off the raster.
        Assert.Equal(New Double() {1, 1, 2, -9999, 1}, TestData.ReadRaster(IO.Path.Combine(dir, "two.tif")))

        ' Flat ground of 1 km cells seen from ground level: the earth's curve hides all past the next
        ' cell, unless refraction of 1 straightens the rays.
        Dim sFlat As String = TestData.MakeRaster(IO.Path.Combine(dir, "flat.tif"), 5, 1, New Double() {0, 0, 0, 0, 0}, 1000, 500000 - 1000)
        obs.DataSource.Dispose()
        Dim sOne As String = TestData.MakeLayer(IO.Path.Combine(dir, "one.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {"POINT (499500 3999995)"})
        obs = OgrLayerInfo.Open(sOne, "", False)
        Dim results As New List(Of Double)
        For Each dRefraction As Double In New Double() {0, 1}
            Dim s As String = IO.Path.Combine(dir, "c" & dRefraction & ".tif")
            ViewshedRunner.Viewshed(obs, New RasterFile(sFlat), s, 0, True, dRefraction, 1, 0).Close()
            results.AddRange(TestData.ReadRaster(s))
        Next
        Assert.Equal(New Double() {1, 1, 0, 0, 0, 1, 1, 1, 1, 1}, results.ToArray())
        obs.DataSource.Dispose()
    End Sub

    <Fact>
    Public Sub InterplolateContoursRaster_RefusedThenLinesAtTheLevels()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, "c.shp", Function(a, b) _run.InterplolateContoursRaster(a, b, 5, 10))
        ' Heights 100, 110, 120, 130 eastwards from cell centre to cell centre (x 500005 ... 500035).
        Dim v(11) As Double
        For i As Integer = 0 To 11
            v(i) = 100 + (i Mod 4) * 10
        Next
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "plane.tif"), 4, 3, v)
        Dim info As OgrLayerInfo = BufferSettings.RasterContours(New RasterFile(sIn), IO.Path.Combine(dir, "l.shp"), 5, 10, 0, True)
        info.Layer.Dispose()
        info.DataSource.Dispose()
        Dim levels As List(Of Double) = Nothing
        Dim wkts As List(Of String) = TestData.ReadLayer(IO.Path.Combine(dir, "l.shp"), "Elevation", levels)
        Dim lines As New List(Of String)
        For i As Integer = 0 To wkts.Count - 1
            Dim g As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(wkts(i))
            Dim env As New OSGeo.OGR.Envelope()
            g.GetEnvelope(env)
            lines.Add(levels(i) & ": x " & Math.Round(env.MinX, 3) & "-" & Math.Round(env.MaxX, 3) & ", y " & env.MinY & "-" & env.MaxY & ", z " & g.GetZ(0))
        Next
        lines.Sort()
        ' Levels 105, 115, 125 run north-south halfway between the cell centres, across the whole
        ' raster, 3D at their level.
        Assert.Equal(New String() {"105: x 500010-500010, y 3999970-4000000, z 105",
                                   "115: x 500020-500020, y 3999970-4000000, z 115",
                                   "125: x 500030-500030, y 3999970-4000000, z 125"}, lines.ToArray())
    End Sub

    <Fact>
    Public Sub RasterContours_SmoothingMovesInnerVerticesAnd2DLines()
        Dim dir As String = TestData.NewFolder()
        ' Level 15 bends around the single low corner cell.
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "c.tif"), 3, 3, New Double() {10, 20, 20, 20, 20, 20, 20, 20, 20})
        Dim rough As List(Of String) = Nothing
        Dim smooth As List(Of String) = Nothing
        For Each iSmooth As Integer In New Integer() {0, 1}
            Dim s As String = IO.Path.Combine(dir, "s" & iSmooth & ".shp")
            Dim info As OgrLayerInfo = BufferSettings.RasterContours(New RasterFile(sIn), s, 15, 100, iSmooth, False)
            info.DataSource.Dispose()
            If iSmooth = 0 Then rough = TestData.ReadLayer(s) Else smooth = TestData.ReadLayer(s)
        Next
        Dim g0 As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(rough(0))
        Dim g1 As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(smooth(0))
        Assert.Equal(1, rough.Count)
        Assert.Equal(2, g0.GetCoordinateDimension())
        Assert.Equal(g0.GetPointCount(), g1.GetPointCount())
        Dim n As Integer = g0.GetPointCount()
        ' The ends stay; each inner vertex moves to a quarter of each neighbour plus half of itself.
        Assert.Equal(g0.GetX(0), g1.GetX(0))
        Assert.Equal(g0.GetY(n - 1), g1.GetY(n - 1))
        For i As Integer = 1 To n - 2
            Assert.Equal((g0.GetX(i - 1) + 2 * g0.GetX(i) + g0.GetX(i + 1)) / 4, g1.GetX(i), 6)
            Assert.Equal((g0.GetY(i - 1) + 2 * g0.GetY(i) + g0.GetY(i + 1)) / 4, g1.GetY(i), 6)
        Next
        Assert.Null(BufferSettings.RasterContours(New RasterFile(sIn), IO.Path.Combine(dir, "z.shp"), 0, 0, 0, False))
    End Sub

    <Fact>
    Public Sub FeaturesTo3DRaster_RefusedThenPointsAlongLinesWithZ()
        Dim dir As String = TestData.NewFolder()
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "in.tif"), 3, 1, New Double() {1, 2, 3})
        Dim sGeo As String = TestData.MakeRaster(IO.Path.Combine(dir, "geo.tif"), 2, 2, New Double() {1, 2, 3, 4}, 0.1, 15, 45, epsg:=4326)
        Dim sLines As String = TestData.MakeLayer(IO.Path.Combine(dir, "l.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString,
            New String() {"LINESTRING (500001 3999995,500029 3999995)", "LINESTRING (400000 0,400001 0)"})
        Dim sEmpty As String = TestData.MakeLayer(IO.Path.Combine(dir, "e.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString, New String() {})
        Dim sOut As String = IO.Path.Combine(dir, "p.shp")
        Assert.Equal(1, _run.FeaturesTo3DRaster(IO.Path.Combine(dir, "none.shp"), sOut, sIn, 10))
        Assert.Equal(1, _run.FeaturesTo3DRaster(sEmpty, sOut, sIn, 10))
        Assert.Equal(1000098, _run.FeaturesTo3DRaster(sLines, sOut, IO.Path.Combine(dir, "none.tif"), 10))
        Assert.Equal(1, _run.FeaturesTo3DRaster(sLines, sOut, sGeo, 10))
        Assert.Equal(1, _run.FeaturesTo3DRaster(sLines, sIn, sIn, 10))
        Assert.Equal(1, _run.FeaturesTo3DRaster(sLines, sOut, sIn, 10))
        Assert.False(IO.File.Exists(sOut))

        Dim lines As OgrLayerInfo = OgrLayerInfo.Open(sLines, String.Empty, False)
        Dim info As OgrLayerInfo = DensityRasterBuilder.FeaturesTo3DPoints(lines, sOut, New RasterFile(sIn), 10)
        info.Layer.Dispose()
        info.DataSource.Dispose()
        ' Every 10 m from the start, then the end; the second line lies off the raster.
        Assert.Equal(New String() {"POINT (500001 3999995 1)", "POINT (500011 3999995 2)", "POINT (500021 3999995 3)", "POINT (500029 3999995 3)"},
                     TestData.ReadLayer(sOut).ToArray())
    End Sub

    <Fact>
    Public Sub FeaturesTo3D_PointsAndPolygonRings()
        Dim dir As String = TestData.NewFolder()
        Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "in.tif"), 2, 2, New Double() {1, 2, 3, -9999})
        Dim sFeat As String = TestData.MakeLayer(IO.Path.Combine(dir, "g.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon,
            New String() {"POLYGON ((500005 3999985,500005 3999995,500015 3999995,500015 3999985,500005 3999985))"})
        Dim f As OgrLayerInfo = OgrLayerInfo.Open(sFeat, "", False)
        Dim info As OgrLayerInfo = DensityRasterBuilder.FeaturesTo3DPoints(f, IO.Path.Combine(dir, "p.shp"), New RasterFile(sIn), 10)
        info.DataSource.Dispose()
        ' Along the ring every 10 m, its corners here; the one on the no-data cell is left out, and
        ' the closing end falls on a step, so it is not added twice.
        Assert.Equal(New String() {"POINT (500005 3999985 3)", "POINT (500005 3999995 1)", "POINT (500015 3999995 2)", "POINT (500005 3999985 3)"},
                     TestData.ReadLayer(IO.Path.Combine(dir, "p.shp")).ToArray())
        Dim sPts As String = TestData.MakeLayer(IO.Path.Combine(dir, "pt.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {"POINT (500012 3999992)"})
        info = DensityRasterBuilder.FeaturesTo3DPoints(OgrLayerInfo.Open(sPts, "", False), IO.Path.Combine(dir, "q.shp"), New RasterFile(sIn), 5)
        info.DataSource.Dispose()
        Assert.Equal(New String() {"POINT (500012 3999992 2)"}, TestData.ReadLayer(IO.Path.Combine(dir, "q.shp")).ToArray())
    End Sub

    <Fact>
    Public Sub RasterPlanCurvature_RefusedThenBowlAndRidge()
        Dim dir As String = TestData.NewFolder()
        CheckRefusals(dir, "pc.tif", Function(a, b) _run.RasterPlanCurvature(a, b))
        ' 5 x 5 cells of 1 m, x = col - 2, y = 2 - row: a bowl z = x² + y² and a ridge z = x - y².
        Dim bowl(24) As Double
        Dim ridge(24) As Double
        For i As Integer = 0 To 24
            Dim x As Double = i Mod 5 - 2
            Dim y As Double = 2 - i \ 5
            bowl(i) = x * x + y * y
            ridge(i) = x - y * y
        Next
        Dim results As New List(Of Double)
        For Each v As Double() In New Double()() {bowl, ridge}
            Dim sIn As String = TestData.MakeRaster(IO.Path.Combine(dir, "s" & results.Count & ".tif"), 5, 5, v, 1)
            Dim sOut As String = IO.Path.Combine(dir, "o" & results.Count & ".tif")
            RasterOperations.PlanCurvature(New RasterFile(sIn), sOut, "Plan").Close()
            Dim outV As Double() = TestData.ReadRaster(sOut)
            results.AddRange(New Double() {outV(12), outV(13), outV(7)})
        Next
        ' Bowl: flat bottom 0, concave across the slope -2 (x 100); the ridge's crest is convex: +200;
        ' one cell off the crest G = 1, H = -2, E = -1: -200 (E G²) / (G² + H²) = 40.
        Assert.Equal(New Double() {0, -200, -200, 200, 200, 40}, results.ToArray())
        Assert.Null(RasterOperations.PlanCurvature(New RasterFile(IO.Path.Combine(dir, "s0.tif")), IO.Path.Combine(dir, "x.tif"), "Profile"))
    End Sub
End Class
