Imports System.Globalization

Namespace PelmeVik.TGeometry
<Serializable()>
Friend Structure PointD


#Region "Data members"

    ''' <summary>
    ''' Z, M and P are set only by the five-argument constructor. Add, Subtract, Clamp, FromPolar
    ''' and Normalize return points with them at 0, and equality ignores them.
    ''' </summary>
    Public ReadOnly X As Double
    Public ReadOnly Y As Double
    Public ReadOnly Z As Double
    Public ReadOnly M As Double
    Public ReadOnly P As Double

    ''' <summary>
    ''' All fields are zero. It equals any point at (0,0) whatever its Z, M and P.
    ''' </summary>
    Public Shared ReadOnly Empty As New PointD()

#End Region


#Region "Construction"

    Public Sub New(xValue As Double, yValue As Double)
        Me.X = xValue
        Me.Y = yValue
    End Sub

    Public Sub New(xValue As Double, yValue As Double, zValue As Double, mValue As Double,
                   pValue As Double)
        Me.X = xValue
        Me.Y = yValue
        Me.Z = zValue
        Me.M = mValue
        Me.P = pValue
    End Sub


#End Region


#Region "Properties"

    ''' <summary>
    ''' Radians from the positive X axis, in the range -π to π; the origin gives 0.
    ''' </summary>
    Public ReadOnly Property Angle() As Double
        Get
            Return System.Math.Atan2(Y, X)
        End Get
    End Property


    Public ReadOnly Property Length() As Double
        Get
            Return System.Math.Sqrt(X * X + Y * Y)
        End Get
    End Property


    Public ReadOnly Property LengthSquared() As Double
        Get
            Return X * X + Y * Y
        End Get
    End Property

#End Region


#Region "Methods"

    Public Function Add(offset As PointD) As PointD
        Return New PointD(X + offset.X, Y + offset.Y)
    End Function

    ''' <summary>
    ''' Signed angle in radians from this vector to other, positive counterclockwise with Y up.
    ''' Example: (1,0) to (0,1) gives π/2.
    ''' </summary>
    Public Function AngleTo(other As PointD) As Double
        ' Scalar/Dot product = |u|*|v|*Cos(t)
        ' Vector/Cross product = |u|*|v|*Sin(t)
        ' Where t is the angle between u and v
        Dim crossProduct As Double = X * other.Y - Y * other.X
        Dim dotProduct As Double = X * other.X + Y * other.Y
        Return System.Math.Atan2(crossProduct, dotProduct)
    End Function

    ''' <summary>
    ''' This point is the vertex. The result is the signed angle from the ray toward center to the
    ''' ray toward target.
    ''' </summary>
    Public Function AngleBetween(center As PointD, target As PointD) As Double
        ' Scalar/Dot product = |u|*|v|*Cos(t)
        ' Vector/Cross product = |u|*|v|*Sin(t)
        ' Where t is the angle between u and v
        Dim x1 As Double = center.X - X
        Dim y1 As Double = center.Y - Y

        Dim x2 As Double = target.X - X
        Dim y2 As Double = target.Y - Y

        Dim crossProduct As Double = x1 * y2 - y1 * x2
        Dim dotProduct As Double = x1 * x2 + y1 * y2
        Return System.Math.Atan2(crossProduct, dotProduct)
    End Function


    Public Function Cross(other As PointD) As Double
        Return Me.X * other.Y - Me.Y * other.X
    End Function

    ''' <summary>
    ''' Cross product of (center - this) and (target - this). It is positive when target lies
    ''' counterclockwise of center as seen from this, and zero when the three points are collinear.
    ''' </summary>
    Public Function CrossAt(center As PointD, target As PointD) As Double
        Return (center.X - Me.X) * (target.Y - Me.Y) - (center.Y - Me.Y) * (target.X - Me.X)
    End Function

    ''' <summary>
    ''' Returns the point on the straight line through this and the given point that lies the
    ''' given distance from this point, towards the given point (away from it when negative).
    ''' </summary>
    Public Function MoveToward(target As PointD, distance As Double) As PointD
        Dim newPoint As PointD
        ' Branches that return Me keep Z, M and P; the others drop them.
        If distance = 0 Then
            newPoint = Me
        Else

            ' A negative distance moves away from target. When target equals this point there is
            ' no direction, and the point is returned unchanged.
            Dim dX As Double = target.X - Me.X
            Dim dY As Double = target.Y - Me.Y

            ' Axis-aligned directions skip the square root, so the result stays exact.
            If dX = 0 Then
                If dY > 0 Then
                    newPoint = New PointD(Me.X, Me.Y + distance)
                ElseIf dY < 0 Then
                    newPoint = New PointD(Me.X, Me.Y - distance)
                Else
                    newPoint = Me
                End If
            Else

                If dY = 0 Then
                    If dX > 0 Then
                        newPoint = New PointD(Me.X + distance, Me.Y)
                    Else
                        newPoint = New PointD(Me.X - distance, Me.Y)
                    End If
                Else
                    ' Example: from (0,0) toward (3,4) with distance 10, segmentLength is 5 and
                    ' the result is (6,8).
                    Dim segmentLength As Double = System.Math.Sqrt(dX * dX + dY * dY)
                    newPoint = New PointD(Me.X + distance * dX / segmentLength,
                        Me.Y + distance * dY / segmentLength)
                End If
            End If
        End If
        Return newPoint
    End Function


    Public Function Dot(other As PointD) As Double
        Return Me.X * other.X + Me.Y * other.Y
    End Function

    ''' <summary>
    ''' Built from the angle, so the length is 1 up to rounding. The zero vector gives (1,0) because
    ''' Atan2(0,0) is 0. Example: (3,4) gives about (0.6, 0.8).
    ''' </summary>
    Public Function Normalize() As PointD
        Dim a As Double = System.Math.Atan2(Y, X)

        Return New PointD(System.Math.Cos(a), System.Math.Sin(a))
    End Function

    ''' <summary>
    ''' Returns the nearest point inside the given rectangle.
    ''' </summary>
    Public Function Clamp(minx As Double, miny As Double, maxx As Double, maxy As Double) As PointD
        Dim cx As Double = Me.X
        Dim cy As Double = Me.Y

        ' Expects minx <= maxx and miny <= maxy. Each axis is limited on its own.
        If cx < minx Then
            cx = minx
        ElseIf cx > maxx Then
            cx = maxx
        End If

        If cy < miny Then
            cy = miny
        ElseIf cy > maxy Then
            cy = maxy
        End If

        Return New PointD(cx, cy)
    End Function


    Public Shared Function FromPolar(length As Double, angle As Double) As PointD
        Return New PointD(length * System.Math.Cos(angle), length * System.Math.Sin(angle))
    End Function

    Public Function IsCollinear(a As PointD, b As PointD) As Boolean
        ' Exact comparison. IsCollinearWithin bounds the cross product, which is twice the
        ' triangle area, not a distance.
        Return CrossAt(a, b) = 0
    End Function

    Public Function IsCollinearWithin(a As PointD, b As PointD, tolerance As Double) As Boolean
        Return Math.Abs(CrossAt(a, b)) <= tolerance
    End Function

    Public Function Subtract(other As PointD) As PointD
        Return New PointD(Me.X - other.X, Me.Y - other.Y)
    End Function


    Public Overrides Function ToString() As String
        Return String.Format(CultureInfo.InvariantCulture, "X = {0}, Y = {1}", X, Y)
    End Function


#Region ".NET implementations"
    ''' <summary>
    ''' Determines if left object is equal to right object.
    ''' </summary>
    ''' <param name="left">Left object.</param>
    ''' <param name="right">Right object.</param>
    ''' <returns>True if left and right are equal and false if not.</returns>
    Public Shared Operator =(left As PointD, right As PointD) As Boolean
        Return left.IsEqualTo(right)
    End Operator

    ''' <summary>
    ''' Determines if left object is not equal to right object.
    ''' </summary>
    ''' <param name="left">Left object.</param>
    ''' <param name="right">Right object.</param>
    ''' <returns>True if left and right are not equal and false if they are equal.</returns>
    Public Shared Operator <>(left As PointD, right As PointD) As Boolean
        Return Not left.IsEqualTo(right)
    End Operator

    ''' <summary>
    ''' Determines if obj is equal to this object.
    ''' </summary>
    ''' <param name="obj">Object that will be compared with this.</param>
    ''' <returns>True if is equal and false if not.</returns>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not (TypeOf obj Is PointD) Then
            Return False
        End If
        Return IsEqualTo(DirectCast(obj, PointD))
    End Function

    ''' <summary>
    ''' Determines if point is equal to this point.
    ''' </summary>
    ''' <param name="other">Other point.</param>
    ''' <returns>True if is equal and false if not.</returns>
    Public Function IsEqualTo(other As PointD) As Boolean
        ' Exact comparison of X and Y. NaN never matches, not even itself.
        Return X = other.X AndAlso Y = other.Y
    End Function

    ''' <summary>
    ''' Determines if the two points are equal.
    ''' </summary>
    ''' <param name="first">Point that will be compared with other.</param>
    ''' <returns>True if is equal and false if not.</returns>
    Public Shared Function IsEqualTo(first As PointD, other As PointD) As Boolean
        Return first.IsEqualTo(other)
    End Function

    Public Shared Function AreEqual(first As PointD, other As PointD) As Boolean
        Return IsEqualTo(first, other)
    End Function

    Public Shared Function IsEqualWithin(first As PointD, other As PointD, tolerance As Double) As Boolean
        ' A per-axis test, so it accepts a square box rather than a circle. (0,0) and (1e-10,
        ' 1e-10) match at tolerance 1e-10 though they are about 1.41e-10 apart. Bounds are
        ' inclusive.
        Return (Math.Abs(first.X - other.X) <= tolerance) AndAlso (Math.Abs(first.Y - other.Y) <= tolerance)
    End Function


#End Region


#End Region


#Region "Operator overloading"

    Public Shared Operator +(a As PointD, b As PointD) As PointD
        Return a.Add(b)
    End Operator


    ''' <summary>
    ''' Calculates dot product.
    ''' </summary>
    Public Shared Operator *(a As PointD, b As PointD) As Double
        ' The result is a scalar, not a component-wise product.
        Return a.Dot(b)
    End Operator


    Public Shared Operator -(a As PointD, b As PointD) As PointD
        Return a.Subtract(b)
    End Operator

#End Region

End Structure
End Namespace
