Namespace GeoData
Module AngleTables
  ''' <summary>
  ''' This order differs from ColumnOffsets. The angle arrays below follow the NeighborColumns and
  ''' NeighborRows order.
  ''' </summary>
  Private NeighborColumns As Integer() = New Integer() {1, 1, 1, 0, -1, -1, -1, 0}
  Private NeighborRows As Integer() = New Integer() {-1, 0, 1, 1, 1, 0, -1, -1}
  Private AspectAngles As Single() = New Single() {180, 225, 270, 315, 0, 45, 90, 135}
  ''' <summary>
  ''' Each flow angle is the aspect angle plus 90 degrees, for example 315 gives 45. Here 270 gives
  ''' 360, not 0.
  ''' </summary>
  Private FlowAngles As Single() = New Single() {270, 315, 360, 45, 90, 135, 180, 225}
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
#Region "D-infinity flow direction"
  ''' <summary>
  ''' The eight triangular facets of D-infinity, counter-clockwise from east: the cardinal and the
  ''' diagonal neighbour of each, as indices into NeighborColumns and NeighborRows.
  ''' </summary>
  Private FacetCardinal As Integer() = New Integer() {1, 7, 7, 5, 5, 3, 3, 1}
  Private FacetDiagonal As Integer() = New Integer() {0, 0, 6, 6, 4, 4, 2, 2}

  ''' <summary>
  ''' D-infinity flow direction: the direction of steepest descent over the eight triangular facets
  ''' around each cell, in radians counter-clockwise from east (0 up to but not 2 pi; pi / 2 is
  ''' north). No data (-9999) where the cell has no data or no facet falls away from it; a facet
  ''' needs both of its neighbours on the grid and with data.
  ''' </summary>
  Friend Function FlowDirectionDinf(ByVal raster As RasterFile, ByVal sOutPath As String) As RasterFile
      Dim w As Integer = raster.Width
      Dim h As Integer = raster.Height
      Dim d As Double = raster.GeoTransform(1)
      Dim z As Double() = GridConstants.ReadGrid(raster)
      Dim angles(z.Length - 1) As Double
      For i As Integer = 0 To z.Length - 1
          angles(i) = Double.NaN
          If Double.IsNaN(z(i)) Then Continue For
          Dim best As Double = 0
          For k As Integer = 0 To 7
              Dim e1 As Double = NeighborZ(z, w, h, i, FacetCardinal(k))
              Dim e2 As Double = NeighborZ(z, w, h, i, FacetDiagonal(k))
              If Double.IsNaN(e1) OrElse Double.IsNaN(e2) Then Continue For
              Dim s1 As Double = (z(i) - e1) / d
              Dim s2 As Double = (e1 - e2) / d
              Dim r As Double = Math.Atan2(s2, s1)
              Dim s As Double = Math.Sqrt(s1 * s1 + s2 * s2)
              If r < 0 Then
                  r = 0
                  s = s1
              ElseIf r > Math.PI / 4 Then
                  r = Math.PI / 4
                  s = (z(i) - e2) / (d * Math.Sqrt(2))
              End If
              If s > best Then
                  best = s
                  ' Facet k turns by (k + 1) \ 2 quarters; on the odd facets r runs clockwise.
                  angles(i) = ((k + 1) \ 2) * Math.PI / 2 + If(k Mod 2 = 0, r, -r)
              End If
          Next
          If angles(i) >= 2 * Math.PI Then angles(i) -= 2 * Math.PI
      Next
      Return GridConstants.WriteGrid(sOutPath, w, h, raster.GeoTransform, raster.Dataset.GetProjectionRef(), angles)
  End Function

  ''' <summary>
  ''' The elevation of neighbour j (NeighborColumns, NeighborRows) of cell i; NaN off the grid.
  ''' </summary>
  Private Function NeighborZ(ByVal z As Double(), ByVal w As Integer, ByVal h As Integer, ByVal i As Integer, ByVal j As Integer) As Double
      Dim r As Integer = i \ w + NeighborRows(j)
      Dim c As Integer = i Mod w + NeighborColumns(j)
      If r < 0 OrElse r >= h OrElse c < 0 OrElse c >= w Then Return Double.NaN
      Return z(r * w + c)
  End Function
#End Region

#Region "D-infinity flow accumulation"
  ''' <summary>
  ''' D-infinity flow accumulation of an angle raster (radians counterclockwise from east, 0 to 2π;
  ''' no data or a negative angle gives no flow): the number of upstream cells draining to each
  ''' cell, itself not counted. A cell passes its accumulation plus 1 to the two neighbours bounding
  ''' its angle's facet, each sharing in proportion to the angle's nearness to it (an angle within
  ''' 1e-6 facets of a direction counts as on it); flow leaving the
  ''' grid or reaching a cell without data is lost. No data stays -9999.
  ''' </summary>
  Friend Function FlowAccumulationDinf(ByVal inRaster As RasterFile, ByVal sRasterOut As String) As RasterFile
    Return DinfAccumulation(inRaster, sRasterOut, 0, Nothing)
  End Function

  ''' <summary>
  ''' As FlowAccumulationDinf, but a cell whose accumulation reaches dThreshhold passes all of it to
  ''' the neighbour of its D8 code (1 east, 2 south-east ... 128 north-east) in d8Raster, which
  ''' must be as large.
  ''' </summary>
  Friend Function FlowAccumulationDinfWithD8(ByVal inRaster As RasterFile, ByVal sRasterOut As String, ByVal dThreshhold As Integer,
                                             ByVal d8Raster As RasterFile) As RasterFile
    Return DinfAccumulation(inRaster, sRasterOut, dThreshhold, d8Raster)
  End Function

  ''' <summary>
  ''' The cell next to i in the direction k (0 east, counterclockwise to 7 south-east), or -1 off the
  ''' grid. Counterclockwise k is clockwise entry (8 - k) Mod 8 of ColumnOffsets and RowOffsets.
  ''' </summary>
  Private Function NeighbourCell(ByVal i As Integer, ByVal k As Integer, ByVal w As Integer, ByVal h As Integer) As Integer
    Dim t As Integer = (8 - k) Mod 8
    Dim c As Integer = i Mod w + ColumnOffsets(t), r As Integer = i \ w + RowOffsets(t)
    If c < 0 OrElse c >= w OrElse r < 0 OrElse r >= h Then Return -1
    Return r * w + c
  End Function

  Private Function DinfAccumulation(ByVal inRaster As RasterFile, ByVal sRasterOut As String, ByVal dThreshhold As Integer,
                                    ByVal d8Raster As RasterFile) As RasterFile
    Dim w As Integer = inRaster.Width, h As Integer = inRaster.Height, n As Integer = w * h
    If d8Raster IsNot Nothing AndAlso (d8Raster.Width <> w OrElse d8Raster.Height <> h) Then Return Nothing
    Dim valid As Boolean() = Nothing
    Dim angles As Double() = FlowLookup.ReadGrid(inRaster, valid)
    Dim codes As Double() = If(d8Raster Is Nothing, Nothing, d8Raster.ReadValues(1))
    ' Receivers 0 and 1 are the D-infinity pair with their shares, 2 the D8 one.
    Dim rec(n - 1, 2) As Integer, share(n - 1, 1) As Double, inflow(n - 1) As Integer
    Dim facet As Double = Math.PI / 4
    For i As Integer = 0 To n - 1
      rec(i, 0) = -1 : rec(i, 1) = -1 : rec(i, 2) = -1
      If Not valid(i) Then Continue For
      If angles(i) >= 0 Then
        Dim f As Double = (angles(i) Mod (2 * Math.PI)) / facet
        ' Float32 angles (as FlowDirectionDinf writes them) miss the eight directions by a hair; off
        ' by that, a sliver would go to the next neighbour, which may lie uphill and close a cycle
        ' that stalls.
        If Math.Abs(f - Math.Round(f)) < 0.000001 Then f = Math.Round(f)
        Dim k As Integer = Math.Min(CInt(Math.Floor(f)), 7)
        share(i, 1) = f - k : share(i, 0) = 1 - share(i, 1)
        rec(i, 0) = NeighbourCell(i, k, w, h)
        rec(i, 1) = NeighbourCell(i, (k + 1) Mod 8, w, h)
      End If
      If codes IsNot Nothing Then
        For k As Integer = 0 To 7
          If codes(i) = 2 ^ k Then rec(i, 2) = NeighbourCell(i, (8 - k) Mod 8, w, h)
        Next
      End If
      For m As Integer = 0 To 2
        Dim j As Integer = rec(i, m)
        If j >= 0 AndAlso valid(j) AndAlso (m = 2 OrElse share(i, Math.Min(m, 1)) > 0) Then inflow(j) += 1 Else rec(i, m) = -1
      Next
    Next
    Dim acc(n - 1) As Double
    Dim queue As New Queue(Of Integer)
    For i As Integer = 0 To n - 1
      If valid(i) AndAlso inflow(i) = 0 Then queue.Enqueue(i)
    Next
    While queue.Count > 0
      Dim i As Integer = queue.Dequeue()
      Dim useD8 As Boolean = rec(i, 2) >= 0 AndAlso acc(i) >= dThreshhold
      For m As Integer = 0 To 2
        Dim j As Integer = rec(i, m)
        If j < 0 Then Continue For
        If useD8 AndAlso m = 2 Then acc(j) += acc(i) + 1
        If Not useD8 AndAlso m < 2 Then acc(j) += (acc(i) + 1) * share(i, m)
        inflow(j) -= 1
        If inflow(j) = 0 Then queue.Enqueue(j)
      Next
    End While
    For i As Integer = 0 To n - 1
      If Not valid(i) Then acc(i) = GridConstants.OutNoData
    Next
    Return RasterFile.CreateLike(sRasterOut, inRaster, acc, GridConstants.OutNoData)
  End Function
#End Region
End Module
End Namespace
