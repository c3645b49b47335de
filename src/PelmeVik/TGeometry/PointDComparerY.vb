' Orders PointD values by Y and then by X, either exactly or with coordinates within Epsilon
' treated as equal, and finds the point nearest to a given one in a list sorted by Y. Epsilon is
' the only instance state: CompareWithEpsilon, Compare2, both Compare implementations and the
' search slack in FindIndex all read it. The shared CompareYThenX needs no instance;
' LineIntersection uses it to decide which end of a segment is lower.
Imports GeoData

Namespace PelmeVik.TGeometry
<Serializable()>
Friend Class PointDComparerY
    Implements IPointComparer, IComparer(Of PointD)

    Private _epsilon As Double

    Public Property Epsilon() As Double Implements IPointComparer.Epsilon
        <DebuggerStepThrough()>
        Get
            Return _epsilon
        End Get
        <DebuggerStepThrough()>
        Set(value As Double)
            ' A negative value triggers the message but is still stored. CompareValues then never
            ' reports equality, because an absolute difference cannot be negative.
            If value < 0 Then
                Win32Helper.ShowMessage("", "", False)
            End If
            _epsilon = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the same ordering as CompareByYThenX with the instance Epsilon. Unlike
    ''' CompareWithEpsilon, it does not switch to the exact comparison at Epsilon 0; the two differ
    ''' only for NaN coordinates.
    ''' </summary>
    Public Function Compare2(x As PointD, y As PointD) As Integer Implements IPointComparer.Compare2
        Dim result As Integer = DoubleComparer.CompareValues(x.Y, y.Y, _epsilon)
        If result <> 0 Then
            Return result
        End If
        Return DoubleComparer.CompareValues(x.X, y.X, _epsilon)
    End Function

    Public Shared Function CompareByYThenX(x As PointD, y As PointD, tolerance As Double) As Integer
        Dim result As Integer = DoubleComparer.CompareValues(x.Y, y.Y, tolerance)
        If result <> 0 Then
            Return result
        End If
        Return DoubleComparer.CompareValues(x.X, y.X, tolerance)
    End Function

    Public Shared Function CompareYThenX(x As PointD, y As PointD) As Integer
        If x.Y < y.Y Then
            Return -1
        End If
        If x.Y > y.Y Then
            Return 1
        End If

        If x.X < y.X Then
            Return -1
        End If
        If x.X > y.X Then
            Return 1
        End If

        Return 0
    End Function


    ''' <summary>
    ''' Expects the list sorted by ascending Y. Returns the index of the point nearest to p by
    ''' Euclidean distance, and an exact match returns at once. A single-element list returns 0
    ''' without comparing; an empty list or none returns -1 after a message.
    ''' </summary>
    Public Function FindIndex(list As IList(Of PointD), p As PointD) As Integer Implements IPointComparer.FindIndex
        If list Is Nothing OrElse list.Count = 0 Then
            Win32Helper.ShowMessage("Empty fail.", "", False)
            Return -1
        End If

        Dim lastIndex As Integer = list.Count - 1
        If lastIndex = 0 Then
            Return 0
        End If

        Dim y1 As Double = list(0).Y
        Dim y2 As Double = list(lastIndex).Y

        Debug.Assert(y2 >= y1)

        ' find aproximatelly point index
        Dim startIndex As Integer
        If p.Y <= y1 Then
            startIndex = 0
        ElseIf p.Y >= y2 Then
            startIndex = lastIndex
        Else
            Debug.Assert(y1 < y2)
            ' Interpolates where p.Y falls between the first and last Y to get a starting guess.
            ' For example, 10 points with Y from 0 to 90 and p.Y = 45 give Truncate(10 * 45 / 90)
            ' = 5. Since p.Y < y2 on this branch, the ratio stays below 1 and the index stays
            ' under Count.
            startIndex = CInt(Math.Truncate(list.Count * (p.Y - y1) / (y2 - y1)))
            Debug.Assert(startIndex >= 0 AndAlso startIndex < list.Count)
        End If

        Dim dp As PointD = list(startIndex) - p
        Dim nearestLengthSquared As Double = dp.LengthSquared

        If nearestLengthSquared = 0 Then
            Return startIndex
        End If

        Dim nearestIndex As Integer = startIndex
        ' Allows twice Epsilon as Y slack, so neighbours whose Y lies within the tolerance of p
        ' are not ruled out early. With Epsilon 0, the stop test uses the plain Y gap.
        Dim deltaY As Double = 2 * _epsilon
        Dim nextUp As Boolean = True
        Dim nextDown As Boolean = True
        Dim counter As Integer = 1

        ' Walks outward from the start index one step per side in each round, upward first.
        ' Because the list is sorted by Y, each side stops at the list end or once its Y gap alone
        ' rules out a closer point.
        While nextUp OrElse nextDown
            If nextUp Then
                Dim i As Integer = startIndex + counter
                If i >= list.Count Then
                    nextUp = False
                Else
                    dp = list(i) - p

                    ' A Y gap under the slack counts as 0.
                    Dim dy As Double = Math.Max(0, Math.Abs(dp.Y) - deltaY)
                    ' With Epsilon 0.5 (deltaY 1), a neighbour 4 away in Y gives dy = 3 and a test
                    ' value of 9 - 1 = 8, so this side stops once the best squared distance is
                    ' below 8.
                    If dy * dy - deltaY > nearestLengthSquared Then
                        nextUp = False
                    Else
                        Dim lengthSquared As Double = dp.LengthSquared

                        ' The test is strictly greater, so on a tie the index found first is kept,
                        ' which favours the upward side at equal step counts.
                        If nearestLengthSquared > lengthSquared Then
                            If lengthSquared = 0 Then
                                Return i
                            End If

                            nearestLengthSquared = lengthSquared
                            nearestIndex = i
                        End If
                    End If
                End If
            End If

            If nextDown Then
                Dim i As Integer = startIndex - counter
                If i < 0 Then
                    nextDown = False
                Else
                    dp = list(i) - p

                    Dim dy As Double = Math.Max(0, Math.Abs(dp.Y) - deltaY)
                    If dy * dy - deltaY > nearestLengthSquared Then
                        nextDown = False
                    Else
                        Dim lengthSquared As Double = dp.LengthSquared

                        If nearestLengthSquared > lengthSquared Then
                            If lengthSquared = 0 Then
                                Return i
                            End If

                            nearestLengthSquared = lengthSquared
                            nearestIndex = i
                        End If
                    End If
                End If
            End If

            counter += 1
        End While

        Return nearestIndex
    End Function

    Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
        ' Nothing sorts before every point, and two Nothing values are equal.
        If a Is Nothing AndAlso b Is Nothing Then
            Return 0
        End If
        If a Is Nothing Then
            If Not (TypeOf b Is PointD) Then
                Win32Helper.ShowMessage("", "", False)
            End If
            Return -1
        End If
        If Not (TypeOf a Is PointD) Then
            Win32Helper.ShowMessage("", "", False)
        End If

        If b Is Nothing Then
            Return 1
        End If
        ' A non-PointD argument still reaches DirectCast after the message, and DirectCast then
        ' throws InvalidCastException.
        If Not (TypeOf b Is PointD) Then
            Win32Helper.ShowMessage("", "", False)
        End If

        Return CompareWithEpsilon(DirectCast(a, PointD), DirectCast(b, PointD))
    End Function


    Public Function CompareWithEpsilon(x As PointD, y As PointD) As Integer
        Return If(_epsilon = 0, CompareYThenX(x, y), CompareByYThenX(x, y, _epsilon))
    End Function

    ''' <summary>
    ''' Because this method is private, it is reached only through IComparer(Of PointD), for
    ''' instance by List.Sort when given this comparer; it shares the epsilon ordering of the
    ''' untyped Compare.
    ''' </summary>
    Private Function ComparePoints(x As PointD, y As PointD) As Integer Implements IComparer(Of PointD).Compare
        Return CompareWithEpsilon(x, y)
    End Function

End Class
End Namespace
