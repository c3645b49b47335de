Imports System.Globalization
Imports System.Runtime.InteropServices
Imports GeoData

Namespace PelmeVik.TGeometry
''' <summary>
''' LayoutKind.Auto lets the runtime arrange the fields, so this struct has no fixed layout for
''' native interop.
''' </summary>
<Serializable(), StructLayout(LayoutKind.Auto)>
Friend Structure LineIntersection


#Region "Data members"

    ''' <remarks>If lines are parallel, or collinear with no shared point, this point is Nothing.</remarks>
    Public ReadOnly [Shared] As Nullable(Of PointD)

    ''' <remarks>If this parameter equals Undefined, lines are parallel or 
    ''' coincided and don't have exactly one intersection point.</remarks>
    Public ReadOnly First As ModeFlags

    ''' <remarks>If this parameter equals Undefined, lines are parallel or 
    ''' coincided and don't have exactly one intersection point.</remarks>
    Public ReadOnly Second As ModeFlags

    ''' <summary>
    ''' Intersected is also returned when the lines meet outside one or both segments. Check First
    ''' and Second, or Exists, for real contact.
    ''' </summary>
    Public ReadOnly Relation As ProcessingMode

#End Region


#Region "Methods"

    ''' <summary>
    ''' This is for results with no single shared point. Both flags are Undefined, so Exists and
    ''' ExistsBetween are False.
    ''' </summary>
    Public Sub New(relation As ProcessingMode)
        Me.New(Nothing, ModeFlags.Undefined, ModeFlags.Undefined, relation)
    End Sub


    Public Sub New(shared_ As Nullable(Of PointD), first_ As ModeFlags, second_ As ModeFlags, relation_ As ProcessingMode)
        [Shared] = shared_
        First = first_
        Second = second_
        Relation = relation_
    End Sub


    ''' <summary>
    ''' Returns if lines have exactly one intersection point.
    ''' </summary>
    Public ReadOnly Property Exists() As Boolean
        Get
            ' Both sides need a contact bit. Before or After on either side means the lines meet
            ' outside that segment.
            Return HasContact(First) AndAlso HasContact(Second)
        End Get
    End Property


    ''' <summary>
    ''' Returns if lines have exactly one intersection point which lies
    ''' inside line segments.
    ''' </summary>
    Public ReadOnly Property ExistsBetween() As Boolean
        Get
            ' One segment must be hit strictly inside, while the other may be hit anywhere,
            ' endpoints included. The test uses equality, so a combined flag value does not count
            ' as Between.
            Return (HasContact(First) AndAlso Second = ModeFlags.Between) OrElse (First = ModeFlags.Between AndAlso HasContact(Second))
        End Get
    End Property


    ''' <summary>
    ''' Determines if intersection point exists.
    ''' </summary>
    Public Shared Function HasContact(relation As ModeFlags) As Boolean
        ' Any of the three contact bits counts; Before, After and Undefined do not.
        Return (relation And (ModeFlags.AtStart Or ModeFlags.Between Or ModeFlags.AtEnd)) <> 0
    End Function


    ''' <remarks>see http://en.wikipedia.org/wiki/Line-line_intersection
    ''' or http://mathworld.wolfram.com/Line-LineIntersection.html </remarks>
    Public Shared Function Compute(a1 As PointD,
                                   a2 As PointD,
                                   b1 As PointD,
                                   b2 As PointD) As LineIntersection
        ' The A and B deltas feed the cross products, the denominator and the final point.
        ' Changing one changes every classification below.
        Dim dxA As Double = a2.X - a1.X
        Dim dyA As Double = a2.Y - a1.Y

        Dim dxB As Double = b2.X - b1.X
        Dim dyB As Double = b2.Y - b1.Y

        ' dc1 and dc2 are cross products that place a1 and a2 against the line through B. The sign
        ' gives the side and zero means on the line. cd1 and cd2 do the same for b1 and b2 against
        ' the line through A. Example: A from (0,0) to (2,2) and B from (0,2) to (2,0) give dc1 =
        ' 4 and dc2 = -4, so A crosses B's line.
        Dim dc1 As Double = (a1.X - b1.X) * dyB - (a1.Y - b1.Y) * dxB
        Dim dc2 As Double = (a2.X - b1.X) * dyB - (a2.Y - b1.Y) * dxB

        Dim cd1 As Double = (b1.X - a1.X) * dyA - (b1.Y - a1.Y) * dxA
        Dim cd2 As Double = (b2.X - a1.X) * dyA - (b2.Y - a1.Y) * dxA

        Dim r1 As ModeFlags
        Dim r2 As ModeFlags

        ' These thresholds are absolute and apply to cross products, which scale with the square
        ' of the coordinate size. The same 1e-10 is therefore far stricter for large projected
        ' coordinates than for small ones. All four near zero means both segments lie on one line.
        If Math.Abs(dc1) <= 1e-10 AndAlso Math.Abs(dc2) <= 1e-10 AndAlso Math.Abs(cd1) <= 1e-10 AndAlso Math.Abs(cd2) <= 1e-10 Then
            'coincided
            If PointDComparerY.CompareYThenX(b1, b2) < 0 Then
                'b1 < b2
                r1 = LocateContact(a1, a2, b1)
                If HasContact(r1) Then
                    Return New LineIntersection(b1, r1, ModeFlags.AtStart, ProcessingMode.Coincided)
                End If
                r2 = LocateContact(a1, a2, b2)
                If HasContact(r2) Then
                    Return New LineIntersection(b2, r2, ModeFlags.AtEnd, ProcessingMode.Coincided)
                End If
            Else
                'b1 > b2
                r1 = LocateContact(a1, a2, b2)
                If HasContact(r1) Then
                    Return New LineIntersection(b2, r1, ModeFlags.AtEnd, ProcessingMode.Coincided)
                End If
                r2 = LocateContact(a1, a2, b1)
                If HasContact(r2) Then
                    Return New LineIntersection(b1, r2, ModeFlags.AtStart, ProcessingMode.Coincided)
                End If
            End If
            ' Neither end of B lies on A, so A may lie wholly inside B: then A's lower end is shared.
            If PointDComparerY.CompareYThenX(a1, a2) < 0 Then
                r2 = LocateContact(b1, b2, a1)
                If HasContact(r2) Then
                    Return New LineIntersection(a1, ModeFlags.AtStart, r2, ProcessingMode.Coincided)
                End If
            Else
                r2 = LocateContact(b1, b2, a2)
                If HasContact(r2) Then
                    Return New LineIntersection(a2, ModeFlags.AtEnd, r2, ProcessingMode.Coincided)
                End If
            End If
            Return New LineIntersection(ProcessingMode.Coincided)

        ElseIf Math.Abs(dc1) <= 1e-10 Then
            'point a1 on second line
            r1 = LocateContact(b1, b2, a1)
            Return New LineIntersection(a1, ModeFlags.AtStart, r1, ProcessingMode.Intersected)

        ElseIf Math.Abs(dc2) <= 1e-10 Then
            'point a2 on second line
            r1 = LocateContact(b1, b2, a2)
            Return New LineIntersection(a2, ModeFlags.AtEnd, r1, ProcessingMode.Intersected)

        ElseIf Math.Abs(cd1) <= 1e-10 Then
            'point b1 on first line
            r1 = LocateContact(a1, a2, b1)
            Return New LineIntersection(b1, r1, ModeFlags.AtStart, ProcessingMode.Intersected)

        ElseIf Math.Abs(cd2) <= 1e-10 Then
            'point b2 on first line
            r1 = LocateContact(a1, a2, b2)
            Return New LineIntersection(b2, r1, ModeFlags.AtEnd, ProcessingMode.Intersected)
        Else
            ' This is the cross product of the two direction vectors with its sign flipped. Near
            ' zero here means parallel, since the collinear case was taken above. In the example
            ' it is 8.
            Dim denominator As Double = (dxB * dyA - dxA * dyB)
            If Math.Abs(denominator) <= 1e-10 Then
                'parallel
                Return New LineIntersection(ProcessingMode.Parallel)
            Else
                ' This numerator works out to dc1, so ua is dc1 divided by the denominator: 0 at
                ' a1 and 1 at a2. In the example ua = 4 / 8 = 0.5, giving the point (1,1).
                Dim ua_numerator As Double = (a1.X * dyB - a1.Y * dxB - b1.X * b2.Y + b1.Y * b2.X)
                Dim ua As Double = ua_numerator / denominator

                'find first relation
                If (dc1 < 0 AndAlso dc2 < 0) OrElse (dc1 > 0 AndAlso dc2 > 0) Then
                    'if it lies outside
                    If ua < 0 Then
                        r1 = ModeFlags.Before
                    ElseIf ua > 1 Then
                        r1 = ModeFlags.After
                    Else
                        ' 2e-10 is twice the threshold used above. Each further retry doubles it
                        ' again, so an endpoint branch eventually accepts the case and the
                        ' recursion ends.
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2e-10)
                    End If
                Else
                    'if it lies inside
                    If ua > 0 AndAlso ua < 1 Then
                        r1 = ModeFlags.Between
                    Else
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2e-10)
                    End If
                End If

                'find second relation
                Dim ub_numerator As Double = (b1.Y * dxA - b1.X * dyA + a1.X * a2.Y - a1.Y * a2.X)
                Dim ub As Double = ub_numerator / denominator

                If (cd1 < 0 AndAlso cd2 < 0) OrElse (cd1 > 0 AndAlso cd2 > 0) Then
                    'if it lies outside
                    If ub < 0 Then
                        r2 = ModeFlags.Before
                    ElseIf ub > 1 Then
                        r2 = ModeFlags.After
                    Else
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2e-10)
                    End If
                Else
                    'if it lies inside
                    If ub > 0 AndAlso ub < 1 Then
                        r2 = ModeFlags.Between
                    Else
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2e-10)
                    End If

                End If

                'find intersection point
                Dim p As New PointD(a1.X + ua * dxA, a1.Y + ua * dyA)
                Return New LineIntersection(p, r1, r2, ProcessingMode.Intersected)
            End If
        End If
    End Function


    Public Shared Function ComputeWithTolerance(a1 As PointD,
                                                a2 As PointD,
                                                b1 As PointD,
                                                b2 As PointD,
                                                tolerance As Double) As LineIntersection
        ' Clamped to at least 1e-10, the fixed threshold that Compute uses.
        If (tolerance < 1e-10) Then
            tolerance = 1e-10
        End If

        Dim dxA As Double = a2.X - a1.X
        Dim dyA As Double = a2.Y - a1.Y

        Dim dxB As Double = b2.X - b1.X
        Dim dyB As Double = b2.Y - b1.Y

        Dim dc1 As Double = (a1.X - b1.X) * dyB - (a1.Y - b1.Y) * dxB
        Dim dc2 As Double = (a2.X - b1.X) * dyB - (a2.Y - b1.Y) * dxB

        Dim cd1 As Double = (b1.X - a1.X) * dyA - (b1.Y - a1.Y) * dxA
        Dim cd2 As Double = (b2.X - a1.X) * dyA - (b2.Y - a1.Y) * dxA

        Dim r1 As ModeFlags
        Dim r2 As ModeFlags

        ' One tolerance serves both the cross products here, which are in area units, and the
        ' coordinate differences in the endpoint checks. The two scale differently with coordinate
        ' size.
        If Math.Abs(dc1) <= tolerance AndAlso Math.Abs(dc2) <= tolerance AndAlso Math.Abs(cd1) <= tolerance AndAlso Math.Abs(cd2) <= tolerance Then
            'coincided
            If PointDComparerY.CompareYThenX(b1, b2) < 0 Then
                'b1 < b2
                r1 = LocateContactWithTolerance(a1, a2, b1, tolerance)
                If HasContact(r1) Then
                    Return New LineIntersection(b1, r1, ModeFlags.AtStart, ProcessingMode.Coincided)
                End If
                r2 = LocateContactWithTolerance(a1, a2, b2, tolerance)
                If HasContact(r2) Then
                    Return New LineIntersection(b2, r2, ModeFlags.AtEnd, ProcessingMode.Coincided)
                End If
            Else
                'b1 > b2
                r1 = LocateContactWithTolerance(a1, a2, b2, tolerance)
                If HasContact(r1) Then
                    Return New LineIntersection(b2, r1, ModeFlags.AtEnd, ProcessingMode.Coincided)
                End If
                r2 = LocateContactWithTolerance(a1, a2, b1, tolerance)
                If HasContact(r2) Then
                    Return New LineIntersection(b1, r2, ModeFlags.AtStart, ProcessingMode.Coincided)
                End If
            End If
            ' Neither end of B lies on A, so A may lie wholly inside B: then A's lower end is shared.
            If PointDComparerY.CompareYThenX(a1, a2) < 0 Then
                r2 = LocateContactWithTolerance(b1, b2, a1, tolerance)
                If HasContact(r2) Then
                    Return New LineIntersection(a1, ModeFlags.AtStart, r2, ProcessingMode.Coincided)
                End If
            Else
                r2 = LocateContactWithTolerance(b1, b2, a2, tolerance)
                If HasContact(r2) Then
                    Return New LineIntersection(a2, ModeFlags.AtEnd, r2, ProcessingMode.Coincided)
                End If
            End If
            Return New LineIntersection(ProcessingMode.Coincided)

        ElseIf Math.Abs(dc1) <= tolerance Then
            'point a1 on second line
            r1 = LocateContactWithTolerance(b1, b2, a1, tolerance)
            Return New LineIntersection(a1, ModeFlags.AtStart, r1, ProcessingMode.Intersected)

        ElseIf Math.Abs(dc2) <= tolerance Then
            'point a2 on second line
            r1 = LocateContactWithTolerance(b1, b2, a2, tolerance)
            Return New LineIntersection(a2, ModeFlags.AtEnd, r1, ProcessingMode.Intersected)

        ElseIf Math.Abs(cd1) <= tolerance Then
            'point b1 on first line
            r1 = LocateContactWithTolerance(a1, a2, b1, tolerance)
            Return New LineIntersection(b1, r1, ModeFlags.AtStart, ProcessingMode.Intersected)

        ElseIf Math.Abs(cd2) <= tolerance Then
            'point b2 on first line
            r1 = LocateContactWithTolerance(a1, a2, b2, tolerance)
            Return New LineIntersection(b2, r1, ModeFlags.AtEnd, ProcessingMode.Intersected)
        Else
            Dim denominator As Double = (dxB * dyA - dxA * dyB)
            If Math.Abs(denominator) <= tolerance Then
                'parallel
                Return New LineIntersection(ProcessingMode.Parallel)

            Else
                Dim ua_numerator As Double = (a1.X * dyB - a1.Y * dxB - b1.X * b2.Y + b1.Y * b2.X)
                Dim ua As Double = ua_numerator / denominator

                'find first relation
                If (dc1 < 0 AndAlso dc2 < 0) OrElse (dc1 > 0 AndAlso dc2 > 0) Then
                    'if it lies outside
                    If ua < 0 Then
                        r1 = ModeFlags.Before
                    ElseIf ua > 1 Then
                        r1 = ModeFlags.After
                    Else
                        ' Doubling on every retry ends the recursion, because the tolerance grows
                        ' until one of the endpoint branches above accepts the case.
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2 * tolerance)
                    End If

                Else
                    'if it lies inside
                    If ua > 0 AndAlso ua < 1 Then
                        r1 = ModeFlags.Between
                    Else
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2 * tolerance)
                    End If
                End If

                'find second relation
                Dim ub_numerator As Double = (b1.Y * dxA - b1.X * dyA + a1.X * a2.Y - a1.Y * a2.X)
                Dim ub As Double = ub_numerator / denominator

                If (cd1 < 0 AndAlso cd2 < 0) OrElse (cd1 > 0 AndAlso cd2 > 0) Then
                    'if it lies outside
                    If ub < 0 Then
                        r2 = ModeFlags.Before
                    ElseIf ub > 1 Then
                        r2 = ModeFlags.After
                    Else
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2 * tolerance)
                    End If
                Else
                    'if it lies inside
                    If ub > 0 AndAlso ub < 1 Then
                        r2 = ModeFlags.Between
                    Else
                        Return ComputeWithTolerance(a1, a2, b1, b2, 2 * tolerance)
                    End If
                End If

                'find intersection point
                Dim p As New PointD(a1.X + ua * dxA,
                                    a1.Y + ua * dyA)

                'fix relations due to tolerance
                If PointD.IsEqualWithin(a1, p, tolerance) Then
                    r1 = ModeFlags.AtStart
                ElseIf PointD.IsEqualWithin(a2, p, tolerance) Then
                    r1 = ModeFlags.AtEnd
                End If

                If PointD.IsEqualWithin(b1, p, tolerance) Then
                    r2 = ModeFlags.AtStart
                ElseIf PointD.IsEqualWithin(b2, p, tolerance) Then
                    r2 = ModeFlags.AtEnd
                End If

                Return New LineIntersection(p, r1, r2, ProcessingMode.Intersected)
            End If
        End If
    End Function


    ''' <summary>
    ''' Expects p on the line through a and b; only then do the checks below say where it lies.
    ''' Endpoint matches are exact. Example: a (0,0), b (2,2), p (3,3) pass the sign test, then 8
    ''' &lt; 18 gives After.
    ''' </summary>
    Public Shared Function LocateContact(a As PointD, b As PointD, p As PointD) As ModeFlags
        If p = a Then
            Return ModeFlags.AtStart
        End If
        If p = b Then
            Return ModeFlags.AtEnd
        End If

        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y

        Dim apx As Double = p.X - a.X
        Dim apy As Double = p.Y - a.Y

        ' A negative product on either axis means p lies on the far side of a from b.
        If abx * apx < 0 OrElse aby * apy < 0 Then
            Return ModeFlags.Before
        End If

        ' Squared lengths avoid a square root. A zero-length segment gives After for any p other
        ' than a.
        If abx * abx + aby * aby < apx * apx + apy * apy Then
            Return ModeFlags.After
        End If

        Return ModeFlags.Between
    End Function


    Public Shared Function LocateContactWithTolerance(a As PointD, b As PointD, p As PointD, tolerance As Double) As ModeFlags
        ' Endpoints match within a per-axis box of the tolerance; the rest is the exact test of
        ' LocateContact.
        If PointD.IsEqualWithin(p, a, tolerance) Then
            Return ModeFlags.AtStart
        End If

        If PointD.IsEqualWithin(p, b, tolerance) Then
            Return ModeFlags.AtEnd
        End If

        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y
        Dim apx As Double = p.X - a.X
        Dim apy As Double = p.Y - a.Y

        If abx * apx < 0 OrElse aby * apy < 0 Then
            Return ModeFlags.Before
        End If

        If abx * abx + aby * aby < apx * apx + apy * apy Then
            Return ModeFlags.After
        End If

        Return ModeFlags.Between
    End Function


    Public Overrides Function ToString() As String
        Dim p As String = If([Shared].HasValue,
                             [Shared].ToString(),
                             "undefined")

        Return String.Format(CultureInfo.InvariantCulture, "Point = {0}, first = {1}, second = {2}, relations = {3}",
            p, First, Second, Relation)
    End Function


#Region ".NET implementations"

    ''' <summary>
    ''' Determines if left object is equal to right object.
    ''' </summary>
    ''' <param name="left">Left object.</param>
    ''' <param name="right">Right object.</param>
    ''' <returns>True if left and right are equal and false if not.</returns>
    Public Shared Operator =(left As LineIntersection, right As LineIntersection) As Boolean
        Return left.MatchesValue(right)
    End Operator

    ''' <summary>
    ''' Determines if left object is not equal to right object.
    ''' </summary>
    ''' <param name="left">Left object.</param>
    ''' <param name="right">Right object.</param>
    ''' <returns>True if left and right are not equal and false if they are equal.</returns>
    Public Shared Operator <>(left As LineIntersection, right As LineIntersection) As Boolean
        Return Not left.MatchesValue(right)
    End Operator

    ''' <summary>
    ''' Determines if obj is equal to this object.
    ''' </summary>
    ''' <param name="obj">Object that will be compared with this.</param>
    ''' <returns>True if is equal and false if not.</returns>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not (TypeOf obj Is LineIntersection) Then
            Return False
        End If
        Return MatchesValue(DirectCast(obj, LineIntersection))
    End Function

    ''' <summary>
    ''' Determines if other is equal to this intersection.
    ''' </summary>
    ''' <param name="other">Other object.</param>
    ''' <returns>True if is equal and false if not.</returns>
    Public Function MatchesValue(other As LineIntersection) As Boolean
        ' Shared is compared through PointD equality, which looks at X and Y only.
        Return _
            First = other.First AndAlso Second = other.Second AndAlso Relation = other.Relation AndAlso
            Nullable.Equals([Shared], other.[Shared])
    End Function

    ''' <summary>
    ''' Determines if the two intersections are equal.
    ''' </summary>
    ''' <param name="p">Intersection that will be compared with other.</param>
    ''' <returns>True if is equal and false if not.</returns>
    Public Shared Function MatchesValue(p As LineIntersection, other As LineIntersection) As Boolean
        Return p.MatchesValue(other)
    End Function

#End Region

#End Region

End Structure
End Namespace
