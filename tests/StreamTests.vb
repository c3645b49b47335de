''' <summary>
''' D-infinity accumulation, outlets, stream raster, Strahler order, stream links, stream
''' features and pour point snapping. The 3 x 3 network (10 m cells) drains to the south-east cell:
''' D8 codes 2 4 8 / 1 4 16 / 1 1 1, so the top row and the side cells of the middle row flow to the
''' centre, the centre and the south-west cell to the south cell, and that to the south-east cell.
''' </summary>
Public Class StreamTests
    Private Shared ReadOnly DirCodes As Double() = {2, 4, 8, 1, 4, 16, 1, 1, 1}
    Private Shared ReadOnly AccValues As Double() = {0, 0, 0, 0, 5, 0, 0, 7, 8}
    ''' <summary>Streams: the two top corners, the centre, the south and the south-east cell.</summary>
    Private Shared ReadOnly StreamValues As Double() = {1, 0, 1, 0, 1, 0, 0, 1, 1}

    ''' <summary>The direction codes on 10 m cells like the tests' grids, but one row further north.</summary>
    Private Shared Function Shifted(ByVal d As String) As String
        Return TestData.MakeRaster(Path.Combine(d, "shifted.tif"), 3, 3, DirCodes, top:=TestData.Y0 + 10)
    End Function

    <Fact>
    Public Sub FlowAccumulationDinfSplitsFlowBetweenTheTwoFacetNeighbours()
        Dim d As String = TestData.NewFolder()
        ' 15π/8 lies half-way from south-east to east; 3π/2 south; π west; 0 east.
        Dim angles As String = Grid(d, "ang.tif", {15 * Math.PI / 8, 3 * Math.PI / 2, Math.PI, 0, 0, 0})
        Dim existing As String = Grid(d, "exists.tif", {0, 0, 0, 0, 0, 0})
        Dim coarse As String = TestData.MakeRaster(Path.Combine(d, "coarse.tif"), 3, 2, {1, 1, 1, 1, 1, 1}, 20)
        Dim sOut As String = Path.Combine(d, "acc.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.FlowAccumulationDinf(Path.Combine(d, "none.tif"), sOut))
        Assert.Equal(1, p.FlowAccumulationDinf(angles, existing))
        StopsBeforeLicence(Function() p.FlowAccumulationDinf(angles, sOut, 0, coarse))
        StopsBeforeLicence(Function() p.FlowAccumulationDinf(angles, sOut, 0, Shifted(d)))
        Refused(p.FlowAccumulationDinf(angles, sOut), sOut)

        Dim r As New RasterFile(angles)
        AngleTables.FlowAccumulationDinf(r, sOut).Close()
        r.Close()
        ' Cell 1 gets half of cell 0 and all of cell 2; cell 4 the other half of 0, 1's 2.5 and 3.
        Assert.Equal(New Double() {0, 1.5, 0, 0, 4, 5}, TestData.ReadRaster(sOut))
        ' South and north as FlowDirectionDinf stores them (Float32, a hair past): all of cell 0
        ' goes south, all of cell 3 north, with no sliver to each other that would close a cycle and
        ' stall both.
        Dim r32 As New RasterFile(TestData.MakeRaster(Path.Combine(d, "f32.tif"), 2, 2, {CSng(3 * Math.PI / 2), -1, -1, CSng(Math.PI / 2)}))
        AngleTables.FlowAccumulationDinf(r32, Path.Combine(d, "f32acc.tif")).Close()
        r32.Close()
        Assert.Equal(New Double() {0, 1, 1, 0}, TestData.ReadRaster(Path.Combine(d, "f32acc.tif")))
    End Sub

    <Fact>
    Public Sub DinfAccumulationTakesD8AtThresholdAndLosesFlowIntoNoData()
        Dim d As String = TestData.NewFolder()
        Dim angles As String = Grid(d, "ang.tif", {15 * Math.PI / 8, 3 * Math.PI / 2, Math.PI, 0, 0, -9999})
        Dim d8 As String = Grid(d, "d8.tif", {2, 4, 16, 1, 1, 1})
        Dim r As New RasterFile(angles), r8 As New RasterFile(d8)
        ' Threshold 0: every cell follows D8, so cell 0 sends all to cell 4 and none to cell 1.
        AngleTables.FlowAccumulationDinfWithD8(r, Path.Combine(d, "t0.tif"), 0, r8).Close()
        ' Threshold 1: cell 0 (accumulation 0) still splits; cells 1, 3 and 4 reach it and use D8.
        AngleTables.FlowAccumulationDinfWithD8(r, Path.Combine(d, "t1.tif"), 1, r8).Close()
        AngleTables.FlowAccumulationDinf(r, Path.Combine(d, "plain.tif")).Close()
        r.Close() : r8.Close()
        Assert.Equal(New Double() {0, 1, 0, 0, 4, -9999}, TestData.ReadRaster(Path.Combine(d, "t0.tif")))
        Assert.Equal(New Double() {0, 1.5, 0, 0, 4, -9999}, TestData.ReadRaster(Path.Combine(d, "t1.tif")))
        Assert.Equal(-9999, TestData.ReadRaster(Path.Combine(d, "plain.tif"))(5))
    End Sub

    <Fact>
    Public Sub ExtractOutletsWritesTheCellsWhereFlowEnds()
        Dim d As String = TestData.NewFolder()
        Dim dirs As String = Grid(d, "dir.tif", DirCodes)
        Dim sOut As String = Path.Combine(d, "outlets.shp")
        TestData.MakeLayer(Path.Combine(d, "exists.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {"POINT (0 0)"})
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.ExtractOutlets(Path.Combine(d, "none.tif"), sOut))
        Assert.Equal(1, p.ExtractOutlets(dirs, Path.Combine(d, "exists.shp")))
        Refused(p.ExtractOutlets(dirs, sOut), sOut)

        Dim r As New RasterFile(dirs)
        Dim info As OgrLayerInfo = FlowLookup.ExtractOutlets(r, sOut)
        info.Layer.Dispose() : info.DataSource.Dispose() : r.Close()
        Dim ids As List(Of Double) = Nothing
        Assert.Equal(New String() {"POINT (500025 3999975)"}, TestData.ReadLayer(sOut, "ID", ids).ToArray())
        Assert.Equal(1.0, ids(0))
    End Sub

    <Fact>
    Public Sub OutletsAreNoDirectionOffTheGridOrIntoNoData()
        Dim d As String = TestData.NewFolder()
        ' Code 3 is no direction; 16 at the west edge leaves the grid; 1 into the no-data cell.
        Dim dirs As String = Grid(d, "dir.tif", {3, 16, 1, -9999, 4, 64})
        Dim r As New RasterFile(dirs)
        Dim info As OgrLayerInfo = FlowLookup.ExtractOutlets(r, Path.Combine(d, "o.shp"))
        info.Layer.Dispose() : info.DataSource.Dispose() : r.Close()
        ' Cell 4 flows south off the grid; cell 5 north into cell 2, which flows east off it.
        Assert.Equal(New String() {"POINT (500005 3999995)", "POINT (500025 3999995)", "POINT (500015 3999985)"},
                     TestData.ReadLayer(Path.Combine(d, "o.shp")).ToArray())
    End Sub

    <Fact>
    Public Sub CreateStreamRasterMarksCellsReachingTheThreshold()
        Dim d As String = TestData.NewFolder()
        Dim acc As String = Grid(d, "acc.tif", New Double() {0, 0, 0, -9999, 5, 0, 0, 7, 8})
        Dim sOut As String = Path.Combine(d, "str.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.CreateStreamRaster(Path.Combine(d, "none.tif"), sOut, 5))
        Assert.Equal(1, p.CreateStreamRaster(acc, acc, 5))
        Refused(p.CreateStreamRaster(acc, sOut, 5), sOut)

        Dim r As New RasterFile(acc)
        FlowLookup.CreateStreamRaster(r, sOut, 5).Close()
        r.Close()
        Assert.Equal(New Double() {0, 0, 0, 0, 1, 0, 0, 1, 1}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub StrahlerStreamOrderRisesWhereEqualOrdersMeet()
        Dim d As String = TestData.NewFolder()
        Dim dirs As String = Grid(d, "dir.tif", DirCodes), streams As String = Grid(d, "str.tif", StreamValues)
        Dim coarse As String = TestData.MakeRaster(Path.Combine(d, "coarse.tif"), 3, 3, DirCodes, 20)
        Dim sOut As String = Path.Combine(d, "order.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.StrahlerStreamOrder(Path.Combine(d, "none.tif"), dirs, sOut))
        StopsBeforeLicence(Function() p.StrahlerStreamOrder(streams, coarse, sOut))
        StopsBeforeLicence(Function() p.StrahlerStreamOrder(streams, Shifted(d), sOut))
        Assert.Equal(1, p.StrahlerStreamOrder(streams, dirs, dirs))
        Refused(p.StrahlerStreamOrder(streams, dirs, sOut), sOut)

        Dim rs As New RasterFile(streams), rd As New RasterFile(dirs)
        FlowLookup.StrahlerStreamOrder(rs, rd, sOut).Close()
        rs.Close() : rd.Close()
        Assert.Equal(New Double() {1, 0, 1, 0, 2, 0, 0, 2, 2}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub StrahlerOrderKeepsTheHigherOfUnequalInflows()
        Dim d As String = TestData.NewFolder()
        ' A 4 x 2 grid: the two sources at the top left meet at cell 5 (order 2); the source at the
        ' top right (order 1) joins below it at cell 6, which stays order 2; cell 7 continues it.
        Dim dirs As String = Grid(d, "dir.tif", {2, 4, 8, 8, 1, 1, 1, 1}, 4)
        Dim streams As String = Grid(d, "str.tif", {1, 0, 1, 1, 0, 1, 1, 1}, 4)
        Dim rs As New RasterFile(streams), rd As New RasterFile(dirs)
        FlowLookup.StrahlerStreamOrder(rs, rd, Path.Combine(d, "o.tif")).Close()
        FlowLookup.StreamLink(rs, rd, Path.Combine(d, "l.tif")).Close()
        rs.Close() : rd.Close()
        Assert.Equal(New Double() {1, 0, 1, 1, 0, 2, 2, 2}, TestData.ReadRaster(Path.Combine(d, "o.tif")))
        Assert.Equal(New Double() {1, 0, 2, 3, 0, 4, 5, 5}, TestData.ReadRaster(Path.Combine(d, "l.tif")))
    End Sub

    <Fact>
    Public Sub StreamLinkNumbersEachLinkBetweenJunctions()
        Dim d As String = TestData.NewFolder()
        Dim dirs As String = Grid(d, "dir.tif", DirCodes), streams As String = Grid(d, "str.tif", StreamValues)
        Dim coarse As String = TestData.MakeRaster(Path.Combine(d, "coarse.tif"), 3, 3, DirCodes, 20)
        Dim sOut As String = Path.Combine(d, "link.tif")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.StreamLink(streams, Path.Combine(d, "none.tif"), sOut))
        StopsBeforeLicence(Function() p.StreamLink(streams, coarse, sOut))
        StopsBeforeLicence(Function() p.StreamLink(streams, Shifted(d), sOut))
        Assert.Equal(1, p.StreamLink(streams, dirs, streams))
        Refused(p.StreamLink(streams, dirs, sOut), sOut)

        Dim rs As New RasterFile(streams), rd As New RasterFile(dirs)
        FlowLookup.StreamLink(rs, rd, sOut).Close()
        rs.Close() : rd.Close()
        Assert.Equal(New Double() {1, 0, 2, 0, 3, 0, 0, 3, 3}, TestData.ReadRaster(sOut))
    End Sub

    <Fact>
    Public Sub StreamRasterToFeaturesWritesLinksAndNodes()
        Dim d As String = TestData.NewFolder()
        Dim dirs As String = Grid(d, "dir.tif", DirCodes), streams As String = Grid(d, "str.tif", StreamValues)
        Dim sOut As String = Path.Combine(d, "lines.shp"), sNodes As String = Path.Combine(d, "nodes.shp")
        TestData.MakeLayer(Path.Combine(d, "exists.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {"POINT (0 0)"})
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1000098, p.StreamRasterToFeatures(Path.Combine(d, "none.tif"), dirs, sOut))
        Assert.Equal(1, p.StreamRasterToFeatures(streams, dirs, Path.Combine(d, "exists.shp")))
        StopsBeforeLicence(Function() p.StreamRasterToFeatures(streams, Shifted(d), sOut))
        Refused(p.StreamRasterToFeatures(streams, dirs, sOut, sNodes), sOut)
        Assert.False(File.Exists(sNodes))

        Dim rs As New RasterFile(streams), rd As New RasterFile(dirs)
        Dim info As OgrLayerInfo = FlowLookup.StreamRasterToFeatures(rs, rd, sOut, sNodes)
        info.Layer.Dispose() : info.DataSource.Dispose() : rs.Close() : rd.Close()
        Dim ids As List(Of Double) = Nothing
        Assert.Equal(New String() {"LINESTRING (500005 3999995,500015 3999985)", "LINESTRING (500025 3999995,500015 3999985)",
                                   "LINESTRING (500015 3999985,500015 3999975,500025 3999975)"}, TestData.ReadLayer(sOut, "ID", ids).ToArray())
        Assert.Equal(New Double() {1, 2, 3}, ids.ToArray())
        Dim nodes As OgrLayerInfo = OgrLayerInfo.Open(sNodes, "TYPE", False)
        Dim kinds As New List(Of String)
        Dim f As OSGeo.OGR.Feature = nodes.Layer.GetNextFeature()
        While f IsNot Nothing
            kinds.Add(f.GetFieldAsString("TYPE") & f.GetFieldAsInteger("ID"))
            f = nodes.Layer.GetNextFeature()
        End While
        nodes.DataSource.Dispose()
        Assert.Equal(New String() {"source1", "source2", "junction3", "outlet3"}, kinds.ToArray())
    End Sub

    <Fact>
    Public Sub SnapPourPointsMovesToTheHighestAccumulationWithinTheDistance()
        Dim d As String = TestData.NewFolder()
        Dim acc As String = Grid(d, "acc.tif", AccValues)
        Dim pts As String = TestData.MakeLayer(Path.Combine(d, "pts.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
                                               {"POINT (500012 3999988)", "POINT (500012 3999988)"}, {"GAUGE"}, {New Double() {7}, New Double() {8}})
        Dim empty As String = TestData.MakeLayer(Path.Combine(d, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {})
        Dim sOut As String = Path.Combine(d, "snapped.shp")
        Dim p As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, p.SnapPourPoints(Path.Combine(d, "none.shp"), sOut, acc, "GAUGE", 15))
        Assert.Equal(1, p.SnapPourPoints(empty, sOut, acc, "GAUGE", 15))
        Assert.Equal(1, p.SnapPourPoints(pts, pts, acc, "GAUGE", 15))
        Refused(p.SnapPourPoints(pts, sOut, acc, "GAUGE", 15), sOut)

        Dim infs As OgrLayerInfo = OgrLayerInfo.Open(pts, String.Empty, False)
        Dim r As New RasterFile(acc)
        ' Within 15 m the south cell (7) is the highest; the south-east one (8) lies 18.4 m away.
        Dim info As OgrLayerInfo = FlowLookup.SnapPourPoints(infs, sOut, r, "GAUGE", 15)
        info.Layer.Dispose() : info.DataSource.Dispose()
        info = FlowLookup.SnapPourPoints(infs, Path.Combine(d, "near.shp"), r, "", 5)
        info.Layer.Dispose() : info.DataSource.Dispose() : infs.DataSource.Dispose() : r.Close()
        Dim gauges As List(Of Double) = Nothing
        Assert.Equal(New String() {"POINT (500015 3999975)", "POINT (500015 3999975)"}, TestData.ReadLayer(sOut, "GAUGE", gauges).ToArray())
        Assert.Equal(New Double() {7, 8}, gauges.ToArray())
        ' Within 5 m only the centre cell's own centre lies; its accumulation is the highest there.
        Assert.Equal("POINT (500015 3999985)", TestData.ReadLayer(Path.Combine(d, "near.shp"))(0))
    End Sub
End Class
