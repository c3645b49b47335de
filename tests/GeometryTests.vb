''' <summary>
''' The TGeometry jobs through their public members, on points chosen so the results can be worked
''' out by hand, then the rules they rest on: tolerances, parallel and coincident segments, and
''' where a point lies against a segment.
''' </summary>
Public Class GeometryTests
    Private Shared Function P(ByVal x As Double, ByVal y As Double) As PointD
        Return New PointD(x, y)
    End Function

    <Fact>
    Public Sub LineD_MeasuresLocatesIntersectsAndCompares()
        ' (1,1)-(4,5) runs 3 across and 4 up: a 3-4-5 triangle.
        Dim ln As New LineD(1, 1, 4, 5)
        Assert.Equal(5.0, ln.Length)
        Assert.Equal(25.0, ln.LengthSquared)
        Assert.Equal(0.927295218, ln.Angle, 9)
        Assert.Equal(4.0 / 3.0, ln.Slope, 12)
        Assert.Equal(0.75, ln.InverseSlope)
        Assert.Equal(P(3, 4), ln.Vector)
        Assert.Equal(Double.MaxValue, New LineD(3, 0, 3, 5).Slope)
        Assert.Equal(Double.MaxValue, New LineD(0, 2, 5, 2).InverseSlope)

        ' x at y = 3: 1 + 2 * 3/4 = 2.5; y at x = 2.5: 1 + 1.5 * 4/3 = 3; y = 9 lies past End and
        ' extrapolates to 1 + 8 * 3/4 = 7; the ends give their own coordinate.
        Assert.Equal(2.5, ln.GetXAtY(3))
        Assert.Equal(3.0, ln.GetYAtX(2.5), 12)
        Assert.Equal(7.0, ln.GetXAtY(9))
        Assert.Equal(4.0, ln.GetXAtY(5))
        Assert.Equal(Double.MaxValue, New LineD(0, 2, 5, 2).GetXAtY(2))
        Assert.Equal(Double.MaxValue, New LineD(3, 0, 3, 5).GetYAtX(3))

        ' (5,1): t = (4 * 3 + 0 * 4) / 25 = 0.48, foot (2.44, 2.92), 3.2 away (squared 10.24).
        ' (7,9) projects past End (t = 2), so its distance is to End: 3-4-5 again, squared 25.
        Dim foot As PointD = ln.ClosestPoint(P(5, 1))
        Assert.Equal(2.44, foot.X, 12)
        Assert.Equal(2.92, foot.Y, 12)
        Assert.Equal(10.24, ln.SquaredDistanceTo(P(5, 1)), 12)
        Assert.Equal(25.0, ln.SquaredDistanceTo(P(7, 9)))
        Assert.Equal(0.0, ln.SquaredDistanceTo(P(4, 5)))
        ' Past either end the closest point is that end.
        Assert.Equal(P(4, 5), ln.ClosestPoint(P(7, 9)))
        Assert.Equal(P(1, 1), ln.ClosestPoint(P(-2, -3)))

        ' (1,5) lies counterclockwise of the direction of travel, (5,1) clockwise.
        Assert.Equal(ModeFlags.[End], ln.Locate(P(4, 5)))
        Assert.Equal(ModeFlags.Between, ln.Locate(P(2.5, 3)))
        Assert.Equal(ModeFlags.Left, ln.Locate(P(1, 5)))
        Assert.Equal(ModeFlags.Right, ln.Locate(P(5, 1)))
        Assert.Equal(ModeFlags.Between, ln.LocateFast(P(2.5, 3)))

        ' The mirror line (1,5)-(4,1) crosses at t = 0.5 on both: (2.5, 3).
        Dim cross As LineIntersection = ln.Intersect(New LineD(1, 5, 4, 1))
        Assert.Equal(P(2.5, 3), cross.Shared.Value)
        Assert.True(cross.ExistsBetween)
        Assert.True(cross = ln.Intersect(New LineD(1, 5, 4, 1), 0.001))

        Assert.True(ln = New LineD(P(1, 1), P(4, 5)))
        Assert.True(ln <> ln.Reverse())
        Assert.True(ln.Equals(CObj(New LineD(1, 1, 4, 5))))
        Assert.False(ln.Equals("1 1 4 5"))
        Assert.False(LineD.AreEqual(ln, New LineD(1, 1, 4, 5.0005)))
        Assert.True(LineD.AreEqualWithin(ln, New LineD(1.0005, 1, 4, 5.0005), 0.001))
        Assert.False(LineD.AreEqualWithin(ln, ln.Reverse(), 0.001))
        Assert.Equal("{Start=1 1 End=4 5}", ln.ToString())
    End Sub

    <Fact>
    Public Sub LineIntersection_ComputesThePointAndWhereItLiesOnEachSegment()
        ' The two diagonals of the square (0,0)-(2,2) cross at its centre, inside both.
        Dim r As LineIntersection = LineIntersection.Compute(P(0, 0), P(2, 2), P(0, 2), P(2, 0))
        Assert.Equal(P(1, 1), r.Shared.Value)
        Assert.Equal(ModeFlags.Between, r.First)
        Assert.Equal(ModeFlags.Between, r.Second)
        Assert.Equal(ProcessingMode.Intersected, r.Relation)
        Assert.True(r.Exists)
        Assert.True(r.ExistsBetween)
        Assert.True(LineIntersection.MatchesValue(r, LineIntersection.ComputeWithTolerance(P(0, 0), P(2, 2), P(0, 2), P(2, 0), 0.01)))

        ' B starting on A's middle: b1 is the point, inside A and at B's start.
        r = LineIntersection.Compute(P(0, 0), P(2, 2), P(1, 1), P(3, -1))
        Assert.Equal(New LineIntersection(P(1, 1), ModeFlags.Between, ModeFlags.AtStart, ProcessingMode.Intersected), r)
        Assert.True(r.Exists)
        Assert.True(r.ExistsBetween)

        ' End to end: both are hit at an end, so a contact exists but not one inside either.
        r = LineIntersection.Compute(P(0, 0), P(2, 2), P(2, 2), P(4, 0))
        Assert.Equal(P(2, 2), r.Shared.Value)
        Assert.Equal(ModeFlags.AtEnd, r.First)
        Assert.Equal(ModeFlags.AtStart, r.Second)
        Assert.True(r.Exists)
        Assert.False(r.ExistsBetween)

        ' Points on the line through (0,0) and (2,2); (3,3): 8 < 18 squared lengths gives After.
        Assert.Equal(ModeFlags.AtStart, LineIntersection.LocateContact(P(0, 0), P(2, 2), P(0, 0)))
        Assert.Equal(ModeFlags.AtEnd, LineIntersection.LocateContact(P(0, 0), P(2, 2), P(2, 2)))
        Assert.Equal(ModeFlags.Between, LineIntersection.LocateContact(P(0, 0), P(2, 2), P(1, 1)))
        Assert.Equal(ModeFlags.Before, LineIntersection.LocateContact(P(0, 0), P(2, 2), P(-1, -1)))
        Assert.Equal(ModeFlags.After, LineIntersection.LocateContact(P(0, 0), P(2, 2), P(3, 3)))
        Assert.Equal(ModeFlags.AtEnd, LineIntersection.LocateContactWithTolerance(P(0, 0), P(2, 2), P(2.0004, 1.9996), 0.001))
        Assert.Equal(ModeFlags.After, LineIntersection.LocateContactWithTolerance(P(0, 0), P(2, 2), P(2.01, 2.01), 0.001))

        Assert.True(LineIntersection.HasContact(ModeFlags.AtStart Or ModeFlags.Left))
        Assert.False(LineIntersection.HasContact(ModeFlags.Before Or ModeFlags.After))
    End Sub

    <Fact>
    Public Sub PointD_AddsSubtractsMultipliesTurnsAndCompares()
        Dim a As PointD = P(3, 4)
        Dim b As PointD = P(1, -2)
        Assert.Equal(P(4, 2), a.Add(b))
        Assert.Equal(P(4, 2), a + b)
        Assert.Equal(P(2, 6), a.Subtract(b))
        Assert.Equal(P(2, 6), a - b)
        ' 3 * 1 + 4 * -2 = -5; 3 * -2 - 4 * 1 = -10.
        Assert.Equal(-5.0, a.Dot(b))
        Assert.Equal(-5.0, a * b)
        Assert.Equal(-10.0, a.Cross(b))
        Assert.Equal(5.0, a.Length)
        Assert.Equal(25.0, a.LengthSquared)

        Assert.Equal(Math.PI / 2, P(0, 2).Angle, 12)
        Assert.Equal(Math.PI / 2, P(1, 0).AngleTo(P(0, 1)), 12)
        Assert.Equal(-Math.PI / 2, P(0, 1).AngleTo(P(1, 0)), 12)
        ' From vertex (1,1), the ray to (2,1) turns a quarter counterclockwise to the ray to (1,5).
        Assert.Equal(Math.PI / 2, P(1, 1).AngleBetween(P(2, 1), P(1, 5)), 12)
        ' (2,1)-(1,1) x (1,5)-(1,1) = 1 * 4 - 0 * 0 = 4.
        Assert.Equal(4.0, P(1, 1).CrossAt(P(2, 1), P(1, 5)))

        Dim n As PointD = a.Normalize()
        Assert.Equal(0.6, n.X, 12)
        Assert.Equal(0.8, n.Y, 12)
        Assert.Equal(P(2, 4), a.Clamp(0, 0, 2, 10))
        Assert.Equal(P(3, 5), a.Clamp(0, 5, 10, 10))
        Dim polar As PointD = PointD.FromPolar(2, Math.PI / 2)
        Assert.Equal(0.0, polar.X, 12)
        Assert.Equal(2.0, polar.Y, 12)
        ' From (0,0) toward (3,4) by 10: (6,8); along an axis the step is exact.
        Assert.Equal(P(6, 8), P(0, 0).MoveToward(a, 10))
        Assert.Equal(P(1, -5), b.MoveToward(P(1, 7), -3))

        Assert.True(P(0, 0).IsCollinear(P(1, 1), P(2, 2)))
        Assert.False(P(0, 0).IsCollinear(P(1, 1), P(2, 2.001)))
        Assert.True(P(0, 0).IsCollinearWithin(P(1, 1), P(2, 2.001), 0.001))

        ' Equality looks at X and Y only.
        Assert.True(a = New PointD(3, 4, 9, 9, 9))
        Assert.True(a <> b)
        Assert.True(a.Equals(CObj(P(3, 4))))
        Assert.False(a.Equals("3 4"))
        Assert.True(PointD.AreEqual(a, P(3, 4)))
        Assert.False(PointD.IsEqualTo(a, P(3, 4.0001)))
        Assert.True(PointD.IsEqualWithin(a, P(3, 4.0001), 0.001))
        Assert.Equal("X = 3, Y = 4", a.ToString())
    End Sub

    <Fact>
    Public Sub PointDComparerY_OrdersByYThenXAndFindsTheNearestIndex()
        Dim cmp As New PointDComparerY()
        cmp.Epsilon = 0.5
        ' Y 0 and 1 differ by more than 0.5: Y decides. Y 1 and 1.3 agree within it: X decides.
        Assert.Equal(-1, cmp.Compare2(P(5, 0), P(0, 1)))
        Assert.Equal(-1, cmp.Compare2(P(0, 1), P(5, 1.3)))
        Assert.Equal(0, cmp.Compare2(P(0, 1), P(0.4, 1.3)))
        Assert.Equal(1, PointDComparerY.CompareByYThenX(P(5, 1), P(0, 1.3), 0.5))
        Assert.Equal(-1, PointDComparerY.CompareYThenX(P(5, 1), P(0, 1.3)))
        Assert.Equal(0, PointDComparerY.CompareYThenX(P(5, 1), P(5, 1)))
        Assert.Equal(-1, cmp.Compare(Nothing, P(0, 0)))
        Assert.Equal(1, cmp.Compare(P(0, 0), Nothing))
        Assert.Equal(0, cmp.Compare(Nothing, Nothing))

        ' Sorting through the comparer; epsilon 0 keeps the exact order.
        cmp.Epsilon = 0
        Dim pts As Object() = {P(2, 3), P(9, 1), P(1, 3), P(0, 2)}
        Array.Sort(pts, cmp)
        Assert.Equal(New Object() {P(9, 1), P(0, 2), P(1, 3), P(2, 3)}, pts)
        Dim typed As New List(Of PointD) From {P(2, 3), P(9, 1), P(1, 3), P(0, 2)}
        typed.Sort(cmp)
        Assert.Equal(New List(Of PointD) From {P(9, 1), P(0, 2), P(1, 3), P(2, 3)}, typed)

        ' Sorted by Y, X swinging between 0 and 10. (0,2.9): the search starts at index
        ' trunc(5 * 2.9 / 4) = 3, (10,3), and finds (0,2) 0.9 away nearer than (0,4) 1.1 away.
        Dim list As New List(Of PointD) From {P(0, 0), P(10, 1), P(0, 2), P(10, 3), P(0, 4)}
        Assert.Equal(2, cmp.FindIndex(list, P(0, 2.9)))
        Assert.Equal(3, cmp.FindIndex(list, P(10, 3)))
        Assert.Equal(4, cmp.FindIndex(list, P(1, 9)))
        Assert.Equal(0, cmp.FindIndex(list, P(-1, -5)))
        Assert.Equal(0, cmp.FindIndex(New List(Of PointD) From {P(7, 7)}, P(0, 0)))
        ' A Y gap under the slack of 2 * Epsilon doesn't end the search: (1,0) is 0.1 away.
        cmp.Epsilon = 1
        Assert.Equal(1, cmp.FindIndex(New List(Of PointD) From {P(0, 0), P(1, 0), P(2, 0), P(3, 0)}, P(0.9, 0)))
    End Sub

    <Fact>
    Public Sub Tolerances_AreInclusiveBoxesAndScaleWithTheSegment()
        Assert.Equal(0, DoubleComparer.CompareValues(1, 1.5, 0.5))
        Assert.Equal(-1, DoubleComparer.CompareValues(1, 1.5, 0.25))
        Assert.Equal(1, DoubleComparer.CompareValues(2, 1, 0.5))
        ' A square box per axis: (1e-10, 1e-10) is about 1.41e-10 away and still equal.
        Assert.True(PointD.IsEqualWithin(P(0, 0), P(0.0000000001, 0.0000000001), 0.0000000001))
        Assert.False(PointD.IsEqualWithin(P(0, 0), P(0.0000000002, 0), 0.0000000001))

        ' (0,0)-(3,4), epsilon 0.1: the side test allows 0.1 * (3 + 4) = 0.7 of cross product, which
        ' is 0.14 of distance. 0.13 left of the middle counts as on it; 0.15 does not.
        Dim ln As New LineD(0, 0, 3, 4)
        Assert.Equal(ModeFlags.Left, ln.Locate(P(1.396, 2.078)))
        Assert.Equal(ModeFlags.Between, ln.Locate(P(1.396, 2.078), 0.1))
        Assert.Equal(ModeFlags.Left, ln.Locate(P(1.38, 2.09), 0.1))
        Assert.Equal(ModeFlags.[End], ln.Locate(P(3.05, 3.95), 0.1))
        Assert.Equal(ModeFlags.Start, ln.LocateFast(P(-0.05, 0.05), 0.1))
        Assert.Equal(ModeFlags.Over, ln.LocateFast(P(3.6, 4.8), 0.1))

        ' A ends 0.0005 short of B. Exactly, A's line meets B at ua = 8.001 / 8 past a2, so A is
        ' missed (After); within 0.001, a2 lies on B's line (dc2 = 0.001) and is the contact.
        Dim a1 As PointD = P(0, 0), a2 As PointD = P(4, 0), b1 As PointD = P(4.0005, 1), b2 As PointD = P(4.0005, -1)
        Dim exact As LineIntersection = LineIntersection.Compute(a1, a2, b1, b2)
        Assert.Equal(ModeFlags.After, exact.First)
        Assert.Equal(ModeFlags.Between, exact.Second)
        Assert.Equal(4.0005, exact.Shared.Value.X, 12)
        Assert.False(exact.Exists)
        Dim loose As LineIntersection = LineIntersection.ComputeWithTolerance(a1, a2, b1, b2, 0.001)
        Assert.Equal(New LineIntersection(a2, ModeFlags.AtEnd, ModeFlags.Between, ProcessingMode.Intersected), loose)
        Assert.True(loose.ExistsBetween)
        ' A tolerance below 1e-10 is raised to it, so it answers as Compute does.
        Assert.Equal(exact, LineIntersection.ComputeWithTolerance(a1, a2, b1, b2, 0))
    End Sub

    <Fact>
    Public Sub ParallelAndCoincidentSegments_HaveNoCrossingPoint()
        Dim r As LineIntersection = LineIntersection.Compute(P(0, 0), P(2, 0), P(0, 1), P(2, 1))
        Assert.Equal(ProcessingMode.Parallel, r.Relation)
        Assert.False(r.Shared.HasValue)
        Assert.Equal(ModeFlags.Undefined, r.First)
        Assert.False(r.Exists)
        Assert.Equal(ProcessingMode.Parallel, New LineD(0, 0, 2, 2).Intersect(New LineD(0, 1, 2, 3), 0.01).Relation)

        ' Overlapping on one line: the first end of B in Y-then-X order that touches A is reported.
        r = LineIntersection.Compute(P(0, 0), P(4, 0), P(1, 0), P(6, 0))
        Assert.Equal(New LineIntersection(P(1, 0), ModeFlags.Between, ModeFlags.AtStart, ProcessingMode.Coincided), r)
        r = LineIntersection.Compute(P(0, 0), P(4, 0), P(6, 0), P(1, 0))
        Assert.Equal(New LineIntersection(P(1, 0), ModeFlags.Between, ModeFlags.AtEnd, ProcessingMode.Coincided), r)
        ' B's lower end lies before A's start, its upper end within the tolerance of A's end.
        r = LineIntersection.ComputeWithTolerance(P(0, 0), P(0, 4), P(0, -2), P(0, 4.0000001), 0.001)
        Assert.Equal(New LineIntersection(P(0, 4.0000001), ModeFlags.AtEnd, ModeFlags.AtEnd, ProcessingMode.Coincided), r)
        ' A wholly inside B: A's lower end is shared, with either call.
        r = LineIntersection.Compute(P(1, 0), P(2, 0), P(0, 0), P(4, 0))
        Assert.Equal(New LineIntersection(P(1, 0), ModeFlags.AtStart, ModeFlags.Between, ProcessingMode.Coincided), r)
        r = LineIntersection.ComputeWithTolerance(P(2, 0), P(1, 0), P(0, 0), P(4, 0), 0.001)
        Assert.Equal(New LineIntersection(P(1, 0), ModeFlags.AtEnd, ModeFlags.Between, ProcessingMode.Coincided), r)

        ' On one line but apart: coincided, no point, no contact.
        r = LineIntersection.Compute(P(0, 0), P(1, 0), P(2, 0), P(3, 0))
        Assert.Equal(ProcessingMode.Coincided, r.Relation)
        Assert.False(r.Shared.HasValue)
        Assert.False(r.Exists)
        Assert.False(r.ExistsBetween)
    End Sub

    <Fact>
    Public Sub Locating_BeforeStartBetweenEndAfterAndTheSides()
        ' Along (0,0)-(4,0) and off it. Before is Below and After is Over: the same bits.
        Dim ln As New LineD(0, 0, 4, 0)
        Assert.Equal(ModeFlags.Before, ln.Locate(P(-1, 0)))
        Assert.Equal(ModeFlags.Start, ln.Locate(P(0, 0)))
        Assert.Equal(ModeFlags.Between, ln.Locate(P(2, 0)))
        Assert.Equal(ModeFlags.[End], ln.Locate(P(4, 0)))
        Assert.Equal(ModeFlags.After, ln.Locate(P(5, 0)))
        Assert.Equal(ModeFlags.Left, ln.Locate(P(2, 1)))
        Assert.Equal(ModeFlags.Right, ln.Locate(P(2, -1)))
        ' LocateFast skips the side test: (3,1) is right of (0,0)-(4,4) but inside the ends' box.
        Assert.Equal(ModeFlags.Right, New LineD(0, 0, 4, 4).Locate(P(3, 1)))
        Assert.Equal(ModeFlags.Between, New LineD(0, 0, 4, 4).LocateFast(P(3, 1)))
        Assert.Equal(ModeFlags.Below, ln.LocateFast(P(-3, 0)))
        Assert.Equal(ModeFlags.Over, ln.Reverse().LocateFast(P(-3, 0)))

        ' Lines that meet outside a segment: A from (0,0) to (1,1) reaches B's line x + y = 4 at
        ' (2,2), ua = 2 (After); A from (3,3) to (4,4) gets there at ua = -1 (Before).
        Dim r As LineIntersection = LineIntersection.Compute(P(0, 0), P(1, 1), P(0, 4), P(4, 0))
        Assert.Equal(New LineIntersection(P(2, 2), ModeFlags.After, ModeFlags.Between, ProcessingMode.Intersected), r)
        Assert.False(r.Exists)
        r = LineIntersection.Compute(P(3, 3), P(4, 4), P(0, 4), P(4, 0))
        Assert.Equal(New LineIntersection(P(2, 2), ModeFlags.Before, ModeFlags.Between, ProcessingMode.Intersected), r)
        ' a1 on B's line but past B's end: (5,-1) is 50 squared from b1 against B's 32.
        r = LineIntersection.Compute(P(5, -1), P(6, 0), P(0, 4), P(4, 0))
        Assert.Equal(New LineIntersection(P(5, -1), ModeFlags.AtStart, ModeFlags.After, ProcessingMode.Intersected), r)
        Assert.False(r.Exists)
    End Sub
End Class
