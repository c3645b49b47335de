Namespace GeoData
    ''' <summary>
    ''' Coarser rasters whose cells gather blocks of cells of the input.
    ''' </summary>
    Friend Module RasterAggregator
        ''' <summary>
        ''' A new raster at sOut with cells factor times larger, each the sum, minimum, maximum, mean
        ''' or median of the factor x factor input cells it covers. Where the size is not a multiple
        ''' of the factor, Expand keeps a last, partial row and column of cells (from the cells there
        ''' are) and Truncate drops them. With ignoreNoData, no-data cells are left out (no-data only
        ''' where all are); otherwise one no-data cell makes the output cell no-data. Nothing when the
        ''' factor is below 1 or leaves no cell.
        ''' </summary>
        Friend Function AggregateRaster(ByVal raster As RasterFile, ByVal sOut As String, ByVal factor As Integer,
                                        ByVal eAgg As PelmeVik.RasterAggregation, ByVal eExtent As PelmeVik.RasterExtentHandling,
                                        ByVal ignoreNoData As Boolean) As RasterFile
            If factor < 1 Then Return Nothing
            Dim w As Integer = raster.Width
            Dim h As Integer = raster.Height
            Dim ow As Integer = w \ factor
            Dim oh As Integer = h \ factor
            If eExtent = PelmeVik.RasterExtentHandling.Expand Then
                ow = (w + factor - 1) \ factor
                oh = (h + factor - 1) \ factor
            End If
            If ow = 0 OrElse oh = 0 Then Return Nothing
            Dim values As Double() = raster.ReadValues(1)
            Dim nd As Double? = raster.NoData(1)
            Dim outNd As Double = RasterOperations.TerrainNoData(raster)
            Dim result(ow * oh - 1) As Double
            For r As Integer = 0 To oh - 1
                For c As Integer = 0 To ow - 1
                    Dim cells As New List(Of Double)
                    Dim bHole As Boolean = False
                    For i As Integer = r * factor To Math.Min(h, (r + 1) * factor) - 1
                        For j As Integer = c * factor To Math.Min(w, (c + 1) * factor) - 1
                            Dim v As Double = values(i * w + j)
                            If nd.HasValue AndAlso v = nd.Value Then bHole = True Else cells.Add(v)
                        Next
                    Next
                    If cells.Count = 0 OrElse (bHole AndAlso Not ignoreNoData) Then
                        result(r * ow + c) = outNd
                        Continue For
                    End If
                    cells.Sort()
                    Dim n As Integer = cells.Count
                    Select Case eAgg
                        Case PelmeVik.RasterAggregation.Minimum
                            result(r * ow + c) = cells(0)
                        Case PelmeVik.RasterAggregation.Maximum
                            result(r * ow + c) = cells(n - 1)
                        Case PelmeVik.RasterAggregation.Mean
                            result(r * ow + c) = cells.Average()
                        Case PelmeVik.RasterAggregation.Median
                            result(r * ow + c) = If(n Mod 2 = 1, cells(n \ 2), (cells(n \ 2 - 1) + cells(n \ 2)) / 2)
                        Case Else
                            result(r * ow + c) = cells.Sum()
                    End Select
                Next
            Next
            Dim gt As Double() = raster.GeoTransform
            Dim outGt As Double() = New Double() {gt(0), gt(1) * factor, 0, gt(3), 0, gt(5) * factor}
            Return RasterFile.Create(sOut, ow, oh, outGt, raster.Dataset.GetProjectionRef(), result, outNd)
        End Function
    End Module
End Namespace
