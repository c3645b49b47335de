Namespace GeoData
''' <summary>
''' Holds one grid's extent, cell sizes, tolerance and projection, plus its sample points and
''' reaches. Set the bounds before ToleranceValue, because the tolerance floor is derived from them.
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
  ''' Field initializers run in order, so this is built from the default Tolerance (1e-10). Keep it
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
    ' The bytes are listed most significant first.
    Dim b(3) As [Byte]
    b(0) = &HFF
    b(1) = &H7F
    b(2) = &HFF
    b(3) = &HFF
    ' Reversing them is right only if BitConverter reads little-endian, which holds for the .NET
    ' Framework on Windows.
    Array.Reverse(b)
    LowestFloat = BitConverter.ToSingle(b, 0)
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
      ' These are the largest absolute bound coordinates, not extents.
      Dim BboxWidth As Double = Math.Max(Math.Abs(SouthBound), Math.Abs(WestBound))
      Dim BboxHeight As Double = Math.Max(Math.Abs(NorthBound), Math.Abs(EastBound))
      Dim maxBoxDimension As Double = Math.Max(BboxWidth, BboxHeight)
      ' For example, with bounds reaching 500000 the floor is 5e-8, so setting 1e-9 stores 5e-8.
      ' With all bounds at zero the floor is zero, and a zero or negative value is then stored as
      ' zero.
      Dim minResolution As Double = (maxBoxDimension * 0.0000000000001) ' recommended 1/10^13 of the bounding box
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
End Class
End Namespace
