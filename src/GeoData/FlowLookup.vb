Namespace GeoData
Module FlowLookup
  ''' <summary>
  ''' These are the same neighbour order and codes as D8Tables.
  ''' </summary>
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
  Private DirectionCodes As Integer() = New Integer() {16, 32, 64, 128, 1, 2, 4, 8}
  ''' <summary>
  ''' Dividing a natural log by this gives log base 2. For example, a code of 16 gives bit position
  ''' 4.
  ''' </summary>
  Private Log2 As Double = Math.Log(2)
  Private Counter As Integer = 0

  ''' <summary>
  ''' A raster's band 1 as GridConstants.ReadGrid gives it (no data as NaN); valid(i) is True where cell i holds data.
  ''' </summary>
  Friend Function ReadGrid(ByVal raster As RasterFile, ByRef valid As Boolean()) As Double()
    Dim values As Double() = GridConstants.ReadGrid(raster)
    valid = values.Select(Function(v) Not Double.IsNaN(v)).ToArray()
    Return values
  End Function

  ''' <summary>
  ''' For each cell of a D8 direction raster (1 east, 2 south-east, 4 south ... 128 north-east), the
  ''' index of the cell it drains to, or -1 where it holds no data or no direction, or drains off
  ''' the grid or into a cell without data. A code's bit position k gives the offsets
  ''' (ColumnOffsets(k), RowOffsets(k)), since code k flows the opposite way to inflow entry k.
  ''' </summary>
  Private Function DownstreamCells(ByVal dirRaster As RasterFile, ByRef valid As Boolean()) As Integer()
    Dim codes As Double() = ReadGrid(dirRaster, valid)
    Dim w As Integer = dirRaster.Width, h As Integer = dirRaster.Height
    Dim down(codes.Length - 1) As Integer
    For i As Integer = 0 To codes.Length - 1
      down(i) = -1
      Dim code As Double = codes(i)
      If Not valid(i) OrElse code < 1 OrElse code > 128 Then Continue For
      Dim bit As Double = Math.Log(code) / Log2
      If Math.Abs(bit - Math.Round(bit)) > 0.000001 Then Continue For
      Dim k As Integer = CInt(Math.Round(bit))
      Dim c As Integer = i Mod w + ColumnOffsets(k), r As Integer = i \ w + RowOffsets(k)
      If c < 0 OrElse c >= w OrElse r < 0 OrElse r >= h Then Continue For
      If valid(r * w + c) Then down(i) = r * w + c
    Next
    Return down
  End Function

  ''' <summary>
  ''' The steepest-descent D8 receiver of each cell of an elevation raster, or -1 where it holds no
  ''' data or no neighbour lies lower (pits and flats are not filled).
  ''' </summary>
  Private Function SteepestCells(ByVal elevRaster As RasterFile, ByRef valid As Boolean()) As Integer()
    Dim z As Double() = ReadGrid(elevRaster, valid)
    Dim w As Integer = elevRaster.Width, h As Integer = elevRaster.Height
    Dim down(z.Length - 1) As Integer
    For i As Integer = 0 To z.Length - 1
      down(i) = -1
      If Not valid(i) Then Continue For
      Dim best As Double = 0
      For k As Integer = 0 To 7
        Dim c As Integer = i Mod w + ColumnOffsets(k), r As Integer = i \ w + RowOffsets(k)
        If c < 0 OrElse c >= w OrElse r < 0 OrElse r >= h OrElse Not valid(r * w + c) Then Continue For
        Dim slope As Double = (z(i) - z(r * w + c)) / If(ColumnOffsets(k) <> 0 AndAlso RowOffsets(k) <> 0, Math.Sqrt(2), 1)
        If slope > best Then best = slope : down(i) = r * w + c
      Next
    Next
    Return down
  End Function

  ''' <summary>
  ''' The number of upstream cells draining to each cell (the cell itself not counted), down(i)
  ''' being the cell that cell i drains to, -1 for none. A cell is taken up once all that drains
  ''' into it has been counted.
  ''' </summary>
  Friend Function Accumulate(ByVal down As Integer()) As Double()
    Dim n As Integer = down.Length
    Dim inflow(n - 1) As Integer, acc(n - 1) As Double
    For i As Integer = 0 To n - 1
      If down(i) >= 0 Then inflow(down(i)) += 1
    Next
    Dim queue As New Queue(Of Integer)
    For i As Integer = 0 To n - 1
      If inflow(i) = 0 Then queue.Enqueue(i)
    Next
    While queue.Count > 0
      Dim i As Integer = queue.Dequeue()
      Dim j As Integer = down(i)
      If j < 0 Then Continue While
      acc(j) += acc(i) + 1
      inflow(j) -= 1
      If inflow(j) = 0 Then queue.Enqueue(j)
    End While
    Return acc
  End Function

  ''' <summary>
  ''' Stream cells: those of the stream raster holding data other than 0.
  ''' </summary>
  Private Function StreamCells(ByVal streamRaster As RasterFile) As Boolean()
    Dim valid As Boolean() = Nothing
    Dim values As Double() = ReadGrid(streamRaster, valid)
    Dim stream(values.Length - 1) As Boolean
    For i As Integer = 0 To values.Length - 1
      stream(i) = valid(i) AndAlso values(i) <> 0
    Next
    Return stream
  End Function

  ''' <summary>
  ''' How many stream cells drain into each stream cell.
  ''' </summary>
  Private Function StreamInflow(ByVal stream As Boolean(), ByVal down As Integer()) As Integer()
    Dim inflow(stream.Length - 1) As Integer
    For i As Integer = 0 To stream.Length - 1
      If stream(i) AndAlso down(i) >= 0 AndAlso stream(down(i)) Then inflow(down(i)) += 1
    Next
    Return inflow
  End Function

  ''' <summary>
  ''' Numbers the stream links from 1 in row order of their first cell. A link starts at a source (no
  ''' stream cell drains in) or a junction (two or more do) and runs down to the cell before the next
  ''' start or the stream's end; heads(id - 1) is its first cell.
  ''' </summary>
  Private Function LinkIds(ByVal stream As Boolean(), ByVal down As Integer(), ByVal inflow As Integer(),
                           ByRef heads As List(Of Integer)) As Integer()
    Dim ids(stream.Length - 1) As Integer
    heads = New List(Of Integer)
    For i As Integer = 0 To stream.Length - 1
      If Not stream(i) OrElse inflow(i) = 1 Then Continue For
      heads.Add(i)
      Dim j As Integer = i
      Do
        ids(j) = heads.Count
        j = down(j)
      Loop While j >= 0 AndAlso stream(j) AndAlso inflow(j) = 1 AndAlso ids(j) = 0
    Next
    Return ids
  End Function

  ''' <summary>
  ''' Each cell takes the label of the first labelled cell on its downstream path (itself included),
  ''' or 0 when the path ends or circles back before reaching one.
  ''' </summary>
  Private Function LabelUpstream(ByVal labels As Integer(), ByVal down As Integer()) As Integer()
    Dim n As Integer = labels.Length
    Dim result(n - 1) As Integer, done(n - 1) As Boolean, onPath(n - 1) As Boolean
    For i As Integer = 0 To n - 1
      result(i) = labels(i)
      done(i) = labels(i) <> 0
    Next
    Dim path As New List(Of Integer)
    For i As Integer = 0 To n - 1
      path.Clear()
      Dim j As Integer = i
      While j >= 0 AndAlso Not done(j) AndAlso Not onPath(j)
        path.Add(j) : onPath(j) = True
        j = down(j)
      End While
      Dim v As Integer = If(j >= 0 AndAlso done(j), result(j), 0)
      For Each p As Integer In path
        result(p) = v : done(p) = True
      Next
    Next
    Return result
  End Function

  ''' <summary>
  ''' Writes integer cells like the template raster, 0 standing for no data.
  ''' </summary>
  Private Function WriteLabels(ByVal sPath As String, ByVal template As RasterFile, ByVal values As Integer()) As RasterFile
    Dim d(values.Length - 1) As Double
    For i As Integer = 0 To values.Length - 1
      d(i) = values(i)
    Next
    Return RasterFile.CreateLike(sPath, template, d, 0, OSGeo.GDAL.DataType.GDT_Int32)
  End Function

  ''' <summary>
  ''' The cell index holding the point (x, y), or -1 off the grid.
  ''' </summary>
  Friend Function CellAt(ByVal raster As RasterFile, ByVal x As Double, ByVal y As Double) As Integer
    Dim gt As Double() = raster.GeoTransform
    Dim c As Integer = CInt(Math.Floor((x - gt(0)) / gt(1))), r As Integer = CInt(Math.Floor((y - gt(3)) / gt(5)))
    If c < 0 OrElse c >= raster.Width OrElse r < 0 OrElse r >= raster.Height Then Return -1
    Return r * raster.Width + c
  End Function

  ''' <summary>
  ''' The point at the centre of cell i.
  ''' </summary>
  Private Function CellCentre(ByVal raster As RasterFile, ByVal i As Integer) As OSGeo.OGR.Geometry
    Dim gt As Double() = raster.GeoTransform
    Dim g As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint)
    g.AddPoint_2D(gt(0) + (i Mod raster.Width + 0.5) * gt(1), gt(3) + (i \ raster.Width + 0.5) * gt(5))
    Return g
  End Function

  ''' <summary>
  ''' A new layer at sPath in the raster's reference, with an integer field ID and, when sTextField
  ''' is named, a text field of that name; Nothing when it cannot be made.
  ''' </summary>
  Private Function NewLayer(ByVal sPath As String, ByVal raster As RasterFile, ByVal geomType As OSGeo.OGR.wkbGeometryType,
                            Optional ByVal sTextField As String = "") As OgrLayerInfo
    Dim info As New OgrLayerInfo()
    If Not info.CreateLayer(sPath, raster.SpatialReference, geomType, 0) Then Return Nothing
    info.Layer.CreateField(New OSGeo.OGR.FieldDefn("ID", OSGeo.OGR.FieldType.OFTInteger), 1)
    If sTextField <> "" Then info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sTextField, OSGeo.OGR.FieldType.OFTString), 1)
    Return info
  End Function

  ''' <summary>
  ''' Adds a feature of the geometry with its ID (and text field when given).
  ''' </summary>
  Private Sub AddFeature(ByVal info As OgrLayerInfo, ByVal g As OSGeo.OGR.Geometry, ByVal id As Integer,
                         Optional ByVal sTextField As String = "", Optional ByVal sText As String = "")
    Dim values As New Dictionary(Of String, Object) From {{"ID", id}}
    If sTextField <> "" Then values(sTextField) = sText
    TinOperations.AddFeature(info, g, values)
  End Sub

  ''' <summary>
  ''' Outlets of a D8 direction raster: a point at the centre of each cell with data whose flow
  ''' ends there (no direction, or it drains off the grid or into a cell without data), ID 1, 2 ...
  ''' in row order.
  ''' </summary>
  Friend Function ExtractOutlets(ByVal inRaster As RasterFile, ByVal sOutFeatureName As String) As OgrLayerInfo
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(inRaster, valid)
    Dim info As OgrLayerInfo = NewLayer(sOutFeatureName, inRaster, OSGeo.OGR.wkbGeometryType.wkbPoint)
    If info Is Nothing Then Return Nothing
    Dim id As Integer = 0
    For i As Integer = 0 To down.Length - 1
      If valid(i) AndAlso down(i) < 0 Then
        id += 1
        AddFeature(info, CellCentre(inRaster, i), id)
      End If
    Next
    Return info
  End Function

  ''' <summary>
  ''' Stream raster from a flow accumulation raster: 1 where the accumulation reaches iThreshhold,
  ''' 0 (no data) elsewhere.
  ''' </summary>
  Friend Function CreateStreamRaster(ByVal inRaster As RasterFile, ByVal sRasterOut As String, ByVal iThreshhold As Integer) As RasterFile
    Dim valid As Boolean() = Nothing
    Dim acc As Double() = ReadGrid(inRaster, valid)
    Dim out(acc.Length - 1) As Integer
    For i As Integer = 0 To acc.Length - 1
      If valid(i) AndAlso acc(i) >= iThreshhold Then out(i) = 1
    Next
    Return WriteLabels(sRasterOut, inRaster, out)
  End Function

  ''' <summary>
  ''' Strahler order of each stream cell: 1 at sources; below a confluence the highest order
  ''' flowing in, plus 1 when two or more inflows share it. 0 (no data) off the streams.
  ''' </summary>
  Friend Function StrahlerStreamOrder(ByVal inStreamRaster As RasterFile, ByVal inDirRaster As RasterFile, ByVal sRasterOut As String) As RasterFile
    If inStreamRaster.Width <> inDirRaster.Width OrElse inStreamRaster.Height <> inDirRaster.Height Then Return Nothing
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(inDirRaster, valid)
    Dim stream As Boolean() = StreamCells(inStreamRaster)
    Dim left As Integer() = StreamInflow(stream, down)
    Dim n As Integer = stream.Length
    Dim order(n - 1) As Integer, maxIn(n - 1) As Integer, nMax(n - 1) As Integer
    Dim queue As New Queue(Of Integer)
    For i As Integer = 0 To n - 1
      If stream(i) AndAlso left(i) = 0 Then queue.Enqueue(i)
    Next
    While queue.Count > 0
      Dim i As Integer = queue.Dequeue()
      order(i) = If(nMax(i) >= 2, maxIn(i) + 1, Math.Max(maxIn(i), 1))
      Dim j As Integer = down(i)
      If j < 0 OrElse Not stream(j) Then Continue While
      If order(i) > maxIn(j) Then
        maxIn(j) = order(i) : nMax(j) = 1
      ElseIf order(i) = maxIn(j) Then
        nMax(j) += 1
      End If
      left(j) -= 1
      If left(j) = 0 Then queue.Enqueue(j)
    End While
    Return WriteLabels(sRasterOut, inStreamRaster, order)
  End Function

  ''' <summary>
  ''' Stream links: each link between sources, junctions and the stream's end gets its own id, 1, 2
  ''' ... in row order of its first cell; 0 (no data) off the streams.
  ''' </summary>
  Friend Function StreamLink(ByVal inStreamRaster As RasterFile, ByVal inDirRaster As RasterFile, ByVal sRasterOut As String) As RasterFile
    If inStreamRaster.Width <> inDirRaster.Width OrElse inStreamRaster.Height <> inDirRaster.Height Then Return Nothing
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(inDirRaster, valid)
    Dim stream As Boolean() = StreamCells(inStreamRaster)
    Dim heads As List(Of Integer) = Nothing
    Return WriteLabels(sRasterOut, inStreamRaster, LinkIds(stream, down, StreamInflow(stream, down), heads))
  End Function

  ''' <summary>
  ''' Writes one line per stream link (ID = link id) through its cell centres, on to the centre of
  ''' the stream cell it drains into, and leaves it open; links of one point are left out. When
  ''' sNodeOut is named, also writes (and closes) a point layer of the nodes: each link's first cell
  ''' (TYPE source or junction) and each end of a stream (TYPE outlet), ID the link there.
  ''' </summary>
  Private Function WriteStreams(ByVal template As RasterFile, ByVal stream As Boolean(), ByVal down As Integer(),
                                ByVal sStreamOut As String, ByVal sNodeOut As String, ByRef ids As Integer()) As OgrLayerInfo
    Dim inflow As Integer() = StreamInflow(stream, down)
    Dim heads As List(Of Integer) = Nothing
    ids = LinkIds(stream, down, inflow, heads)
    Dim lines As OgrLayerInfo = NewLayer(sStreamOut, template, OSGeo.OGR.wkbGeometryType.wkbLineString)
    If lines Is Nothing Then Return Nothing
    For k As Integer = 1 To heads.Count
      Dim g As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLineString)
      Dim j As Integer = heads(k - 1)
      Do
        Dim p As OSGeo.OGR.Geometry = CellCentre(template, j)
        g.AddPoint_2D(p.GetX(0), p.GetY(0))
        If ids(j) <> k Then Exit Do
        j = down(j)
      Loop While j >= 0 AndAlso stream(j)
      If g.GetPointCount() > 1 Then AddFeature(lines, g, k)
    Next
    If sNodeOut <> "" Then
      Dim nodes As OgrLayerInfo = NewLayer(sNodeOut, template, OSGeo.OGR.wkbGeometryType.wkbPoint, "TYPE")
      If nodes Is Nothing Then lines.DataSource.Dispose() : Return Nothing
      For i As Integer = 0 To stream.Length - 1
        If Not stream(i) Then Continue For
        If inflow(i) <> 1 Then AddFeature(nodes, CellCentre(template, i), ids(i), "TYPE", If(inflow(i) = 0, "source", "junction"))
        If down(i) < 0 OrElse Not stream(down(i)) Then AddFeature(nodes, CellCentre(template, i), ids(i), "TYPE", "outlet")
      Next
      nodes.DataSource.Dispose()
    End If
    Return lines
  End Function

  ''' <summary>
  ''' Stream lines (and nodes when sNodeOut is named) from a stream raster and its D8 directions.
  ''' </summary>
  Friend Function StreamRasterToFeatures(ByVal inStreamRaster As RasterFile, ByVal inDirRaster As RasterFile, ByVal sStreamOut As String,
                                         ByVal sNodeOut As String) As OgrLayerInfo
    If inStreamRaster.Width <> inDirRaster.Width OrElse inStreamRaster.Height <> inDirRaster.Height Then Return Nothing
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(inDirRaster, valid)
    Dim ids As Integer() = Nothing
    Return WriteStreams(inStreamRaster, StreamCells(inStreamRaster), down, sStreamOut, sNodeOut, ids)
  End Function

  ''' <summary>
  ''' Snaps each pour point to the centre of the cell of highest flow accumulation whose centre lies
  ''' within dDistance of it (the nearer on a tie; the point stays where no such cell holds data).
  ''' The output points carry ID, the input feature's id, and the value of the input field that
  ''' sOption names, when the input has such a field.
  ''' </summary>
  Friend Function SnapPourPoints(ByVal infs As OgrLayerInfo, ByVal sOutFeatureName As String, ByVal sprRaster As RasterFile,
                                 ByVal sOption As String, ByVal dDistance As Double) As OgrLayerInfo
    Dim valid As Boolean() = Nothing
    Dim acc As Double() = ReadGrid(sprRaster, valid)
    Dim gt As Double() = sprRaster.GeoTransform
    Dim w As Integer = sprRaster.Width
    Dim iField As Integer = If(sOption = "", -1, infs.Layer.GetLayerDefn().GetFieldIndex(sOption))
    Dim info As New OgrLayerInfo()
    If Not info.CreateLayer(sOutFeatureName, infs.Layer.GetSpatialRef(), OSGeo.OGR.wkbGeometryType.wkbPoint, 0) Then Return Nothing
    info.Layer.CreateField(New OSGeo.OGR.FieldDefn("ID", OSGeo.OGR.FieldType.OFTInteger), 1)
    If iField >= 0 Then
      info.Layer.CreateField(New OSGeo.OGR.FieldDefn(sOption, infs.Layer.GetLayerDefn().GetFieldDefn(iField).GetFieldType()), 1)
    End If
    Dim reach As Integer = CInt(Math.Ceiling(dDistance / Math.Abs(gt(1))))
    infs.Layer.ResetReading()
    Dim f As OSGeo.OGR.Feature = infs.Layer.GetNextFeature()
    While f IsNot Nothing
      Dim x As Double = f.GetGeometryRef().GetX(0), y As Double = f.GetGeometryRef().GetY(0)
      Dim cell As Integer = CellAt(sprRaster, x, y)
      Dim best As Integer = -1, bestD As Double = 0
      If cell >= 0 Then
        For r As Integer = Math.Max(0, cell \ w - reach) To Math.Min(sprRaster.Height - 1, cell \ w + reach)
          For c As Integer = Math.Max(0, cell Mod w - reach) To Math.Min(w - 1, cell Mod w + reach)
            Dim i As Integer = r * w + c
            Dim d As Double = Math.Sqrt((gt(0) + (c + 0.5) * gt(1) - x) ^ 2 + (gt(3) + (r + 0.5) * gt(5) - y) ^ 2)
            If Not valid(i) OrElse d > dDistance Then Continue For
            If best < 0 OrElse acc(i) > acc(best) OrElse (acc(i) = acc(best) AndAlso d < bestD) Then best = i : bestD = d
          Next
        Next
      End If
      Dim g As OSGeo.OGR.Geometry
      If best < 0 Then
        g = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPoint)
        g.AddPoint_2D(x, y)
      Else
        g = CellCentre(sprRaster, best)
      End If
      AddFeature(info, g, CInt(f.GetFID()), If(iField >= 0, sOption, ""), If(iField >= 0, f.GetFieldAsString(iField), ""))
      f.Dispose()
      f = infs.Layer.GetNextFeature()
    End While
    Return info
  End Function

  ''' <summary>
  ''' Basins of a D8 direction raster: without an outlet layer, every cell where flow ends (see
  ''' ExtractOutlets) starts a basin, numbered 1, 2 ... in row order; with one, each feature's point
  ''' (the centroid of other geometries) is an outlet numbered by the integer value of the field the
  ''' layer was opened with, or else by its place in the layer, 1, 2 ... Each cell takes the basin
  ''' of the first outlet on its downstream path, 0 (no data) for none.
  ''' </summary>
  Friend Function CreateWatershed(ByVal dirRaster As RasterFile, ByVal sRasterOut As String, ByVal outlets As OgrLayerInfo) As RasterFile
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(dirRaster, valid)
    Dim labels(down.Length - 1) As Integer
    Dim id As Integer = 0
    If outlets Is Nothing Then
      For i As Integer = 0 To down.Length - 1
        If valid(i) AndAlso down(i) < 0 Then id += 1 : labels(i) = id
      Next
    Else
      outlets.Layer.ResetReading()
      Dim f As OSGeo.OGR.Feature = outlets.Layer.GetNextFeature()
      While f IsNot Nothing
        id += 1
        Dim p As OSGeo.OGR.Geometry = f.GetGeometryRef().Centroid()
        Dim cell As Integer = CellAt(dirRaster, p.GetX(0), p.GetY(0))
        If cell >= 0 AndAlso valid(cell) Then labels(cell) = If(outlets.FieldName = "", id, f.GetFieldAsInteger(outlets.FieldName))
        f.Dispose()
        f = outlets.Layer.GetNextFeature()
      End While
    End If
    Return WriteLabels(sRasterOut, dirRaster, LabelUpstream(labels, down))
  End Function

  ''' <summary>
  ''' The downstream path of a D8 direction raster from the cell holding (x, y): 1 on each cell of
  ''' it (the start included), 0 (no data) elsewhere. Nothing when the point lies off the grid.
  ''' </summary>
  Friend Function TraceFlow(ByVal dirRaster As RasterFile, ByVal sRasterOut As String, ByVal x As Double, ByVal y As Double) As RasterFile
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(dirRaster, valid)
    Dim j As Integer = CellAt(dirRaster, x, y)
    If j < 0 Then Return Nothing
    Dim out(down.Length - 1) As Integer
    While j >= 0 AndAlso out(j) = 0
      out(j) = 1
      j = down(j)
    End While
    Return WriteLabels(sRasterOut, dirRaster, out)
  End Function

  ''' <summary>
  ''' The watershed of the cell holding (x, y) in a D8 direction raster: 1 on every cell that drains
  ''' to it (itself included), 0 (no data) elsewhere. Nothing when the point lies off the grid.
  ''' </summary>
  Friend Function CreatePointWatershed(ByVal dirRaster As RasterFile, ByVal sRasterOut As String, ByVal x As Double, ByVal y As Double) As RasterFile
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = DownstreamCells(dirRaster, valid)
    Dim cell As Integer = CellAt(dirRaster, x, y)
    If cell < 0 Then Return Nothing
    Dim labels(down.Length - 1) As Integer
    labels(cell) = 1
    Return WriteLabels(sRasterOut, dirRaster, LabelUpstream(labels, down))
  End Function

  ''' <summary>
  ''' Streams from an elevation raster: steepest-descent D8 flow; the cells whose upstream cell count
  ''' reaches dThreshhold (sOption "Area": dThreshhold is an area in map units, divided by the cell
  ''' area) are streams, written as lines (and nodes) as by StreamRasterToFeatures. When
  ''' sWatershedRaster is named, each cell there takes the id of the stream link it first drains
  ''' into, 0 (no data) for none.
  ''' </summary>
  Friend Function CreateStreams(ByVal elevRaster As RasterFile, ByVal sOutStream As String, ByVal sOption As String,
                                ByVal dThreshhold As Double, ByVal sOutNode As String, ByVal sWatershedRaster As String) As OgrLayerInfo
    Dim valid As Boolean() = Nothing
    Dim down As Integer() = SteepestCells(elevRaster, valid)
    Dim acc As Double() = Accumulate(down)
    Dim gt As Double() = elevRaster.GeoTransform
    If String.Equals(sOption, "Area", StringComparison.OrdinalIgnoreCase) Then dThreshhold /= Math.Abs(gt(1) * gt(5))
    Dim stream(down.Length - 1) As Boolean
    For i As Integer = 0 To down.Length - 1
      stream(i) = valid(i) AndAlso acc(i) >= dThreshhold
    Next
    Dim ids As Integer() = Nothing
    Dim lines As OgrLayerInfo = WriteStreams(elevRaster, stream, down, sOutStream, sOutNode, ids)
    If lines IsNot Nothing AndAlso sWatershedRaster <> "" Then
      Dim basins As RasterFile = WriteLabels(sWatershedRaster, elevRaster, LabelUpstream(ids, down))
      If basins Is Nothing Then lines.DataSource.Dispose() : Return Nothing
      basins.Close()
    End If
    Return lines
  End Function
End Module
End Namespace
