Namespace GeoData
    ''' <summary>
    ''' Visibility of a surface's cells from observer points.
    ''' </summary>
    Friend Module ViewshedRunner
        Private Const EarthRadius As Double = 6371000.0

        ''' <summary>
        ''' A new raster at sOut holding, for each cell, the number of observers that see it (no-data
        ''' where the surface has none). An observer stands on the cell under its point, its eye
        ''' raised by the value of the field named at the layer's opening (0 without one); each target
        ''' is raised by dOffB. A target is seen when no cell on the line between them (stepped cell by
        ''' cell) rises above the line of sight; cells farther than dCutOff are not seen (no limit
        ''' when 0). With bCurv, heights drop by (1 - dRefraction) d² / (2 R), d the distance from
        ''' the observer, R the earth's radius times dRadio. Observers off the surface are skipped.
        ''' </summary>
        Friend Function Viewshed(ByVal observers As OgrLayerInfo, ByVal raster As RasterFile, ByVal sOut As String,
                                 ByVal dOffB As Double, ByVal bCurv As Boolean, ByVal dRefraction As Double,
                                 ByVal dRadio As Double, ByVal dCutOff As Double) As RasterFile
            Dim w As Integer = raster.Width
            Dim h As Integer = raster.Height
            Dim gt As Double() = raster.GeoTransform
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim outNd As Double = RasterOperations.TerrainNoData(raster)
            Dim sField As String = observers.FieldName
            Dim seen(values.Length - 1) As Double
            Dim drop = Function(d As Double) As Double
                           If Not bCurv Then Return 0
                           Return (1 - dRefraction) * d * d / (2 * EarthRadius * dRadio)
                       End Function
            observers.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = observers.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim g As OSGeo.OGR.Geometry = f.GetGeometryRef()
                Dim c0 As Integer = -1
                Dim r0 As Integer = -1
                If g IsNot Nothing Then
                    c0 = CInt(Math.Floor((g.GetX(0) - gt(0)) / gt(1)))
                    r0 = CInt(Math.Floor((g.GetY(0) - gt(3)) / gt(5)))
                End If
                If c0 >= 0 AndAlso r0 >= 0 AndAlso c0 < w AndAlso r0 < h AndAlso Not (nd.HasValue AndAlso values(r0 * w + c0) = nd.Value) Then
                    Dim z0 As Double = values(r0 * w + c0) + If(sField = "", 0, f.GetFieldAsDouble(sField))
                    For r As Integer = 0 To h - 1
                        For c As Integer = 0 To w - 1
                            If nd.HasValue AndAlso values(r * w + c) = nd.Value Then Continue For
                            Dim dc As Integer = c - c0
                            Dim dr As Integer = r - r0
                            Dim dist As Double = Math.Sqrt((dc * gt(1)) ^ 2 + (dr * gt(5)) ^ 2)
                            If dCutOff > 0 AndAlso dist > dCutOff Then Continue For
                            Dim bSeen As Boolean = True
                            If dist > 0 Then
                                Dim dSight As Double = (values(r * w + c) + dOffB - drop(dist) - z0) / dist
                                Dim n As Integer = Math.Max(Math.Abs(dc), Math.Abs(dr))
                                For k As Integer = 1 To n - 1
                                    Dim t As Double = k / n
                                    Dim v As Double = values(CInt(Math.Round(r0 + t * dr)) * w + CInt(Math.Round(c0 + t * dc)))
                                    If nd.HasValue AndAlso v = nd.Value Then Continue For
                                    If (v - drop(t * dist) - z0) / (t * dist) > dSight Then
                                        bSeen = False
                                        Exit For
                                    End If
                                Next
                            End If
                            If bSeen Then seen(r * w + c) += 1
                        Next
                    Next
                End If
                f.Dispose()
                f = observers.Layer.GetNextFeature()
            End While
            For i As Integer = 0 To values.Length - 1
                If nd.HasValue AndAlso values(i) = nd.Value Then seen(i) = outNd
            Next
            Return RasterFile.CreateLike(sOut, raster, seen, outNd)
        End Function
    End Module
End Namespace
