' Combines generic and non-generic point comparison with a tolerance, a second comparison method
' and a lookup of a point's index in a list; what each member means is left to implementers.
Namespace GeoData
    Friend Interface IPointComparer
        Inherits System.Collections.Generic.IComparer(Of PelmeVik.TGeometry.PointD)
        Inherits System.Collections.IComparer
        Property Epsilon As Double
        Function Compare2(pointA As PelmeVik.TGeometry.PointD, pointB As PelmeVik.TGeometry.PointD) As Integer
        Function FindIndex(points As IList(Of PelmeVik.TGeometry.PointD), point As PelmeVik.TGeometry.PointD) As Integer
    End Interface
End Namespace
