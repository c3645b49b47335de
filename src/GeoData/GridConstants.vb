Namespace GeoData
Module GridConstants
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
  ''' <summary>
  ''' There is one slot per offset entry. The array is shared module state, not a per-call copy.
  ''' </summary>
  Private NeighborValues As Single() = New Single(7) {}
  Private Sqrt2 As Double = Math.Sqrt(2)
  ''' <summary>
  ''' Distances are in cell units: 1 for edge neighbours and √2 for diagonals.
  ''' </summary>
  Private Distances As Double() = New Double() {1, Sqrt2, 1, Sqrt2, 1, Sqrt2, 1, Sqrt2}
  Private LargeValue As Single = 1000000
  Private DegreesToRadians As Double = Math.PI / 180

  ''' <summary>
  ''' The no-data value (-9999) of the rasters the tools write when the source gives none: the
  ''' rasters made from features, created, edited, terrain, calculator and TIN rasters, and the
  ''' floating-point rasters of the flow, cost and distance tools (their Byte rasters use 255).
  ''' </summary>
  Friend Const OutNoData As Double = -9999

  ''' <summary>
  ''' Band 1's cells row by row from the top, with the no-data cells as NaN.
  ''' </summary>
  Friend Function ReadGrid(ByVal raster As RasterFile) As Double()
      Dim values As Double() = raster.ReadValues(1)
      Dim noData As Double? = raster.NoData(1)
      If noData.HasValue Then
          For i As Integer = 0 To values.Length - 1
              If values(i) = noData.Value Then values(i) = Double.NaN
          Next
      End If
      Return values
  End Function

  ''' <summary>
  ''' Writes the values (row by row from the top, NaN for no data) as a one-band GeoTIFF at sPath
  ''' and returns it opened.
  ''' </summary>
  Friend Function WriteGrid(ByVal sPath As String, ByVal w As Integer, ByVal h As Integer, ByVal geoTransform As Double(),
                            ByVal sWkt As String, ByVal values As Double(),
                            Optional ByVal dataType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32) As RasterFile
      Dim noData As Double = If(dataType = OSGeo.GDAL.DataType.GDT_Byte, 255, OutNoData)
      Dim cells(values.Length - 1) As Double
      For i As Integer = 0 To values.Length - 1
          cells(i) = If(Double.IsNaN(values(i)), noData, values(i))
      Next
      Return RasterFile.Create(sPath, w, h, geoTransform, sWkt, cells, noData, dataType)
  End Function

  ''' <summary>
  ''' No-flow areas: 1 for the cells that drain nowhere (no lower neighbour, and not at the edge of
  ''' the grid or of the data, whence they drain out), 0 for the others, 255 (no data) where the
  ''' elevation has none. These are the cells whose D8 code is 0.
  ''' </summary>
  Friend Function NoFlowAreas(ByVal raster As RasterFile, ByVal sOutPath As String) As RasterFile
      Dim codes As Integer() = D8Tables.D8Codes(ReadGrid(raster), raster.Width, raster.Height)
      Dim flags(codes.Length - 1) As Double
      For i As Integer = 0 To codes.Length - 1
          flags(i) = If(codes(i) < 0, Double.NaN, If(codes(i) = 0, 1, 0))
      Next
      Return WriteGrid(sOutPath, raster.Width, raster.Height, raster.GeoTransform, raster.Dataset.GetProjectionRef(),
                       flags, OSGeo.GDAL.DataType.GDT_Byte)
  End Function

  ''' <summary>
  ''' Fills the depressions (priority flood): from the cells at the edge of the grid or of the data
  ''' inward, lowest first, each cell is raised to the level it spills at, so that every cell has a
  ''' path to the edge that never rises. Depressions become flats.
  ''' </summary>
  Friend Function FillDepressions(ByVal raster As RasterFile, ByVal sOutPath As String) As RasterFile
      Dim w As Integer = raster.Width
      Dim h As Integer = raster.Height
      Dim z As Double() = ReadGrid(raster)
      Dim filled As Double() = CType(z.Clone(), Double())
      Dim done(z.Length - 1) As Boolean
      Dim heap As New CellHeap()
      For i As Integer = 0 To z.Length - 1
          If Double.IsNaN(z(i)) Then Continue For
          For k As Integer = 0 To 7
              Dim r As Integer = i \ w + RowOffsets(k)
              Dim c As Integer = i Mod w + ColumnOffsets(k)
              If r < 0 OrElse r >= h OrElse c < 0 OrElse c >= w OrElse Double.IsNaN(z(r * w + c)) Then
                  done(i) = True
                  heap.Push(z(i), i)
                  Exit For
              End If
          Next
      Next
      While heap.Count > 0
          Dim level As Double
          Dim i As Integer = heap.Pop(level)
          For k As Integer = 0 To 7
              Dim r As Integer = i \ w + RowOffsets(k)
              Dim c As Integer = i Mod w + ColumnOffsets(k)
              If r < 0 OrElse r >= h OrElse c < 0 OrElse c >= w Then Continue For
              Dim n As Integer = r * w + c
              If done(n) OrElse Double.IsNaN(z(n)) Then Continue For
              done(n) = True
              filled(n) = Math.Max(z(n), level)
              heap.Push(filled(n), n)
          Next
      End While
      Return WriteGrid(sOutPath, w, h, raster.GeoTransform, raster.Dataset.GetProjectionRef(), filled)
  End Function
End Module
End Namespace
