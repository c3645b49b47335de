''' <summary>
''' TIN slope, aspect, volume, polygon volume and cut/fill, visibility (PrivoViaRun.TinAnalysis.vb).
''' </summary>
Public Class TinAnalysisTests
    ''' <summary>A 20 m square rising to the east, z = x / 2.</summary>
    Private Shared Function Ramp(ByVal sDir As String) As String
        ' The nodes sit at z 0 along x = 0 and z 10 along x = 20, so every triangle lies in the
        ' plane z = x / 2, whichever way the square is split.
        Return MakeTin(IO.Path.Combine(sDir, "ramp.tin"), {New Double() {X0, Y0, 0}, New Double() {X0 + 20, Y0, 10},
                       New Double() {X0 + 20, Y0 + 20, 10}, New Double() {X0, Y0 + 20, 0}})
    End Function

    ''' <summary>
    ''' Reads one field of every feature, in layer order, as Doubles.
    ''' </summary>
    Private Shared Function Values(ByVal sPath As String, ByVal sField As String) As Double()
        Dim v As List(Of Double) = Nothing
        ReadLayer(sPath, sField, v)
        Return v.ToArray()
    End Function

    <Fact>
    Public Sub TinSlopeInDegreesAndPercent()
        Dim sDir As String = NewFolder()
        Dim sTin As String = InterpolationTests.Pyramid(sDir)
        Dim job As New PelmeVik.PrivoViaRun()
        InterpolationTests.AssertChecksAndRefusal(Function(i, o) job.TinSlope(i, o, False), sTin, Nothing, IO.Path.Combine(sDir, "job.shp"))
        ' The four faces rise 20 over 20: 45 degrees, 100 percent.
        For Each bPercent As Boolean In {False, True}
            Dim sOut As String = IO.Path.Combine(sDir, "slope" & bPercent.ToString() & ".shp")
            Dim sBreaks As String = IO.Path.Combine(sDir, "breaks" & bPercent.ToString() & ".txt")
            ' Writes the polygons and the breaks file, then disposes the data source to close the
            ' shapefile before it is read.
            TinOperations.SlopeToPolygons(LoadTin(sTin), sOut, bPercent, sBreaks).DataSource.Dispose()
            Dim v As Double() = Values(sOut, "SLOPE")
            Assert.Equal(4, v.Length)
            For Each d As Double In v
                ' 45 degrees equals 100 percent because rise equals run; values are compared to
                ' six places.
                Assert.Equal(If(bPercent, 100, 45), d, 6)
            Next
            Dim lines As String() = IO.File.ReadAllLines(sBreaks)
            ' The second line holds class 1, with both tab-separated bounds at the single slope
            ' value.
            Assert.Equal(6, lines.Length)
            Assert.Equal("1" & vbTab & If(bPercent, "100", "45") & vbTab & If(bPercent, "100", "45"), lines(1))
        Next
    End Sub

    <Fact>
    Public Sub TinAspectFacesDownhillAndFlatIsMinusOne()
        Dim sDir As String = NewFolder()
        Dim sTin As String = InterpolationTests.Pyramid(sDir)
        Dim job As New PelmeVik.PrivoViaRun()
        InterpolationTests.AssertChecksAndRefusal(Function(i, o) job.TinAspect(i, o), sTin, Nothing, IO.Path.Combine(sDir, "job.shp"))
        Dim sOut As String = IO.Path.Combine(sDir, "aspect.shp")
        Dim sBreaks As String = IO.Path.Combine(sDir, "breaks.txt")
        TinOperations.AspectToPolygons(LoadTin(sTin), sOut, sBreaks).DataSource.Dispose()
        ' The faces look north, east, south and west.
        Assert.Equal(New Double() {0, 90, 180, 270}, Values(sOut, "ASPECT").Select(Function(d) Math.Round(d, 6)).OrderBy(Function(d) d).ToArray())
        Dim lines As String() = IO.File.ReadAllLines(sBreaks)
        Assert.Equal(10, lines.Length)
        ' Class 1 is the flat class, from -1 to -1.
        Assert.Equal("1" & vbTab & "-1" & vbTab & "-1", lines(1))
        ' Class 2 wraps through north from 337.5 to 22.5, a 45 degree sector centred on 0.
        Assert.Equal("2" & vbTab & "337.5" & vbTab & "22.5", lines(2))
        ' Three nodes all at z 3 form one flat triangle.
        Dim sFlat As String = MakeTin(IO.Path.Combine(sDir, "flat.tin"), {New Double() {X0, Y0, 3}, New Double() {X0 + 10, Y0, 3}, New Double() {X0, Y0 + 10, 3}})
        Dim sFlatOut As String = IO.Path.Combine(sDir, "flat.shp")
        TinOperations.AspectToPolygons(LoadTin(sFlat), sFlatOut, "").DataSource.Dispose()
        ' A flat face gets aspect -1, the value the flat class covers.
        Assert.Equal(New Double() {-1}, Values(sFlatOut, "ASPECT"))
    End Sub

    <Fact>
    Public Sub TinVolumeAboveAndBelowTheLevel()
        Dim sDir As String = NewFolder()
        Dim sTin As String = Ramp(sDir)
        Dim sOut As String = IO.Path.Combine(sDir, "volume.txt")
        Dim job As New PelmeVik.PrivoViaRun()
        Assert.Equal(1, job.TinVolume(IO.Path.Combine(sDir, "none.tin"), sOut, 4))
        ' A valid TIN still returns 1, and no file is written.
        Assert.Equal(1, job.TinVolume(sTin, sOut, 4))
        Assert.False(IO.File.Exists(sOut))
        ' Below 4 where x < 8: 20 * (4 * 8 - 8 * 8 / 4) = 320 over 160 m2; above: 20 * 36 = 720 over
        ' 240 m2; the surface is sqrt(1.25) times the plan.
        Dim p As AffineParameters = TinOperations.ComputeVolume(LoadTin(sTin), 4)
        ' The order is volume, surface area and plan area below the level, then the same three
        ' above. The plan areas are 20 * 8 = 160 and 20 * 12 = 240.
        Dim expected As Double() = {320, 160 * Math.Sqrt(1.25), 160, 720, 240 * Math.Sqrt(1.25), 240}
        Dim actual As Double() = {p.Coefficient1, p.Coefficient2, p.Coefficient3, p.Coefficient4, p.Coefficient5, p.Coefficient6}
        For i As Integer = 0 To 5
            Assert.Equal(expected(i), actual(i), 6)
        Next
    End Sub

    <Fact>
    Public Sub PolygonVolumeTinBelowFieldOrGivenLevel()
        Dim sDir As String = NewFolder()
        Dim sTin As String = Ramp(sDir)
        ' A on the low half at level 5; C half off the TIN at level 10.
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "polys.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {Sq(0, 0, 10), Sq(15, 0, 10)}, {"lev"}, {New Double() {5}, New Double() {10}})
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {}, {"lev"}, {})
        Dim job As New PelmeVik.PrivoViaRun()
        InterpolationTests.AssertChecksAndRefusal(Function(i, o) job.PolygonVolumeTin(i, o, sTin, "lev"), sIn, sEmpty, IO.Path.Combine(sDir, "job.shp"))
        ' A missing TIN file returns 1.
        Assert.Equal(1, job.PolygonVolumeTin(sIn, IO.Path.Combine(sDir, "job.shp"), IO.Path.Combine(sDir, "none.tin"), "lev"))
        ' A: 10 * (5 * 10 - 100 / 4) = 250, or at 10: 10 * (100 - 25) = 750; C on x 15..20 only:
        ' 10 * ((200 - 100) - (150 - 56.25)) = 62.5.
        For Each sField As String In {"lev", ""}
            Dim sOut As String = IO.Path.Combine(sDir, "vol" & sField & ".shp")
            TinOperations.PolygonVolume(OgrLayerInfo.Open(sIn, "", False), sOut, LoadTin(sTin), sField, 10).DataSource.Dispose()
            Dim v As Double() = Values(sOut, "VOLUME")
            Assert.Equal(If(sField = "", 750, 250), v(0), 6)
            ' C's lev is also 10, so it gives 62.5 either way, counting only the part over the
            ' TIN.
            Assert.Equal(62.5, v(1), 6)
            ' LEVEL records the level each polygon was measured against.
            Assert.Equal(If(sField = "", New Double() {10, 10}, New Double() {5, 10}), Values(sOut, "LEVEL"))
            ' The input's lev field is copied to the output unchanged.
            Assert.Equal(New Double() {5, 10}, Values(sOut, "lev"))
        Next
    End Sub

    <Fact>
    Public Sub PolygonCutFillTinAgainstTheLevel()
        Dim sDir As String = NewFolder()
        Dim sTin As String = Ramp(sDir)
        ' Level 5 is met at x = 10: A below it, B above, D across.
        Dim sIn As String = MakeLayer(IO.Path.Combine(sDir, "polys.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {Sq(0, 0, 10), Sq(10, 0, 10), Sq(5, 10, 10)})
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPolygon, {})
        Dim job As New PelmeVik.PrivoViaRun()
        InterpolationTests.AssertChecksAndRefusal(Function(i, o) job.PolygonCutFillTin(i, o, sTin, "", 5), sIn, sEmpty, IO.Path.Combine(sDir, "job.shp"))
        Dim sOut As String = IO.Path.Combine(sDir, "cutfill.shp")
        TinOperations.PolygonCutFill(OgrLayerInfo.Open(sIn, "", False), sOut, LoadTin(sTin), "", 5).DataSource.Dispose()
        Dim cut As Double() = Values(sOut, "CUT"), fill As Double() = Values(sOut, "FILL")
        ' B's cut is 10 * the integral of (x/2 - 5) from 10 to 20 = 250, and A's fill mirrors it
        ' at 250. D splits at x = 10 into 62.5 of cut and 62.5 of fill, each 10 * 6.25, so CUT is
        ' ground above the level and FILL is the room below it.
        Dim expectedCut As Double() = {0, 250, 62.5}, expectedFill As Double() = {250, 0, 62.5}
        For i As Integer = 0 To 2
            Assert.Equal(expectedCut(i), cut(i), 6)
            Assert.Equal(expectedFill(i), fill(i), 6)
        Next
    End Sub

    <Fact>
    Public Sub TinVisibilityOverThePeakAndWithCurvature()
        Dim sDir As String = NewFolder()
        Dim sTin As String = InterpolationTests.Pyramid(sDir)
        ' The eye 1 m above the west face at (5, 20); targets 1 m above the east face behind the peak
        ' and above the west face.
        Dim sObs As String = MakeLayer(IO.Path.Combine(sDir, "obs.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {Pt(5, 20)}, {"h"}, {New Double() {1}})
        Dim sTgt As String = MakeLayer(IO.Path.Combine(sDir, "tgt.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {Pt(35, 20), Pt(5, 30)}, {"h"}, {New Double() {1}, New Double() {1}})
        Dim sEmpty As String = MakeLayer(IO.Path.Combine(sDir, "empty.shp"), OSGeo.OGR.wkbGeometryType.wkbPoint, {}, {"h"}, {})
        Dim sOut As String = IO.Path.Combine(sDir, "los.shp")
        Dim job As New PelmeVik.PrivoViaRun()
        InterpolationTests.AssertChecksAndRefusal(Function(i, o) job.TinVisibility(i, sTgt, sTin, o, "h", "h"), sObs, sEmpty, sOut)
        ' Missing or empty target layers and a missing TIN each return 1.
        Assert.Equal(1, job.TinVisibility(sObs, IO.Path.Combine(sDir, "none.shp"), sTin, sOut))
        Assert.Equal(1, job.TinVisibility(sObs, sEmpty, sTin, sOut))
        Assert.Equal(1, job.TinVisibility(sObs, sTgt, IO.Path.Combine(sDir, "none.tin"), sOut))
        TinOperations.LineOfSight(OgrLayerInfo.Open(sObs, "", False), OgrLayerInfo.Open(sTgt, "", False), LoadTin(sTin), sOut, "h", "h", False, 0, 1).DataSource.Dispose()
        ' There is one feature per target in target order: the target behind the peak is hidden
        ' (0) and the one on the west face is seen (1). TARGET holds each target's index.
        Assert.Equal(New Double() {0, 1}, Values(sOut, "VISIBLE"))
        Assert.Equal(New Double() {0, 1}, Values(sOut, "TARGET"))
        Dim g As OSGeo.OGR.Geometry = OSGeo.OGR.Geometry.CreateFromWkt(ReadLayer(sOut)(1))
        ' Both ends of the second line sit 1 m above ground of height 5, so the line is stored at
        ' the eye and target heights.
        Assert.Equal(6.0, g.GetZ(0), 6)
        Assert.Equal(6.0, g.GetZ(1), 6)
        ' On flat ground the sight line clears the middle node by 1 m; a tiny earth (diameter 12.74 m)
        ' hides the target unless refraction bends the line as much as the ground.
        Dim sFlat As String = MakeTin(IO.Path.Combine(sDir, "flat.tin"), {New Double() {X0, Y0, 0}, New Double() {X0 + 40, Y0, 0},
                                      New Double() {X0 + 40, Y0 + 40, 0}, New Double() {X0, Y0 + 40, 0}, New Double() {X0 + 20, Y0 + 20, 0}})
        ' Each case gives curvature on (1) or off (0), the refraction coefficient, the earth scale
        ' and the expected VISIBLE. A scale of 0.000001 shrinks the earth to the 12.74 m diameter.
        Dim cases As Double()() = {New Double() {0, 0, 1, 1}, New Double() {1, 0, 0.000001, 0}, New Double() {1, 1, 0.000001, 1}}
        For i As Integer = 0 To cases.Length - 1
            Dim sCase As String = IO.Path.Combine(sDir, "flat" & i & ".shp")
            TinOperations.LineOfSight(OgrLayerInfo.Open(sObs, "", False), OgrLayerInfo.Open(sTgt, "", False), LoadTin(sFlat), sCase, "h", "h",
                                      cases(i)(0) = 1, cases(i)(1), cases(i)(2)).DataSource.Dispose()
            ' Only the first target, at (35, 20), is checked, because its line from (5, 20) passes
            ' over the middle node at (20, 20).
            Assert.Equal(cases(i)(3), Values(sCase, "VISIBLE")(0))
        Next
    End Sub
End Class
