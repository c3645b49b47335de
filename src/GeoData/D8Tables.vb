Namespace GeoData
Module D8Tables
  ''' <summary>
  ''' Entry k of all three arrays describes one neighbour. The order matches the first eight entries
  ''' of FlowTables.
  ''' </summary>
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
  Private DirectionCodes As Integer() = New Integer() {16, 32, 64, 128, 1, 2, 4, 8}

  ''' <summary>
  ''' The D8 code of each cell (NaN elevations give -1): 1 E, 2 SE, 4 S, 8 SW, 16 W, 32 NW, 64 N,
  ''' 128 NE, towards the neighbour of steepest descent (drop over distance, the first in table
  ''' order on a tie). A cell with no lower neighbour drains off the grid, through its first
  ''' neighbour that is outside the grid or has no data; when it has none such it gets 0 (a sink
  ''' or a flat). The code of the way towards neighbour k is DirectionCodes((k + 4) Mod 8), since
  ''' DirectionCodes(k) is the code with which neighbour k drains into the cell.
  ''' </summary>
  Friend Function D8Codes(ByVal z As Double(), ByVal w As Integer, ByVal h As Integer) As Integer()
      Dim codes(z.Length - 1) As Integer
      For i As Integer = 0 To z.Length - 1
          If Double.IsNaN(z(i)) Then codes(i) = -1 : Continue For
          Dim bestDrop As Double = 0
          Dim outside As Integer = -1
          For k As Integer = 0 To 7
              Dim r As Integer = i \ w + RowOffsets(k)
              Dim c As Integer = i Mod w + ColumnOffsets(k)
              If r < 0 OrElse r >= h OrElse c < 0 OrElse c >= w OrElse Double.IsNaN(z(r * w + c)) Then
                  If outside < 0 Then outside = k
                  Continue For
              End If
              Dim drop As Double = (z(i) - z(r * w + c)) / If(k Mod 2 = 1, Math.Sqrt(2), 1)
              If drop > bestDrop Then
                  bestDrop = drop
                  codes(i) = DirectionCodes((k + 4) Mod 8)
              End If
          Next
          If codes(i) = 0 AndAlso outside >= 0 Then codes(i) = DirectionCodes((outside + 4) Mod 8)
      Next
      Return codes
  End Function

  ''' <summary>
  ''' D8 flow direction of an elevation raster: a Byte raster of the codes of D8Codes, 255 where the
  ''' elevation has no data.
  ''' </summary>
  Friend Function FlowDirectionD8(ByVal raster As RasterFile, ByVal sOutPath As String) As RasterFile
      Dim codes As Integer() = D8Codes(GridConstants.ReadGrid(raster), raster.Width, raster.Height)
      Dim values(codes.Length - 1) As Double
      For i As Integer = 0 To codes.Length - 1
          values(i) = If(codes(i) < 0, Double.NaN, codes(i))
      Next
      Return GridConstants.WriteGrid(sOutPath, raster.Width, raster.Height, raster.GeoTransform,
                                     raster.Dataset.GetProjectionRef(), values, OSGeo.GDAL.DataType.GDT_Byte)
  End Function

  ''' <summary>
  ''' D8 flow accumulation of a direction raster (codes as in D8Codes): the number of cells whose
  ''' flow passes through each cell, the cell itself left out. A cell whose value is no D8 code, or
  ''' whose code points off the grid or at a cell with no data, passes its flow on to nothing.
  ''' Cells with no data stay without (-9999).
  ''' </summary>
  Friend Function FlowAccumulationD8(ByVal raster As RasterFile, ByVal sOutPath As String) As RasterFile
      Dim w As Integer = raster.Width
      Dim h As Integer = raster.Height
      Dim dirs As Double() = GridConstants.ReadGrid(raster)
      Dim n As Integer = dirs.Length
      Dim target(n - 1) As Integer
      For i As Integer = 0 To n - 1
          target(i) = -1
          If Double.IsNaN(dirs(i)) Then Continue For
          For k As Integer = 0 To 7
              If dirs(i) <> DirectionCodes((k + 4) Mod 8) Then Continue For
              Dim r As Integer = i \ w + RowOffsets(k)
              Dim c As Integer = i Mod w + ColumnOffsets(k)
              If r >= 0 AndAlso r < h AndAlso c >= 0 AndAlso c < w AndAlso Not Double.IsNaN(dirs(r * w + c)) Then
                  target(i) = r * w + c
              End If
          Next
      Next
      Dim acc As Double() = FlowLookup.Accumulate(target)
      For i As Integer = 0 To n - 1
          If Double.IsNaN(dirs(i)) Then acc(i) = Double.NaN
      Next
      Return GridConstants.WriteGrid(sOutPath, w, h, raster.GeoTransform, raster.Dataset.GetProjectionRef(), acc)
  End Function
End Module
End Namespace
