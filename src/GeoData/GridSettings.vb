Namespace GeoData
''' <summary>
''' Holds one grid's extent, cell sizes, tolerance and projection, plus its sample points and
''' reaches. Set the bounds before ToleranceValue, because the tolerance floor is derived from them.
''' As a TIN model: Samples are the nodes (X, Y, Elevation); Indices hold the triangles, three node
''' indexes each, counterclockwise; Wkt and SpatialReference give its reference. Load and Save read
''' and write it as a text file of its own (see Save); Triangulate rebuilds the triangles from the
''' nodes; HeightAt interpolates a height linearly in the triangle that holds a point.
''' </summary>
Friend Class GridSettings
#Region "Membre variable"
  Protected ColumnTotal As Integer
  Protected RowTotal As Integer
  Protected CellCount As Integer
  Protected CurrentColumn As Integer
  Protected CurrentRow As Integer
  Protected StartIndex As Integer
  Protected EndIndex As Integer
  Protected WidthScale As Single
  Protected HeightScale As Single
  Protected WestBound As Double
  Protected SouthBound As Double
  Protected EastBound As Double
  Protected NorthBound As Double
  Protected ModelId As Integer
  Protected SampleList As List(Of Point)
  Protected LinkList As List(Of Reach)
  Protected IndexList As List(Of Integer)
  Protected CurrentSample As Point
  Protected CurrentLink As Reach
  Protected HeaderCode As Integer
  Protected TileSize As Integer
  Protected TileCount As Integer
  Protected LevelCount As Integer
  Protected BandCount As Integer
  Protected StripCount As Integer
  Protected StripHeight As Integer
  Protected Depth As Integer
  Protected Precision As Integer
  Protected Iterations As Integer
  Protected MaxStep As Integer
  Protected SearchRadius As Integer
  Protected NeighborCount As Integer
  Protected ValueCount As Integer
  Protected Flags As Integer
  Protected LowestFloat As Single
  Protected Digits As Integer = 11
  Protected Tolerance As Double = 0.00001
  ''' <summary>
  ''' Field initializers run in order, so this is the square of the default Tolerance (1e-10). Keep it
  ''' in step with Tolerance; the ToleranceValue setter updates both.
  ''' </summary>
  Protected ToleranceSquared As Double = Tolerance * Tolerance
  Protected Pi As Double = 4 * Math.Atan(1)
  Protected WktText As String
  Protected Projection As OSGeo.OSR.SpatialReference
  Protected UnitName As String
  Protected Comment As String
  Protected Scale As Double
  Protected InvalidIndex As Integer = -2000000000
  Protected UseCache As Boolean = True
  Private Const ResolutionDigits As Integer = 13
  Protected MaxCellCount As Long = 1000000
#End Region

  ''' <summary>
  ''' The three lists start empty, not Nothing, so callers can add to them straight away.
  ''' </summary>
  Friend Sub New()
    SampleList = New System.Collections.Generic.List(Of Point)
    LinkList = New System.Collections.Generic.List(Of Reach)
    IndexList = New System.Collections.Generic.List(Of Integer)
    HeaderCode = 9994
    ModelId = 70001
    Comment = String.Empty
    LowestFloat = Single.MinValue
  End Sub
#Region "Eigenschappen"
  Public ReadOnly Property MaxCells() As Long
    Get
      Return MaxCellCount
    End Get
  End Property
  Friend Property ColumnCount() As Integer
    Get
      Return ColumnTotal
    End Get
    Set(ByVal value As Integer)
      ColumnTotal = value
    End Set
  End Property
  Friend Property RowCount() As Integer
    Get
      Return RowTotal
    End Get
    Set(ByVal value As Integer)
      RowTotal = value
    End Set
  End Property
  Friend Property ColumnIndex() As Integer
    Get
      Return CurrentColumn
    End Get
    Set(ByVal value As Integer)
      CurrentColumn = value
    End Set
  End Property
  Friend Property RowIndex() As Integer
    Get
      Return CurrentRow
    End Get
    Set(ByVal value As Integer)
      CurrentRow = value
    End Set
  End Property
  ''' <summary>
  ''' The setters store the caller's list reference. Later changes made through either reference are
  ''' seen by both.
  ''' </summary>
  Friend Property Indices() As List(Of Integer)
    Get
      Return IndexList
    End Get
    Set(ByVal value As List(Of Integer))
      IndexList = value
    End Set
  End Property
  Friend Property CellWidth() As Single
    Get
      Return WidthScale
    End Get
    Set(ByVal value As Single)
      WidthScale = value
    End Set
  End Property
  Friend Property CellHeight() As Single
    Get
      Return HeightScale
    End Get
    Set(ByVal value As Single)
      HeightScale = value
    End Set
  End Property
  Friend Property MinX() As Double
    Get
      Return WestBound
    End Get
    Set(ByVal value As Double)
      WestBound = value
    End Set
  End Property
  Friend Property MinY() As Double
    Get
      Return SouthBound
    End Get
    Set(ByVal value As Double)
      SouthBound = value
    End Set
  End Property
  Friend Property MaxX() As Double
    Get
      Return EastBound
    End Get
    Set(ByVal value As Double)
      EastBound = value
    End Set
  End Property
  Friend Property MaxY() As Double
    Get
      Return NorthBound
    End Get
    Set(ByVal value As Double)
      NorthBound = value
    End Set
  End Property
  ''' <summary>
  ''' This value is fixed in the constructor and cannot be set.
  ''' </summary>
  Friend ReadOnly Property LowestValue() As Single
    Get
      Return LowestFloat
    End Get
  End Property
  Friend Property ModelCode() As Integer
    Get
      Return ModelId
    End Get
    Set(ByVal value As Integer)
      ModelId = value
    End Set
  End Property
  Friend Property Samples() As List(Of Point)
    Get
      Return SampleList
    End Get
    Set(ByVal value As List(Of Point))
      SampleList = value
    End Set
  End Property
  Friend Property Links() As List(Of Reach)
    Get
      Return LinkList
    End Get
    Set(ByVal value As List(Of Reach))
      LinkList = value
    End Set
  End Property
  Friend Property ToleranceValue() As Double
    Get
      Return Tolerance
    End Get
    Set(ByVal value As Double)
      Dim maxAbsSouthWest As Double = Math.Max(Math.Abs(SouthBound), Math.Abs(WestBound))
      Dim maxAbsNorthEast As Double = Math.Max(Math.Abs(NorthBound), Math.Abs(EastBound))
      Dim maxAbsCoordinate As Double = Math.Max(maxAbsSouthWest, maxAbsNorthEast)
      ' For example, with bounds reaching 500000 the floor is 5e-8, so setting 1e-9 stores 5e-8.
      ' With all bounds at zero the floor is zero, and a zero or negative value is then stored as
      ' zero.
      Dim minResolution As Double = (maxAbsCoordinate * 0.0000000000001) ' recommended 1/10^13 of the largest absolute coordinate
      ' A value equal to the floor takes the Else branch, which gives the same result.
      If value > minResolution Then
        Tolerance = value
        ToleranceSquared = Tolerance * Tolerance
      Else
        Tolerance = minResolution
        ToleranceSquared = Tolerance * Tolerance
      End If
    End Set
  End Property
  Friend Property Wkt() As String
    Get
      Return WktText
    End Get
    Set(ByVal value As String)
      WktText = value
    End Set
  End Property
  Public Property SpatialReference() As OSGeo.OSR.SpatialReference
    Get
      Return Projection
    End Get
    Set(ByVal value As OSGeo.OSR.SpatialReference)
      Projection = value
    End Set
  End Property
  Friend Property Units() As String
    Get
      Return UnitName
    End Get
    Set(ByVal value As String)
      UnitName = value
    End Set
  End Property
  Friend Property Description() As String
    Get
      Return Comment
    End Get
    Set(ByVal value As String)
      Comment = value
    End Set
  End Property
#End Region
#Region "TIN model"
  ''' <summary>
  ''' True when a file or folder stands at sPath, so a TIN written there would replace it.
  ''' </summary>
  Friend Shared Function Exists(ByVal sPath As String) As Boolean
    If String.IsNullOrEmpty(sPath) Then Return False
    Return IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath)
  End Function

  Friend Shared Function TinExists(ByVal sPath As String) As Boolean
    Return Exists(sPath)
  End Function

  ''' <summary>
  ''' Reads the TIN file written by Save. False when there is no such file or it is not one.
  ''' </summary>
  Friend Function Load(ByVal sPath As String) As Boolean
    If String.IsNullOrEmpty(sPath) OrElse Not IO.File.Exists(sPath) Then Return False
    Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Try
      Dim lines As String() = IO.File.ReadAllLines(sPath)
      Dim head As String() = lines(0).Split(" "c)
      If head(0) <> "TIN" OrElse CInt(head(1)) <> HeaderCode Then Return False
      ModelId = CInt(head(2))
      WktText = lines(1).Substring(4)
      Projection = If(WktText = "", Nothing, New OSGeo.OSR.SpatialReference(WktText))
      Dim n As Integer = CInt(lines(2).Split(" "c)(1))
      SampleList = New List(Of Point)
      For i As Integer = 0 To n - 1
        Dim v As String() = lines(3 + i).Split(" "c)
        SampleList.Add(New Point(Double.Parse(v(0), inv), Double.Parse(v(1), inv), Single.Parse(v(2), inv), 0))
      Next
      Dim m As Integer = CInt(lines(3 + n).Split(" "c)(1))
      IndexList = New List(Of Integer)
      For i As Integer = 0 To m - 1
        For Each v As String In lines(4 + n + i).Split(" "c)
          IndexList.Add(CInt(v))
        Next
      Next
      UpdateBounds()
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Friend Function OpenTin(ByVal sPath As String) As Boolean
    Return Load(sPath)
  End Function

  ''' <summary>
  ''' Writes the TIN as text, invariant culture: "TIN 9994 70001", "WKT " and the reference on one
  ''' line, "NODES n" and n lines "x y z", "TRIANGLES m" and m lines of three node indexes.
  ''' </summary>
  Friend Function Save(ByVal sPath As String) As Boolean
    Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Dim sb As New Text.StringBuilder()
    sb.Append("TIN " & HeaderCode & " " & ModelId & vbLf)
    sb.Append("WKT " & If(WktText, "").Replace(vbCr, "").Replace(vbLf, "") & vbLf)
    sb.Append("NODES " & SampleList.Count & vbLf)
    For Each p As Point In SampleList
      sb.Append(p.X.ToString("R", inv) & " " & p.Y.ToString("R", inv) & " " & p.Elevation.ToString("R", inv) & vbLf)
    Next
    sb.Append("TRIANGLES " & (IndexList.Count \ 3) & vbLf)
    For t As Integer = 0 To IndexList.Count - 3 Step 3
      sb.Append(IndexList(t) & " " & IndexList(t + 1) & " " & IndexList(t + 2) & vbLf)
    Next
    Try
      IO.File.WriteAllText(sPath, sb.ToString())
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Sets the bounds to the extent of the samples.
  ''' </summary>
  Friend Sub UpdateBounds()
    If SampleList.Count = 0 Then Return
    WestBound = SampleList.Min(Function(p) p.X)
    EastBound = SampleList.Max(Function(p) p.X)
    SouthBound = SampleList.Min(Function(p) p.Y)
    NorthBound = SampleList.Max(Function(p) p.Y)
  End Sub

  ''' <summary>
  ''' Rebuilds Indices as the Delaunay triangulation of Samples (Bowyer-Watson, from a large enclosing
  ''' triangle). A sample within ToleranceValue in x and y of an earlier one is dropped first, so the
  ''' earlier height stays. Collinear samples make no triangle.
  ''' </summary>
  Friend Sub Triangulate()
    Dim seen As New HashSet(Of String)
    SampleList = SampleList.Where(Function(p) seen.Add(Math.Round(p.X / Tolerance) & "," & Math.Round(p.Y / Tolerance))).ToList()
    IndexList = New List(Of Integer)
    Dim n As Integer = SampleList.Count
    If n < 3 Then Return
    UpdateBounds()
    Dim cx As Double = (WestBound + EastBound) / 2
    Dim cy As Double = (SouthBound + NorthBound) / 2
    Dim d As Double = 1000 * Math.Max(Math.Max(EastBound - WestBound, NorthBound - SouthBound), Tolerance)
    Dim px(n + 2) As Double
    Dim py(n + 2) As Double
    For i As Integer = 0 To n - 1
      px(i) = SampleList(i).X - cx
      py(i) = SampleList(i).Y - cy
    Next
    px(n) = -d : py(n) = -d
    px(n + 1) = d : py(n + 1) = -d
    px(n + 2) = 0 : py(n + 2) = d
    Dim tris As New List(Of Integer())
    tris.Add(New Integer() {n, n + 1, n + 2})
    For i As Integer = 0 To n - 1
      Dim keep As New List(Of Integer())
      Dim edges As New List(Of Integer())
      Dim keys As New HashSet(Of Long)
      For Each t As Integer() In tris
        If InCircle(px, py, t, px(i), py(i)) Then
          For k As Integer = 0 To 2
            edges.Add(New Integer() {t(k), t((k + 1) Mod 3)})
            keys.Add(CLng(t(k)) * (n + 3) + t((k + 1) Mod 3))
          Next
        Else
          keep.Add(t)
        End If
      Next
      ' An edge shared by two dropped triangles appears in both directions; the others bound the hole.
      For Each e As Integer() In edges
        If Not keys.Contains(CLng(e(1)) * (n + 3) + e(0)) Then keep.Add(New Integer() {e(0), e(1), i})
      Next
      tris = keep
    Next
    For Each t As Integer() In tris
      If t(0) < n AndAlso t(1) < n AndAlso t(2) < n Then IndexList.AddRange(t)
    Next
  End Sub

  ''' <summary>
  ''' True when (x, y) lies strictly inside the circumcircle of the counterclockwise triangle t.
  ''' </summary>
  Private Shared Function InCircle(ByVal px As Double(), ByVal py As Double(), ByVal t As Integer(), ByVal x As Double, ByVal y As Double) As Boolean
    Dim ax As Double = px(t(0)) - x, ay As Double = py(t(0)) - y
    Dim bx As Double = px(t(1)) - x, by As Double = py(t(1)) - y
    Dim qx As Double = px(t(2)) - x, qy As Double = py(t(2)) - y
    Dim det As Double = (ax * ax + ay * ay) * (bx * qy - qx * by) - (bx * bx + by * by) * (ax * qy - qx * ay) + (qx * qx + qy * qy) * (ax * by - bx * ay)
    Return det > 0
  End Function

  ''' <summary>
  ''' The number of the triangle (its place in Indices divided by three) that holds (x, y), edges
  ''' included; -1 outside the TIN.
  ''' </summary>
  Friend Function TriangleAt(ByVal x As Double, ByVal y As Double) As Integer
    For t As Integer = 0 To IndexList.Count \ 3 - 1
      Dim w As Double() = Barycentric(t, x, y)
      If w(0) >= -0.000000001 AndAlso w(1) >= -0.000000001 AndAlso w(2) >= -0.000000001 Then Return t
    Next
    Return -1
  End Function

  ''' <summary>
  ''' The weights of the three nodes of triangle t at (x, y); they sum to one.
  ''' </summary>
  Friend Function Barycentric(ByVal t As Integer, ByVal x As Double, ByVal y As Double) As Double()
    Dim a As Point = SampleList(IndexList(3 * t))
    Dim b As Point = SampleList(IndexList(3 * t + 1))
    Dim c As Point = SampleList(IndexList(3 * t + 2))
    Dim area As Double = (b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)
    If area = 0 Then Return New Double() {-1, -1, -1}
    Dim wa As Double = ((b.X - x) * (c.Y - y) - (c.X - x) * (b.Y - y)) / area
    Dim wb As Double = ((c.X - x) * (a.Y - y) - (a.X - x) * (c.Y - y)) / area
    Return New Double() {wa, wb, 1 - wa - wb}
  End Function

  ''' <summary>
  ''' The height at (x, y), linear in the triangle that holds the point; NaN outside the TIN.
  ''' </summary>
  Friend Function HeightAt(ByVal x As Double, ByVal y As Double) As Double
    Dim t As Integer = TriangleAt(x, y)
    If t < 0 Then Return Double.NaN
    Dim w As Double() = Barycentric(t, x, y)
    Return w(0) * SampleList(IndexList(3 * t)).Elevation + w(1) * SampleList(IndexList(3 * t + 1)).Elevation + w(2) * SampleList(IndexList(3 * t + 2)).Elevation
  End Function
#End Region
End Class
End Namespace
