''' <summary>
''' TIN creation and editing (PrivoViaRun.vb): each job's input checks and licence refusal, then the
''' engine behind the gate on small layers, and the rules of the triangulation.
''' </summary>
Public Class TinTests
    ''' <summary>A point layer "pts.shp" of the points, field H holding the heights.</summary>
    Private Function Points(ByVal sDir As String, ByVal xyh As Double(,), Optional ByVal sName As String = "pts.shp", Optional ByVal epsg As Integer = TestData.Utm33) As String
        ' Each point's WKT is formatted with the invariant culture, so decimals are written with a
        ' point on any locale.
        Dim wkts As New List(Of String)
        Dim values As New List(Of Double())
        For i As Integer = 0 To xyh.GetLength(0) - 1
            wkts.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "POINT ({0} {1})", xyh(i, 0), xyh(i, 1)))
            values.Add(New Double() {xyh(i, 2)})
        Next
        ' The heights become field H, and the layer gets the EPSG code given, UTM 33N by default.
        Return TestData.MakeLayer(IO.Path.Combine(sDir, sName), OSGeo.OGR.wkbGeometryType.wkbPoint, wkts.ToArray(), New String() {"H"}, values.ToArray(), epsg)
    End Function

    ''' <summary>A TIN file made by the engine from points of the plane z = a x + b y (given Z values when h is set).</summary>
    Private Function MakeTin(ByVal sDir As String, ByVal sName As String, ByVal xy As Double(,), ByVal a As Double, ByVal b As Double) As String
        Dim pts(xy.GetLength(0) - 1, 2) As Double
        For i As Integer = 0 To xy.GetLength(0) - 1
            ' Each height is a x + b y; for Square with a = 1, b = 2, corner (10 10) gets 30.
            pts(i, 0) = xy(i, 0) : pts(i, 1) = xy(i, 1) : pts(i, 2) = a * xy(i, 0) + b * xy(i, 1)
        Next
        Dim sTin As String = IO.Path.Combine(sDir, sName)
        ' The point layer is named after the TIN, e.g. "in.tin.shp", so several TINs can share one
        ' folder.
        Assert.NotNull(TinOperations.CreateTin(OgrLayerInfo.Open(Points(sDir, pts, sName & ".shp"), "H", False), sTin, "H", "", False))
        Return sTin
    End Function

    Private ReadOnly Square As Double(,) = {{0, 0}, {10, 0}, {10, 10}, {0, 10}}
    Private ReadOnly Grid As Double(,) = {{0, 0}, {10, 0}, {20, 0}, {0, 10}, {10, 10}, {20, 10}, {0, 20}, {10, 20}, {20, 20}}

    ''' <summary>The area the TIN's triangles cover; each must be counterclockwise.</summary>
    Private Function Area(ByVal tin As GridSettings) As Double
        ' Every triangle must be counterclockwise. SignedArea gives twice the area, as the grid's
        ' 800 for a 20 x 20 square shows, so the sum is halved.
        Assert.True(Enumerable.Range(0, tin.Indices.Count \ 3).All(Function(t) TinOperations.SignedArea(tin, t) > 0))
        Return Enumerable.Range(0, tin.Indices.Count \ 3).Sum(Function(t) TinOperations.SignedArea(tin, t)) / 2
    End Function

    <Fact>
    Public Sub CreateTin()
        Dim sDir As String = TestData.NewFolder()
        Dim sPts As String = Points(sDir, {{0, 0, 0}, {10, 0, 10}, {10, 10, 20}, {0, 10, 30}, {5, 5, 5}})
        Dim sEmpty As String = TestData.MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {}, New String() {"H"}, New Double()() {})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        ' Refusals: a missing layer, a field the layer lacks, and a layer with no points.
        Assert.Equal(1, job.CreateTin(IO.Path.Combine(sDir, "none.shp"), sOut, "H", ""))
        Assert.Equal(1, job.CreateTin(sPts, sOut, "NOFIELD", ""))
        Assert.Equal(1, job.CreateTin(sEmpty, sOut, "H", ""))
        OutputThenLicenceRefused(Function(a, b) job.CreateTin(a, b, "H", ""), sPts, sOut)

        Assert.NotNull(TinOperations.CreateTin(OgrLayerInfo.Open(sPts, "H", False), sOut, "H", "", False))
        Dim tin As GridSettings = LoadTin(sOut)
        Assert.Equal(5, tin.Samples.Count)
        ' 12 indices make 4 triangles, one per side of the square, all meeting at the centre.
        Assert.Equal(12, tin.Indices.Count)
        Assert.Equal(5.0, tin.HeightAt(5, 5), 5)
        ' Triangle (0 0)-(10 0)-(5 5) with heights 0, 10, 5 is the plane z = x.
        Assert.Equal(7.0, tin.HeightAt(7, 2), 5)
        ' Triangle (10 0)-(10 10)-(5 5), heights 10, 20, 5: z = 2 x + y - 10.
        Assert.Equal(13.0, tin.HeightAt(9, 5), 5)
        ' x = 11 is outside the hull, so there is no height.
        Assert.True(Double.IsNaN(tin.HeightAt(11, 5)))
        Assert.Contains("UTM zone 33N", tin.Wkt)
        For t As Integer = 0 To 3
            Assert.True(TinOperations.SignedArea(tin, t) > 0)
        Next
    End Sub

    <Fact>
    Public Sub TriangulationRules()
        Dim sDir As String = TestData.NewFolder()
        ' Collinear points make no triangle, so no TIN is written.
        Dim sLine As String = Points(sDir, {{0, 0, 1}, {5, 5, 2}, {10, 10, 3}}, "line.shp")
        ' The engine returns Nothing for points that make no triangle, and no file is left behind.
        Assert.Null(TinOperations.CreateTin(OgrLayerInfo.Open(sLine, "H", False), IO.Path.Combine(sDir, "line.tin"), "H", "", False))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "line.tin")))
        ' A repeated point keeps its first height; points on the hull's edge still close the hull.
        Dim sDup As String = Points(sDir, {{0, 0, 1}, {0, 0, 99}, {5, 0, 1}, {10, 0, 1}, {10, 10, 1}, {0, 10, 1}}, "dup.shp")
        ' The second (0 0) is dropped, leaving 5 nodes. (5 0) lies on the bottom edge and splits
        ' it, giving three triangles instead of two.
        Dim tin As GridSettings = TinOperations.CreateTin(OgrLayerInfo.Open(sDup, "H", False), IO.Path.Combine(sDir, "dup.tin"), "H", "", False)
        Assert.Equal(5, tin.Samples.Count)
        Assert.Equal(3, tin.Indices.Count \ 3)
        Assert.Equal(1.0, tin.HeightAt(0, 0), 5)
        ' (5 0.01) lies just inside the hull, and every height there is 1.
        Assert.Equal(1.0, tin.HeightAt(5, 0.01), 5)
        ' Cocircular grid points: eight triangles covering the 20 x 20 square.
        Dim grid As GridSettings = LoadTin(MakeTin(sDir, "grid.tin", Me.Grid, 1, 2))
        ' 9 grid nodes make 4 cells of two triangles each; with cocircular corners only the count
        ' and the total area are checked, not the diagonal chosen.
        Assert.Equal(8, grid.Indices.Count \ 3)
        Assert.Equal(800.0, Enumerable.Range(0, 8).Sum(Function(t) TinOperations.SignedArea(grid, t)), 6)
        ' Lines and polygons give their vertices, heights from the geometry's Z without a field.
        Dim sZ As String = TestData.MakeLayer(IO.Path.Combine(sDir, "z.shp"), OSGeo.OGR.wkbGeometryType.wkbLineString25D, New String() {"LINESTRING (0 0 1,10 0 2)", "LINESTRING (10 10 3,0 10 4)"})
        ' An empty field name makes the heights come from each vertex's Z; the four line ends are
        ' the four nodes.
        Dim zt As GridSettings = TinOperations.CreateTin(OgrLayerInfo.Open(sZ, "", False), IO.Path.Combine(sDir, "z.tin"), "", "", False)
        Assert.Equal(4, zt.Samples.Count)
        ' (0 10) is the last vertex of the second line, at Z 4.
        Assert.Equal(4.0, zt.HeightAt(0, 10), 5)
        ' Random points: no node lies inside the circumcircle of a triangle (the Delaunay rule).
        Dim rnd As New Random(7)
        Dim r As New GridSettings()
        For i As Integer = 0 To 59
            r.Samples.Add(New Point(rnd.NextDouble() * 100, rnd.NextDouble() * 100, 0, 0))
        Next
        r.Triangulate()
        For t As Integer = 0 To r.Indices.Count \ 3 - 1
            Dim a As Point = r.Samples(r.Indices(3 * t)), b As Point = r.Samples(r.Indices(3 * t + 1)), c As Point = r.Samples(r.Indices(3 * t + 2))
            ' d is twice the determinant of the triangle's corners; ux and uy are its circumcentre
            ' and rr the squared radius.
            Dim d As Double = 2 * (a.X * (b.Y - c.Y) + b.X * (c.Y - a.Y) + c.X * (a.Y - b.Y))
            Dim ux As Double = ((a.X ^ 2 + a.Y ^ 2) * (b.Y - c.Y) + (b.X ^ 2 + b.Y ^ 2) * (c.Y - a.Y) + (c.X ^ 2 + c.Y ^ 2) * (a.Y - b.Y)) / d
            Dim uy As Double = ((a.X ^ 2 + a.Y ^ 2) * (c.X - b.X) + (b.X ^ 2 + b.Y ^ 2) * (a.X - c.X) + (c.X ^ 2 + c.Y ^ 2) * (b.X - a.X)) / d
            Dim rr As Double = (a.X - ux) ^ 2 + (a.Y - uy) ^ 2
            ' The 1e-6 slack lets points on the circle pass, the triangle's own corners among
            ' them.
            Assert.True(r.Samples.All(Function(p) (p.X - ux) ^ 2 + (p.Y - uy) ^ 2 >= rr - 0.000001))
        Next
    End Sub

    <Fact>
    Public Sub ModifyTin()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin As String = MakeTin(sDir, "in.tin", Square, 1, 0)
        Dim sAdd As String = Points(sDir, {{5, 5, 50}}, "add.shp")
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        ' Refusals: a missing TIN, a missing point layer, and an output equal to the input TIN.
        Assert.Equal(1, job.ModifyTin(IO.Path.Combine(sDir, "none.tin"), sAdd, sOut, "H", ""))
        Assert.Equal(1, job.ModifyTin(sTin, IO.Path.Combine(sDir, "none.shp"), sOut, "H", ""))
        Assert.Equal(1, job.ModifyTin(sTin, sAdd, sTin, "H", ""))
        Assert.Equal(1, job.ModifyTin(sTin, sAdd, sOut, "H", ""))
        Assert.False(IO.File.Exists(sOut))

        Assert.NotNull(TinOperations.ModifyTin(LoadTin(sTin), OgrLayerInfo.Open(sAdd, "H", False), sOut, "H", "", False))
        Dim tin As GridSettings = LoadTin(sOut)
        Assert.Equal(5, tin.Samples.Count)
        ' Adding (5 5) inside the square splits it into 4 triangles around the new node.
        Assert.Equal(4, tin.Indices.Count \ 3)
        Assert.Equal(50.0, tin.HeightAt(5, 5), 5)
        ' Triangle (0 0)-(10 0)-(5 5), heights 0, 10, 50: at (5, 2.5) halfway up from (5 0) at 5.
        Assert.Equal(27.5, tin.HeightAt(5, 2.5), 5)
        ' The input TIN on disk still has its 4 nodes; ModifyTin writes only to the new path.
        Assert.Equal(4, LoadTin(sTin).Samples.Count)
    End Sub

    <Fact>
    Public Sub ClipAndEraseTinWithPolygons()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin As String = MakeTin(sDir, "in.tin", Grid, 1, 2)
        Dim sPoly As String = TestData.MakeLayer(IO.Path.Combine(sDir, "poly.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, New String() {"POLYGON ((-1 -1,10 -1,10 21,-1 21,-1 -1))"})
        Dim sClip As String = IO.Path.Combine(sDir, "clip.tin")
        Dim sErase As String = IO.Path.Combine(sDir, "erase.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ClipTinWithPolygons(IO.Path.Combine(sDir, "none.tin"), sClip, sPoly))
        Assert.Equal(1, job.ClipTinWithPolygons(sTin, sClip, IO.Path.Combine(sDir, "none.shp")))
        ' Each operation is refused for a missing TIN, a missing polygon layer, and then a valid
        ' pair.
        Assert.Equal(1, job.ClipTinWithPolygons(sTin, sClip, sPoly))
        Assert.Equal(1, job.EraseTinWithPolygons(IO.Path.Combine(sDir, "none.tin"), sErase, sPoly))
        Assert.Equal(1, job.EraseTinWithPolygons(sTin, sErase, IO.Path.Combine(sDir, "none.shp")))
        Assert.Equal(1, job.EraseTinWithPolygons(sTin, sErase, sPoly))
        Assert.False(IO.File.Exists(sClip) OrElse IO.File.Exists(sErase))

        ' The polygon's right edge x = 10 runs along grid lines, so nothing is cut: both results
        ' keep 6 nodes and 4 triangles.
        Dim clip As GridSettings = TinOperations.ClipWithPolygons(LoadTin(sTin), sClip, OgrLayerInfo.Open(sPoly, "", False))
        Dim erased As GridSettings = TinOperations.EraseWithPolygons(LoadTin(sTin), sErase, OgrLayerInfo.Open(sPoly, "", False))
        For Each t As GridSettings In New GridSettings() {LoadTin(sClip), LoadTin(sErase)}
            Assert.Equal(6, t.Samples.Count)
            Assert.Equal(4, t.Indices.Count \ 3)
            ' (10 10) is on the shared boundary, so both halves keep it, with z = 10 + 20 = 30.
            Assert.Equal(30.0, t.HeightAt(10, 10), 5)
        Next
        ' z = x + 2 y: (5 10) gives 25, inside the clip; (15 10) gives 35, inside what the erase
        ' keeps.
        Assert.Equal(25.0, LoadTin(sClip).HeightAt(5, 10), 5)
        Assert.True(Double.IsNaN(LoadTin(sClip).HeightAt(15, 10)))
        Assert.Equal(35.0, LoadTin(sErase).HeightAt(15, 10), 5)
        Assert.True(Double.IsNaN(LoadTin(sErase).HeightAt(5, 10)))
        ' Polygon edges through triangles cut them; new corners take the plane's height z = x + 2 y.
        Dim sHalf As String = TestData.MakeLayer(IO.Path.Combine(sDir, "half.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, New String() {"POLYGON ((-1 -1,5 -1,5 21,-1 21,-1 -1))"})
        Dim left As GridSettings = TinOperations.ClipWithPolygons(LoadTin(sTin), IO.Path.Combine(sDir, "left.tin"), OgrLayerInfo.Open(sHalf, "", False))
        Dim right As GridSettings = TinOperations.EraseWithPolygons(LoadTin(sTin), IO.Path.Combine(sDir, "right.tin"), OgrLayerInfo.Open(sHalf, "", False))
        ' The cut at x = 5 splits the 400 area into 5 x 20 = 100 and 15 x 20 = 300.
        Assert.Equal(100.0, Area(left), 6)
        Assert.Equal(300.0, Area(right), 6)
        ' 4.9 + 26 = 30.9, read back from the written file to show the cut corners were saved.
        Assert.Equal(30.9, LoadTin(IO.Path.Combine(sDir, "left.tin")).HeightAt(4.9, 13), 4)
        Assert.True(Double.IsNaN(left.HeightAt(5.1, 13)))
        Assert.Equal(31.1, right.HeightAt(5.1, 13), 4)
        ' (5 10) lies on the cut, so the erased side still gives 25 there.
        Assert.Equal(25.0, right.HeightAt(5, 10), 4)
        ' A hole (11..12 x 15..17) inside one triangle is left out by the clip and is all the erase keeps.
        Dim sDonut As String = TestData.MakeLayer(IO.Path.Combine(sDir, "donut.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, New String() {"POLYGON ((0 0,20 0,20 20,0 20,0 0),(11 15,12 15,12 17,11 17,11 15))"})
        Dim ring As GridSettings = TinOperations.ClipWithPolygons(LoadTin(sTin), IO.Path.Combine(sDir, "ring.tin"), OgrLayerInfo.Open(sDonut, "", False))
        Dim hole As GridSettings = TinOperations.EraseWithPolygons(LoadTin(sTin), IO.Path.Combine(sDir, "hole.tin"), OgrLayerInfo.Open(sDonut, "", False))
        ' 400 less the 1 x 2 hole gives 398.
        Assert.Equal(398.0, Area(ring), 6)
        Assert.True(Double.IsNaN(ring.HeightAt(11.5, 16)))
        ' (13 13) gives 13 + 26 = 39.
        Assert.Equal(39.0, ring.HeightAt(13, 13), 4)
        Assert.Equal(2.0, Area(hole), 6)
        ' (11.5 16) gives 11.5 + 32 = 43.5, the plane's height inside the hole.
        Assert.Equal(43.5, hole.HeightAt(11.5, 16), 4)
    End Sub

    <Fact>
    Public Sub ProjectTin()
        Dim sDir As String = TestData.NewFolder()
        ' With a = 0 and b = 1 the heights equal the northing, so node 2 at northing 100 has
        ' height 100.
        Dim sTin As String = MakeTin(sDir, "in.tin", {{500000, 0}, {500100, 0}, {500000, 100}}, 0, 1)
        Dim sRef As String = TestData.MakeLayer(IO.Path.Combine(sDir, "ref.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {"POINT (15 0)"}, Nothing, Nothing, 4326)
        Dim sNoRef As String = TestData.MakeLayer(IO.Path.Combine(sDir, "noref.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {"POINT (15 0)"}, Nothing, Nothing, 0)
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ProjectTin(IO.Path.Combine(sDir, "none.tin"), sOut, sRef))
        Assert.Equal(1, job.ProjectTin(sTin, sTin, sRef))
        Assert.Equal(1, job.ProjectTin(sTin, sOut, IO.Path.Combine(sDir, "none.shp")))
        ' A reference layer with EPSG 0 gives no target system and is refused.
        Assert.Equal(1, job.ProjectTin(sTin, sOut, sNoRef))
        Assert.Equal(1, job.ProjectTin(sTin, sOut, sRef))
        Assert.False(IO.File.Exists(sOut))

        ' The target system is read from the reference layer, here WGS 84.
        Assert.NotNull(TinOperations.Project(LoadTin(sTin), sOut, LayerInfo.Open(sRef).SpatialReference))
        Dim tin As GridSettings = LoadTin(sOut)
        Assert.Contains("WGS 84", tin.Wkt)
        ' The central meridian of zone 33 at the equator is 15 E, 0 N.
        Assert.Equal(15.0, tin.Samples(0).X, 9)
        Assert.Equal(0.0, tin.Samples(0).Y, 9)
        ' 100 m east at the equator is about 0.0009 degrees, so x must fall between 15.0008 and
        ' 15.0010.
        Assert.True(tin.Samples(1).X > 15.0008 AndAlso tin.Samples(1).X < 15.0010)
        ' Projection moves x and y only; the height stays 100.
        Assert.Equal(100.0, tin.Samples(2).Elevation, 5)
        ' Longitude before latitude keeps the triangle counterclockwise.
        Assert.True(TinOperations.SignedArea(tin, 0) > 0)
    End Sub

    <Fact>
    Public Sub TinDifference()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin1 As String = MakeTin(sDir, "a.tin", Square, 1, 0)
        Dim sTin2 As String = MakeTin(sDir, "b.tin", {{0, 0}, {20, 0}, {20, 20}, {0, 20}, {3, 7}}, 0, 1)
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.TinDifference(IO.Path.Combine(sDir, "none.tin"), sTin2, sOut))
        Assert.Equal(1, job.TinDifference(sTin1, IO.Path.Combine(sDir, "none.tin"), sOut))
        Assert.Equal(1, job.TinDifference(sTin1, sTin2, sTin1))
        ' Refusals: either input missing, and an output equal to the first TIN.
        Assert.Equal(1, job.TinDifference(sTin1, sTin2, sOut))
        Assert.False(IO.File.Exists(sOut))

        ' The result is the first TIN minus the second over the first one's area.
        Assert.NotNull(TinOperations.Difference(LoadTin(sTin1), LoadTin(sTin2), sOut))
        Dim tin As GridSettings = LoadTin(sOut)
        ' The square's four corners and (3 7); the nodes of b outside a are left out.
        Assert.Equal(5, tin.Samples.Count)
        ' At (3 7): a gives 3 and b gives 7, so 3 - 7 = -4. At (2 8): 2 - 8 = -6.
        Assert.Equal(-4.0, tin.HeightAt(3, 7), 5)
        Assert.Equal(-6.0, tin.HeightAt(2, 8), 5)
        ' (15 5) is inside b but outside a, so there is no height.
        Assert.True(Double.IsNaN(tin.HeightAt(15, 5)))
    End Sub

    <Fact>
    Public Sub ExtractTinNodes()
        Dim sDir As String = TestData.NewFolder()
        Dim sTin As String = MakeTin(sDir, "in.tin", Square, 1, 2)
        Dim sOut As String = IO.Path.Combine(sDir, "nodes.shp")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.ExtractTinNodes(IO.Path.Combine(sDir, "none.tin"), sOut, True))
        ' sTin & ".shp" names the point layer MakeTin already wrote beside the TIN.
        Assert.Equal(1, job.ExtractTinNodes(sTin, sTin & ".shp", True))
        Assert.Equal(1, job.ExtractTinNodes(sTin, sOut, True))
        Assert.False(IO.File.Exists(sOut))

        ' With True each node keeps its Z: (10 10) on z = x + 2 y has 30.
        Dim info As OgrLayerInfo = TinOperations.ExtractNodes(LoadTin(sTin), sOut, True)
        info.DataSource.Dispose()
        Dim wkts As List(Of String) = TestData.ReadLayer(sOut)
        Assert.Equal(4, wkts.Count)
        Assert.Contains("POINT (10 10 30)", wkts)
        ' With False the nodes are written as 2D points.
        TinOperations.ExtractNodes(LoadTin(sTin), IO.Path.Combine(sDir, "flat.shp"), False).DataSource.Dispose()
        Assert.Contains("POINT (0 10)", TestData.ReadLayer(IO.Path.Combine(sDir, "flat.shp")))
    End Sub
End Class
