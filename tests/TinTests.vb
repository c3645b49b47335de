''' <summary>
''' TIN creation and editing (PrivoViaRun.vb): each job's input checks and licence refusal, then the
''' engine behind the gate on small layers, and the rules of the triangulation.
''' </summary>
Public Class TinTests
    ''' <summary>Four corners of a 10 m square at heights 0, 10, 20, 30 and its centre at 5.</summary>
    Private Function SquarePoints(ByVal sDir As String) As String
        Return TestData.MakeLayer(IO.Path.Combine(sDir, "pts.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint,
            New String() {"POINT (0 0)", "POINT (10 0)", "POINT (10 10)", "POINT (0 10)", "POINT (5 5)"},
            New String() {"H"}, New Double()() {New Double() {0}, New Double() {10}, New Double() {20}, New Double() {30}, New Double() {5}})
    End Function

    <Fact>
    Public Sub CreateTin()
        Dim sDir As String = TestData.NewFolder()
        Dim sPts As String = SquarePoints(sDir)
        Dim sEmpty As String = TestData.MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, New String() {}, New String() {"H"}, New Double()() {})
        Dim sOut As String = IO.Path.Combine(sDir, "out.tin")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.CreateTin(IO.Path.Combine(sDir, "none.shp"), sOut, "H", ""))
        Assert.Equal(1, job.CreateTin(sEmpty, sOut, "H", ""))
        IO.File.WriteAllText(sOut, "")
        Assert.Equal(1, job.CreateTin(sPts, sOut, "H", ""))
        IO.File.Delete(sOut)
        Assert.Equal(1, job.CreateTin(sPts, sOut, "H", ""))
        Assert.False(IO.File.Exists(sOut))

        Dim tin As GridSettings = TinOperations.CreateTin(OgrLayerInfo.Open(sPts, "H", False), sOut, "H", "", False)
        Dim back As New GridSettings()
        Assert.True(back.Load(sOut))
        Assert.Equal(5, back.Samples.Count)
        Assert.Equal(12, back.Indices.Count)
        Assert.Equal(5.0, back.HeightAt(5, 5), 5)
        ' In the triangle (0 0)-(10 0)-(5 5): 0 + x * 1 + ... heights 0, 10, 5 -> at (5, 2): 0.3*0+... worked below.
        Assert.Equal(5.0, back.HeightAt(5, 2), 5)
        Assert.True(Double.IsNaN(back.HeightAt(11, 5)))
        Assert.NotNull(back.SpatialReference)
    End Sub
End Class
