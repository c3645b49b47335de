' An immutable 2D line segment stored as two PointD endpoints. Every measurement, projection and
' classification is computed from the End-minus-Start difference, so the segment has a direction.
' Swapping the endpoints with Reverse negates Vector and changes the result of Locate. Exact
' overloads and epsilon-tolerant overloads sit side by side. Intersection work is handed to
' LineIntersection, and equality compares endpoints in order.
Imports System.Math

Namespace PelmeVik.TGeometry
    <Serializable()> Friend Structure LineD
        ''' <summary>
        ''' Built with the default constructor, so both endpoints hold default PointD values.
        ''' </summary>
        Public Shared ReadOnly Empty As New LineD()
        Public ReadOnly Start As PointD
        Public ReadOnly [End] As PointD

        Public Sub New(ByVal sx As Double, ByVal sy As Double, _
         ByVal ex As Double, ByVal ey As Double)
            Me.Start = New PointD(sx, sy)
            Me.End = New PointD(ex, ey)
        End Sub

        Public Sub New(ByVal s As PointD, ByVal e As PointD)
            Me.Start = s
            Me.End = e
        End Sub

        ''' <summary>
        ''' Atan2 gives radians in (-π, π], measured from the positive x axis toward positive y. For
        ''' example, (0,0)-(0,1) gives π/2, and a zero-length segment gives Atan2(0,0) = 0.
        ''' </summary>
        Public ReadOnly Property Angle() As Double
            Get
                Dim dx As Double = [End].X - Start.X
                Dim dy As Double = [End].Y - Start.Y
                Return Math.Atan2(dy, dx)
            End Get
        End Property

        ''' <summary>
        ''' Gives dx/dy, so (0,0)-(4,2) yields 2. A horizontal segment returns Double.MaxValue as a
        ''' sentinel instead of infinity, so callers must test for it.
        ''' </summary>
        Public ReadOnly Property InverseSlope() As Double
            Get
                Dim dy As Double = [End].Y - Start.Y
                If dy = 0 Then
                    Return Double.MaxValue
                End If
                Return ([End].X - Start.X) / dy
            End Get
        End Property

        Public ReadOnly Property Length() As Double
            Get
                Dim dx As Double = [End].X - Start.X
                Dim dy As Double = [End].Y - Start.Y
                Return Math.Sqrt(dx * dx + dy * dy)
            End Get
        End Property

        ''' <summary>
        ''' Skips Sqrt, so it is cheaper when only comparing lengths.
        ''' </summary>
        Public ReadOnly Property LengthSquared() As Double
            Get
                Dim dx As Double = [End].X - Start.X
                Dim dy As Double = [End].Y - Start.Y
                Return dx * dx + dy * dy
            End Get
        End Property

        ''' <summary>
        ''' Gives dy/dx, so (0,0)-(4,2) yields 0.5. A vertical segment returns Double.MaxValue as a
        ''' sentinel.
        ''' </summary>
        Public ReadOnly Property Slope() As Double
            Get
                Dim dx As Double = [End].X - Start.X
                If dx = 0 Then
                    Return Double.MaxValue
                End If
                Return ([End].Y - Start.Y) / dx
            End Get
        End Property

        Public ReadOnly Property Vector() As PointD
            Get
                Return New PointD([End].X - Start.X, [End].Y - Start.Y)
            End Get
        End Property

        ''' <summary>
        ''' Projects pt onto the line as Start + t·Vector and clamps t to [0,1]. For Start (0,0),
        ''' End (10,0) and pt (5,3), t = 0.5, the foot is (5,0) and the result is 9. For pt (-2,1),
        ''' t = -0.2, the foot stays at Start and the result is 5.
        ''' </summary>
        Public Function SquaredDistanceTo(ByVal pt As PointD) As Double
            If PointD.AreEqual(pt, Start) OrElse PointD.AreEqual(pt, [End]) Then
                Return 0
            End If

            Dim x0 As Double = Start.X
            Dim y0 As Double = Start.Y
            Dim dx As Double = [End].X - x0
            Dim dy As Double = [End].Y - y0

            ' A zero-length segment skips the projection to avoid dividing by zero, and the
            ' distance is measured to Start.
            If dx <> 0 OrElse dy <> 0 Then
                Dim t As Double = ((pt.X - x0) * dx + (pt.Y - y0) * dy) / (dx * dx + dy * dy)
                If t > 1 Then
                    x0 = [End].X
                    y0 = [End].Y
                ElseIf t > 0 Then
                    x0 += t * dx
                    y0 += t * dy
                End If
            End If

            x0 = pt.X - x0
            y0 = pt.Y - y0

            Return (x0 * x0 + y0 * y0)
        End Function

        ''' <summary>
        ''' Uses linear interpolation on the infinite line, with no clamping, so a y outside the
        ''' endpoints extrapolates. For (0,0)-(4,2) and y = 1 the result is 2. A horizontal segment
        ''' returns Double.MaxValue.
        ''' </summary>
        Public Function GetXAtY(ByVal y As Double) As Double
            Dim dy As Double = [End].Y - Start.Y
            If dy = 0 Then
                Return Double.MaxValue
            End If

            ' Exact endpoint matches return the stored coordinate, so no rounding creeps in from
            ' the division.
            If y = Start.Y Then
                Return Start.X
            End If

            If y = [End].Y Then
                Return [End].X
            End If

            Return Start.X + ((y - Start.Y) * ([End].X - Start.X) / dy)
        End Function

        ''' <summary>
        ''' Mirrors GetXAtY with the axes swapped. For (0,0)-(4,2) and x = 2 the result is 1, and a
        ''' vertical segment returns Double.MaxValue.
        ''' </summary>
        Public Function GetYAtX(ByVal x As Double) As Double
            Dim dx As Double = [End].X - Start.X
            If dx = 0 Then
                Return Double.MaxValue
            End If

            If x = Start.X Then
                Return Start.Y
            End If

            If x = [End].X Then
                Return [End].Y
            End If

            Return Start.Y + ((x - Start.X) * ([End].Y - Start.Y) / dx)
        End Function

        ''' <summary>
        ''' The meaning of the result, including parallel and collinear cases, is decided by
        ''' LineIntersection.Compute.
        ''' </summary>
        Public Function Intersect(ByVal ln As LineD) As _
         LineIntersection
            Return LineIntersection.Compute(Start, [End], ln.Start, _
            ln.[End])
        End Function

        Public Function Intersect(ByVal ln As LineD, _
         ByVal tolerance As Double) As LineIntersection
            Return LineIntersection.ComputeWithTolerance(Start, [End], ln.Start, _
             ln.[End], tolerance)
        End Function

        ''' <summary>
        ''' Uses the same clamped projection as SquaredDistanceTo, but returns the foot point
        ''' instead of a distance.
        ''' </summary>
        Public Function ClosestPoint(ByVal pt As PointD) As PointD
            If PointD.AreEqual(pt, Start) Then
                Return Start
            End If

            If PointD.AreEqual(pt, [End]) Then
                Return [End]
            End If

            Dim x0 As Double = Start.X
            Dim y0 As Double = Start.Y
            Dim dx As Double = [End].X - x0
            Dim dy As Double = [End].Y - y0

            ' A zero-length segment would divide by zero below, so it returns Start.
            If (dx = 0) AndAlso (dy = 0) Then
                Return Start
            End If

            Dim t As Double = ((pt.X - x0) * dx + (pt.Y - y0) * dy) / (dx * dx + dy * dy)
            ' As in SquaredDistanceTo: above 1 it snaps to End, at or below 0 it keeps Start.
            If t > 1 Then Return [End]
            If t <= 0 Then Return Start

            Return New PointD(x0 + t * dx, y0 + t * dy)
        End Function

        ''' <summary>
        ''' Endpoint hits are checked first, then the sign of the cross product, then the position
        ''' along the line for collinear points. Left comes from a positive p: for (0,0)-(1,0) and
        ''' pt (0,1), p = 1·1 - 0·0 = 1.
        ''' </summary>
        Public Function Locate(ByVal pt As PointD) As ModeFlags
            Dim x0 As Double = pt.X - Start.X
            Dim y0 As Double = pt.Y - Start.Y
            If (x0 = 0) AndAlso (y0 = 0) Then
                Return ModeFlags.Start
            End If

            Dim x As Double = pt.X - [End].X
            Dim y As Double = pt.Y - [End].Y
            If (x = 0) AndAlso (y = 0) Then
                Return ModeFlags.[End]
            End If

            Dim x1 As Double = [End].X - Start.X
            Dim y1 As Double = [End].Y - Start.Y
            Dim p As Double = x1 * y0 - x0 * y1
            If p > 0 Then
                Return ModeFlags.Left
            End If

            If p < 0 Then
                Return ModeFlags.Right
            End If

            ' For a collinear point, a non-positive product on each axis means pt lies between
            ' Start and End.
            If (x0 * x <= 0) AndAlso (y0 * y <= 0) Then
                Return ModeFlags.Between
            End If

            ' Here pt is collinear but outside the segment. A sign opposite to Vector means it
            ' lies before Start, which gives Below. For (0,0)-(1,0) and pt (-1,0), x1·x0 = -1.
            ' Otherwise pt lies past End and the result is Over, as for pt (2,0).
            If ((x1 * x0 < 0) OrElse (y1 * y0 < 0)) Then
                Return ModeFlags.Below
            End If

            Return ModeFlags.Over
        End Function

        ''' <summary>
        ''' Endpoint matches use a square box of half-width epsilon. The collinear Between test also
        ''' accepts coordinates within epsilon of either endpoint.
        ''' </summary>
        Public Function Locate(ByVal pt As PointD, _
         ByVal epsilon As Double) As ModeFlags
            Dim x0 As Double = pt.X - Start.X
            Dim y0 As Double = pt.Y - Start.Y
            If (Abs(x0) <= epsilon) AndAlso (Abs(y0) <= epsilon) Then
                Return ModeFlags.Start
            End If

            Dim x As Double = pt.X - [End].X
            Dim y As Double = pt.Y - [End].Y
            If (Abs(x) <= epsilon) AndAlso (Abs(y) <= epsilon) Then
                Return ModeFlags.[End]
            End If

            Dim x1 As Double = [End].X - Start.X
            Dim y1 As Double = [End].Y - Start.Y
            Dim p As Double = (x1 * y0 - x0 * y1)
            ' p equals the segment length times the perpendicular distance, and |x1|+|y1| is at
            ' least the length. Scaling epsilon this way therefore keeps the side band at least
            ' epsilon wide, whatever the segment's size.
            Dim e As Double = epsilon * (Abs(x1) + Abs(y1))
            If p > e Then
                Return ModeFlags.Left
            End If

            If p < -e Then
                Return ModeFlags.Right
            End If

            If ((x0 * x <= 0) OrElse (Abs(x0) <= epsilon) OrElse _
             (Abs(x) <= epsilon)) AndAlso ((y0 * y <= 0) OrElse (Abs(y0) _
             <= epsilon) OrElse (Abs(y) <= epsilon)) Then
                Return ModeFlags.Between
            End If

            If ((x1 * x0 < 0) OrElse (y1 * y0 < 0)) Then
                Return ModeFlags.Below
            End If

            Return ModeFlags.Over
        End Function

        ''' <summary>
        ''' Skips the cross product, so it never returns Left or Right. Any point inside the
        ''' segment's bounding box yields Between, even when it lies off the line, so only position
        ''' along the direction is classified.
        ''' </summary>
        Public Function LocateFast(ByVal pt As PointD) As ModeFlags
            Dim x0 As Double = pt.X - Start.X
            Dim y0 As Double = pt.Y - Start.Y
            If (x0 = 0) AndAlso (y0 = 0) Then
                Return ModeFlags.Start
            End If

            Dim x As Double = pt.X - [End].X
            Dim y As Double = pt.Y - [End].Y
            If (x = 0) AndAlso (y = 0) Then
                Return ModeFlags.[End]
            End If

            If ((x0 * x <= 0) AndAlso (y0 * y <= 0)) Then
                Return ModeFlags.Between
            End If

            Dim x1 As Double = [End].X - Start.X
            Dim y1 As Double = [End].Y - Start.Y
            If ((x1 * x0 < 0) OrElse (y1 * y0 < 0)) Then
                Return ModeFlags.Below
            End If

            Return ModeFlags.Over
        End Function

        ''' <summary>
        ''' Uses the same epsilon rules as Locate with a tolerance, and likewise has no side test.
        ''' </summary>
        Public Function LocateFast(ByVal pt As PointD, ByVal epsilon As Double) As ModeFlags
            Dim x0 As Double = pt.X - Start.X
            Dim y0 As Double = pt.Y - Start.Y
            If (Abs(x0) <= epsilon) AndAlso (Abs(y0) <= epsilon) Then
                Return ModeFlags.Start
            End If

            Dim x As Double = pt.X - [End].X
            Dim y As Double = pt.Y - [End].Y
            If (Abs(x) <= epsilon) AndAlso (Abs(y) <= epsilon) Then
                Return ModeFlags.[End]
            End If

            If ((x0 * x <= 0) OrElse (Abs(x0) <= epsilon) OrElse _
             (Abs(x) <= epsilon)) AndAlso ((y0 * y <= 0) OrElse (Abs(y0) _
             <= epsilon) OrElse (Abs(y) <= epsilon)) Then
                Return ModeFlags.Between
            End If

            Dim x1 As Double = [End].X - Start.X
            Dim y1 As Double = [End].Y - Start.Y
            If ((x1 * x0 < 0) OrElse (y1 * y0 < 0)) Then
                Return ModeFlags.Below
            End If

            Return ModeFlags.Over
        End Function

        Public Function Reverse() As LineD
            Return New LineD([End], Start)
        End Function

        ''' <summary>
        ''' InvariantCulture keeps the decimal separator fixed whatever the thread culture is. The
        ''' doubled braces print literal braces.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{{Start={0} {1} End={2} {3}}}",
                                 Start.X, Start.Y, [End].X, [End].Y)
        End Function

        ''' <summary>
        ''' Direction matters here: A-B is not equal to B-A. How exact the match is depends on
        ''' PointD.AreEqual.
        ''' </summary>
        Public Shared Operator =(ByVal left As LineD, ByVal right As LineD) As Boolean
            Return left.HasSameEndpoints(right)
        End Operator

        Public Shared Operator <>(ByVal left As LineD, ByVal right As LineD) As Boolean
            Return Not left.HasSameEndpoints(right)
        End Operator

        ''' <summary>
        ''' The type test runs before DirectCast, so a mismatched or Nothing argument returns False
        ''' instead of throwing.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If ((obj Is Nothing) OrElse (Not (TypeOf obj Is LineD))) Then
                Return False
            End If

            Return HasSameEndpoints(DirectCast(obj, LineD))
        End Function

        Public Function HasSameEndpoints(ByVal ln As LineD) As Boolean
            Return ((PointD.AreEqual(Start, ln.Start) AndAlso PointD.AreEqual([End], ln.[End])))
        End Function

        Public Shared Function AreEqual(ByVal left As LineD, ByVal right As LineD) As Boolean
            Return left.HasSameEndpoints(right)
        End Function

        ''' <summary>
        ''' Each endpoint is compared against its counterpart only, through PointD.IsEqualWithin, so
        ''' reversed segments do not match.
        ''' </summary>
        Public Shared Function AreEqualWithin(ByVal left As LineD, ByVal right As LineD, ByVal epsilon As Double) As Boolean
            Return ((PointD.IsEqualWithin(left.Start, right.Start, epsilon) AndAlso PointD.IsEqualWithin(left.[End], right.[End], _
             epsilon)))
        End Function
    End Structure
End Namespace
