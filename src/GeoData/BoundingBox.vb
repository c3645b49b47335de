Namespace GeoData
Partial Friend Class BoundingBox
    ''' <summary>
    ''' The overlap of the two boxes, or Nothing when they do not overlap.
    ''' </summary>
    Friend Function Intersect(ByVal other As BoundingBox) As BoundingBox
        If other Is Nothing Then Return Nothing
        Dim x0 As Double = Math.Max(_minX, other.MinX)
        Dim x1 As Double = Math.Min(_maxX, other.MaxX)
        Dim y0 As Double = Math.Max(_minY, other.MinY)
        Dim y1 As Double = Math.Min(_maxY, other.MaxY)
        If x0 >= x1 OrElse y0 >= y1 Then Return Nothing
        Return New BoundingBox(x0, x1, y0, y1)
    End Function

    ''' <summary>
    ''' The box that holds this box's four corners and edge midpoints after the transformation.
    ''' </summary>
    Friend Function Transform(ByVal ct As OSGeo.OSR.CoordinateTransformation) As BoundingBox
        Dim xs As Double() = {_minX, _maxX, _minX, _maxX, (_minX + _maxX) / 2, (_minX + _maxX) / 2, _minX, _maxX}
        Dim ys As Double() = {_minY, _minY, _maxY, _maxY, _minY, _maxY, (_minY + _maxY) / 2, (_minY + _maxY) / 2}
        Dim zs(xs.Length - 1) As Double
        ct.TransformPoints(xs.Length, xs, ys, zs)
        Return New BoundingBox(xs.Min(), xs.Max(), ys.Min(), ys.Max())
    End Function

    Friend Function Reproject(ByVal ct As OSGeo.OSR.CoordinateTransformation) As BoundingBox
        Return Transform(ct)
    End Function

    Friend Function ProjectExtent(ByVal ct As OSGeo.OSR.CoordinateTransformation) As BoundingBox
        Return Transform(ct)
    End Function
End Class
End Namespace
