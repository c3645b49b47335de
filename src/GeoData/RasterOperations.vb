Namespace GeoData
    ''' <summary>
    ''' Raster jobs: creation, clipping, editing, terrain, statistics and conversion, on GDAL rasters.
    ''' </summary>
    Friend Module RasterOperations
#Region "Constant, random and plane rasters, clipping"
#End Region

#Region "Erasing, smoothing, inverting, cleaning, type change, projection, resampling"
#End Region

#Region "Reclassification, cell values, polygons, slope, aspect, hillshade"
#End Region

#Region "Volume, cut and fill, plan curvature"
#End Region

#Region "Profile and general curvature"
        ''' <summary>
        ''' Profile or general curvature (sKind "Profile" or "General", in any case; Nothing for any
        ''' other) of an elevation raster, from the 3 x 3 window of each cell (Zevenbergen and
        ''' Thorne, z1 top left to z9 bottom right, L the cell size): D = ((z4 + z6) / 2 - z5) / L^2,
        ''' E = ((z2 + z8) / 2 - z5) / L^2, F = (z3 + z7 - z1 - z9) / (4 L^2), G = (z6 - z4) / (2 L),
        ''' H = (z2 - z8) / (2 L). General: -2 (D + E) * 100. Profile, in the direction of maximum
        ''' slope: -2 (D G^2 + E H^2 + F G H) / (G^2 + H^2) * 100, 0 where flat. Both are positive
        ''' where the surface is convex upward. Cells at the edge of the grid or of the data get no
        ''' data (-9999).
        ''' </summary>
        Friend Function Curvature(ByVal raster As RasterFile, ByVal sOutPath As String, ByVal sKind As String) As RasterFile
            Dim bProfile As Boolean = String.Equals(sKind, "Profile", StringComparison.OrdinalIgnoreCase)
            If Not bProfile AndAlso Not String.Equals(sKind, "General", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim w As Integer = raster.Width
            Dim h As Integer = raster.Height
            Dim L As Double = raster.GeoTransform(1)
            Dim z As Double() = GridConstants.ReadGrid(raster)
            Dim values(z.Length - 1) As Double
            For i As Integer = 0 To z.Length - 1
                values(i) = Double.NaN
                Dim r As Integer = i \ w
                Dim c As Integer = i Mod w
                If r = 0 OrElse c = 0 OrElse r = h - 1 OrElse c = w - 1 Then Continue For
                Dim zz(8) As Double
                Dim bGap As Boolean = False
                For j As Integer = 0 To 8
                    zz(j) = z((r + j \ 3 - 1) * w + c + j Mod 3 - 1)
                    If Double.IsNaN(zz(j)) Then bGap = True
                Next
                If bGap Then Continue For
                Dim D As Double = ((zz(3) + zz(5)) / 2 - zz(4)) / (L * L)
                Dim E As Double = ((zz(1) + zz(7)) / 2 - zz(4)) / (L * L)
                Dim F As Double = (zz(2) + zz(6) - zz(0) - zz(8)) / (4 * L * L)
                Dim G As Double = (zz(5) - zz(3)) / (2 * L)
                Dim H2 As Double = (zz(1) - zz(7)) / (2 * L)
                If Not bProfile Then
                    values(i) = -2 * (D + E) * 100
                ElseIf G * G + H2 * H2 = 0 Then
                    values(i) = 0
                Else
                    values(i) = -2 * (D * G * G + E * H2 * H2 + F * G * H2) / (G * G + H2 * H2) * 100
                End If
            Next
            Return GridConstants.WriteGrid(sOutPath, w, h, raster.GeoTransform, raster.Dataset.GetProjectionRef(), values)
        End Function
#End Region

#Region "Focal and point statistics"
        ''' <summary>
        ''' The values with data in the window of iSize cells across (iSize \ 2 each way) around
        ''' cell (c, r): a square, or a circle when sShape is "Circle".
        ''' </summary>
        Private Function WindowValues(ByVal values As Double(), ByVal nd As Double?, ByVal w As Integer, ByVal h As Integer,
                                      ByVal c As Integer, ByVal r As Integer, ByVal sShape As String, ByVal iSize As Integer) As List(Of Double)
            Dim half As Integer = iSize \ 2
            Dim circle As Boolean = String.Equals(sShape, "Circle", StringComparison.OrdinalIgnoreCase)
            Dim found As New List(Of Double)
            For dr As Integer = -half To half
                For dc As Integer = -half To half
                    If circle AndAlso dc * dc + dr * dr > half * half Then Continue For
                    If c + dc < 0 OrElse c + dc >= w OrElse r + dr < 0 OrElse r + dr >= h Then Continue For
                    Dim v As Double = values((r + dr) * w + c + dc)
                    If Not Double.IsNaN(v) AndAlso Not (nd.HasValue AndAlso v = nd.Value) Then found.Add(v)
                Next
            Next
            Return found
        End Function

        ''' <summary>
        ''' The statistic named (Mean, Minimum, Maximum, Sum, Range or Std, the population standard
        ''' deviation) of values, at least one; NaN for another name.
        ''' </summary>
        Private Function Statistic(ByVal values As List(Of Double), ByVal sStat As String) As Double
            Select Case sStat.ToLowerInvariant()
                Case "mean" : Return values.Average()
                Case "minimum" : Return values.Min()
                Case "maximum" : Return values.Max()
                Case "sum" : Return values.Sum()
                Case "range" : Return values.Max() - values.Min()
                Case "std"
                    Dim m As Double = values.Average()
                    Return Math.Sqrt(values.Sum(Function(v) (v - m) * (v - m)) / values.Count)
                Case Else : Return Double.NaN
            End Select
        End Function

        ''' <summary>
        ''' Each cell with data takes the statistic sStatsType (see Statistic) of the cells with data
        ''' in its window of sNeighborhoodType (Square, or Circle) and iSize cells across; cells
        ''' without data stay -9999. Float32. Nothing for an unknown statistic or iSize below 1.
        ''' </summary>
        Friend Function FocalStatistics(ByVal inRaster As RasterFile, ByVal sRasterOut As String, ByVal sStatsType As String,
                                        ByVal sNeighborhoodType As String, ByVal iSize As Integer) As RasterFile
            If iSize < 1 OrElse Double.IsNaN(Statistic(New List(Of Double) From {0}, sStatsType)) Then Return Nothing
            Dim w As Integer = inRaster.Width, h As Integer = inRaster.Height
            Dim values As Double() = inRaster.ReadValues(1)
            Dim nd As Double? = inRaster.NoData(1)
            Dim out(values.Length - 1) As Double
            For i As Integer = 0 To values.Length - 1
                out(i) = -9999
                If Double.IsNaN(values(i)) OrElse (nd.HasValue AndAlso values(i) = nd.Value) Then Continue For
                out(i) = Statistic(WindowValues(values, nd, w, h, i Mod w, i \ w, sNeighborhoodType, iSize), sStatsType)
            Next
            Return RasterFile.CreateLike(sRasterOut, inRaster, out, -9999)
        End Function

        ''' <summary>
        ''' A copy of the point layer at sLayerOut (its fields and points) with the fields sPrefix +
        ''' COUNT, MIN, MAX, MEAN and STD: the cells with data in the window of sKernelType (Square, or
        ''' Circle) and iSize cells across around the cell under each point. The statistics stay
        ''' unset where the count is 0. Left open; Nothing when it cannot be made.
        ''' </summary>
        Friend Function PointStatistics(ByVal layerIn As OgrLayerInfo, ByVal raster As RasterFile, ByVal sLayerOut As String,
                                        ByVal sKernelType As String, ByVal iSize As Integer, ByVal sPrefix As String) As OgrLayerInfo
            Dim w As Integer = raster.Width, h As Integer = raster.Height
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim gt As Double() = raster.GeoTransform
            Dim ct As OSGeo.OSR.CoordinateTransformation = Nothing
            CoordinateMatcher.IsSameReference(layerIn.Layer.GetSpatialRef(), raster.SpatialReference, ct)
            Dim info As New OgrLayerInfo()
            If Not info.CreateLayer(sLayerOut, layerIn.Layer.GetSpatialRef(), layerIn.Layer.GetGeomType(), 0) Then Return Nothing
            Dim defnIn As OSGeo.OGR.FeatureDefn = layerIn.Layer.GetLayerDefn()
            For k As Integer = 0 To defnIn.GetFieldCount() - 1
                info.Layer.CreateField(defnIn.GetFieldDefn(k), 1)
            Next
            Dim names As String() = {"COUNT", "MIN", "MAX", "MEAN", "STD"}
            For Each name As String In names
                info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sPrefix + name, If(name = "COUNT", OSGeo.OGR.FieldType.OFTInteger, OSGeo.OGR.FieldType.OFTReal)), 1)
            Next
            layerIn.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layerIn.Layer.GetNextFeature()
            While f IsNot Nothing
                Dim o As New OSGeo.OGR.Feature(info.Layer.GetLayerDefn())
                o.SetGeometry(f.GetGeometryRef())
                For k As Integer = 0 To defnIn.GetFieldCount() - 1
                    If f.IsFieldSet(k) Then o.SetField(k, f.GetFieldAsString(k))
                Next
                Dim p As OSGeo.OGR.Geometry = f.GetGeometryRef().Clone()
                If ct IsNot Nothing Then p.Transform(ct)
                Dim c As Integer = CInt(Math.Floor((p.GetX(0) - gt(0)) / gt(1))), r As Integer = CInt(Math.Floor((p.GetY(0) - gt(3)) / gt(5)))
                Dim found As New List(Of Double)
                If c >= 0 AndAlso c < w AndAlso r >= 0 AndAlso r < h Then found = WindowValues(values, nd, w, h, c, r, sKernelType, iSize)
                o.SetField(sPrefix + "COUNT", found.Count)
                If found.Count > 0 Then
                    o.SetField(sPrefix + "MIN", Statistic(found, "Minimum"))
                    o.SetField(sPrefix + "MAX", Statistic(found, "Maximum"))
                    o.SetField(sPrefix + "MEAN", Statistic(found, "Mean"))
                    o.SetField(sPrefix + "STD", Statistic(found, "Std"))
                End If
                info.Layer.CreateFeature(o)
                o.Dispose()
                f.Dispose()
                f = layerIn.Layer.GetNextFeature()
            End While
            Return info
        End Function
#End Region

#Region "Zonal statistics"
#End Region

    End Module
End Namespace
