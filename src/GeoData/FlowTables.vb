Namespace GeoData
Module FlowTables
  ''' <summary>
  ''' The first two entries repeat at indices 8 and 9, so i+1 and i+2 stay in range for any i from 0
  ''' to 7 without a modulo.
  ''' </summary>
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1, 1, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1, 0, 1}
  Private Sqrt2 As Double = Math.Sqrt(2)
  Private Distances As Double() = New Double() {1, Sqrt2, 1, Sqrt2, 1, Sqrt2, 1, Sqrt2, 1, Sqrt2}
  ''' <summary>
  ''' Each code is a distinct power of two, one bit per direction.
  ''' </summary>
  Private DirectionCodes As Short() = New Short() {16, 32, 64, 128, 1, 2, 4, 8, 16, 32}
  Private Log2 As Double = Math.Log(2)

  ''' <summary>
  ''' Least accumulated cost (Dijkstra over the 8-neighbour grid) from the cells whose start value
  ''' is a number, which begin at that value. A step between neighbours costs the mean of their two
  ''' costs times the distance between their centres (cellSize, or cellSize * Sqrt(2) across);
  ''' cells of NaN cost cannot be entered or left. owner holds each start cell's source number and
  ''' gets, for each cell reached, the source it is reached from at least cost; back gets the cell
  ''' it is reached from (-1 for the start cells and the cells not reached). Cells not reached get
  ''' NaN.
  ''' </summary>
  Friend Function AccumulateCost(ByVal costs As Double(), ByVal w As Integer, ByVal h As Integer, ByVal cellSize As Double,
                                 ByVal start As Double(), ByVal owner As Integer(), ByRef back As Integer()) As Double()
      Dim n As Integer = costs.Length
      Dim acc(n - 1) As Double
      back = New Integer(n - 1) {}
      Dim heap As New CellHeap()
      For i As Integer = 0 To n - 1
          acc(i) = Double.NaN
          back(i) = -1
          If Not Double.IsNaN(start(i)) AndAlso Not Double.IsNaN(costs(i)) Then
              acc(i) = start(i)
              heap.Push(acc(i), i)
          End If
      Next
      While heap.Count > 0
          Dim key As Double
          Dim i As Integer = heap.Pop(key)
          If key > acc(i) Then Continue While
          For k As Integer = 0 To 7
              Dim r As Integer = i \ w + RowOffsets(k)
              Dim c As Integer = i Mod w + ColumnOffsets(k)
              If r < 0 OrElse r >= h OrElse c < 0 OrElse c >= w Then Continue For
              Dim nb As Integer = r * w + c
              If Double.IsNaN(costs(nb)) Then Continue For
              Dim v As Double = key + cellSize * Distances(k) * (costs(i) + costs(nb)) / 2
              If Double.IsNaN(acc(nb)) OrElse v < acc(nb) Then
                  acc(nb) = v
                  owner(nb) = owner(i)
                  back(nb) = i
                  heap.Push(v, nb)
              End If
          Next
      End While
      Return acc
  End Function

  ''' <summary>
  ''' Accumulated cost over the cost raster from the cells the features are on
  ''' (EuclideanTools.SourceCells), which start at 0; cells of no-data cost are not crossed. A
  ''' dCutoff above 0 leaves the cells beyond it unreached (NaN, owner -1).
  ''' </summary>
  Private Function FeatureCost(ByVal layer As OgrLayerInfo, ByVal costRaster As RasterFile, ByVal dCutoff As Double,
                               ByRef owner As Integer(), ByRef back As Integer()) As Double()
      Dim w As Integer = costRaster.Width
      Dim h As Integer = costRaster.Height
      owner = EuclideanTools.SourceCells(layer, costRaster.GeoTransform, w, h)
      Dim start(owner.Length - 1) As Double
      For i As Integer = 0 To owner.Length - 1
          start(i) = If(owner(i) >= 0, 0, Double.NaN)
      Next
      Dim acc As Double() = AccumulateCost(GridConstants.ReadGrid(costRaster), w, h, costRaster.GeoTransform(1), start, owner, back)
      CutOff(acc, owner, dCutoff)
      Return acc
  End Function

  Private Sub CutOff(ByVal acc As Double(), ByVal owner As Integer(), ByVal dCutoff As Double)
      If dCutoff <= 0 Then Exit Sub
      For i As Integer = 0 To acc.Length - 1
          If acc(i) > dCutoff Then acc(i) = Double.NaN : owner(i) = -1
      Next
  End Sub

  ''' <summary>
  ''' Each cell's value of the source feature it is reached from (NaN where none).
  ''' </summary>
  Private Function Allocate(ByVal acc As Double(), ByVal owner As Integer(), ByVal values As List(Of Double)) As Double()
      Dim result(acc.Length - 1) As Double
      For i As Integer = 0 To acc.Length - 1
          result(i) = If(Double.IsNaN(acc(i)) OrElse owner(i) < 0, Double.NaN, values(owner(i)))
      Next
      Return result
  End Function

  ''' <summary>
  ''' Cost distance: the least accumulated cost from the features over the cost raster (see
  ''' FeatureCost), on the cost raster's grid; no data where not reached or beyond dCutoff.
  ''' </summary>
  Friend Function CostDistance(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal costRaster As RasterFile, ByVal dCutoff As Double) As RasterFile
      Dim owner As Integer() = Nothing
      Dim back As Integer() = Nothing
      Dim acc As Double() = FeatureCost(layer, costRaster, dCutoff, owner, back)
      Return GridConstants.WriteGrid(sOutPath, costRaster.Width, costRaster.Height, costRaster.GeoTransform,
                                     costRaster.Dataset.GetProjectionRef(), acc)
  End Function

  ''' <summary>
  ''' Cost allocation: each cell gets the value, in the field the layer was opened with (its FID
  ''' when none), of the feature it is reached from at least cost, as in CostDistance.
  ''' </summary>
  Friend Function CostAllocation(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal costRaster As RasterFile, ByVal dCutoff As Double) As RasterFile
      Dim owner As Integer() = Nothing
      Dim back As Integer() = Nothing
      Dim acc As Double() = FeatureCost(layer, costRaster, dCutoff, owner, back)
      Return GridConstants.WriteGrid(sOutPath, costRaster.Width, costRaster.Height, costRaster.GeoTransform,
                                     costRaster.Dataset.GetProjectionRef(),
                                     Allocate(acc, owner, EuclideanTools.FeatureValues(layer, layer.FieldName)))
  End Function

  ''' <summary>
  ''' Cost path: for each destination feature, the least-cost path over the cost raster from the
  ''' source feature it is reached from at least cost (as in CostDistance) to its cell of least
  ''' accumulated cost, as a line through the cell centres, from source to destination. The new line
  ''' layer at sOutLayer (held open) has the fields SourceID and DestID (the values of the fields
  ''' the layers were opened with) and Cost; destinations not reached or beyond dCutoff get no line.
  ''' </summary>
  Friend Function CostPath(ByVal sources As OgrLayerInfo, ByVal dests As OgrLayerInfo, ByVal costRaster As RasterFile, ByVal sOutLayer As String, ByVal dCutoff As Double) As OgrLayerInfo
      Dim w As Integer = costRaster.Width
      Dim gt As Double() = costRaster.GeoTransform
      Dim owner As Integer() = Nothing
      Dim back As Integer() = Nothing
      Dim acc As Double() = FeatureCost(sources, costRaster, dCutoff, owner, back)
      Dim destCells As Integer() = EuclideanTools.SourceCells(dests, gt, w, costRaster.Height)
      Dim destIds As List(Of Double) = EuclideanTools.FeatureValues(dests, dests.FieldName)
      Dim sourceIds As List(Of Double) = EuclideanTools.FeatureValues(sources, sources.FieldName)
      Dim info As New OgrLayerInfo()
      If Not info.CreateLayer(sOutLayer, costRaster.SpatialReference, OSGeo.OGR.wkbGeometryType.wkbLineString, 0) Then Return Nothing
      For Each sName As String In New String() {"SourceID", "DestID", "Cost"}
          info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sName, OSGeo.OGR.FieldType.OFTReal), 1)
      Next
      For d As Integer = 0 To destIds.Count - 1
          Dim best As Integer = -1
          For i As Integer = 0 To destCells.Length - 1
              If destCells(i) = d AndAlso Not Double.IsNaN(acc(i)) AndAlso (best < 0 OrElse acc(i) < acc(best)) Then best = i
          Next
          If best < 0 Then Continue For
          Dim cells As New List(Of Integer)
          Dim i2 As Integer = best
          While i2 >= 0
              cells.Insert(0, i2)
              i2 = back(i2)
          End While
          ' A destination on a source cell gets a line of one point given twice.
          If cells.Count = 1 Then cells.Add(best)
          Dim line As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLineString)
          For Each cell As Integer In cells
              line.AddPoint_2D(gt(0) + (cell Mod w + 0.5) * gt(1), gt(3) + (cell \ w + 0.5) * gt(5))
          Next
          TinOperations.AddFeature(info, line, New Dictionary(Of String, Object) From {{"SourceID", sourceIds(owner(best))}, {"DestID", destIds(d)}, {"Cost", acc(best)}})
      Next
      Return info
  End Function

  ''' <summary>
  ''' Accumulated cost from the features (EuclideanTools.SourceCells on FeatureGrid of dCellSize),
  ''' each starting at its weight, across ground of cost 1 (as in AccumulateCost); dCutoff as in
  ''' FeatureCost.
  ''' </summary>
  Private Function WeightedSourceCost(ByVal layer As OgrLayerInfo, ByVal sWeightField As String, ByVal dCellSize As Double,
                                      ByVal dCutoff As Double, ByRef w As Integer, ByRef h As Integer, ByRef gt As Double(),
                                      ByRef owner As Integer()) As Double()
      gt = EuclideanTools.FeatureGrid(layer, dCellSize, w, h)
      owner = EuclideanTools.SourceCells(layer, gt, w, h)
      Dim weights As List(Of Double) = EuclideanTools.FeatureValues(layer, sWeightField)
      Dim costs(owner.Length - 1) As Double
      Dim start(owner.Length - 1) As Double
      For i As Integer = 0 To owner.Length - 1
          costs(i) = 1
          start(i) = If(owner(i) >= 0, weights(owner(i)), Double.NaN)
      Next
      Dim back As Integer() = Nothing
      Dim acc As Double() = AccumulateCost(costs, w, h, dCellSize, start, owner, back)
      CutOff(acc, owner, dCutoff)
      Return acc
  End Function

  ''' <summary>
  ''' Cost distance from sources: the least accumulated cost from the features, each starting at
  ''' its weight (the field the layer was opened with), over the layer's extent (see
  ''' WeightedSourceCost).
  ''' </summary>
  Friend Function CostDistanceSource(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal dCellSize As Double, ByVal dCutoff As Double) As RasterFile
      Dim w, h As Integer
      Dim gt As Double() = Nothing
      Dim owner As Integer() = Nothing
      Dim acc As Double() = WeightedSourceCost(layer, layer.FieldName, dCellSize, dCutoff, w, h, gt, owner)
      Return GridConstants.WriteGrid(sOutPath, w, h, gt, layer.Projection, acc)
  End Function

  ''' <summary>
  ''' Cost allocation from sources: each cell gets the value (the field the layer was opened with)
  ''' of the feature of least accumulated cost, each feature starting at its sWeightField value (see
  ''' WeightedSourceCost).
  ''' </summary>
  Friend Function CostAllocationSource(ByVal layer As OgrLayerInfo, ByVal sOutPath As String, ByVal sWeightField As String,
                                       ByVal dCellSize As Double, ByVal dCutoff As Double) As RasterFile
      Dim w, h As Integer
      Dim gt As Double() = Nothing
      Dim owner As Integer() = Nothing
      Dim acc As Double() = WeightedSourceCost(layer, sWeightField, dCellSize, dCutoff, w, h, gt, owner)
      Return GridConstants.WriteGrid(sOutPath, w, h, gt, layer.Projection,
                                     Allocate(acc, owner, EuclideanTools.FeatureValues(layer, layer.FieldName)))
  End Function
End Module
End Namespace
