' Defines small value holders and comparers for geometry work and GDAL/OGR layer handling. Most
' classes only carry values through properties backed by protected fields, so subclasses can reach
' the state directly. DoubleComparer supplies the tolerance-based three-way comparison that
' PointDComparerY uses for its epsilon ordering, and NodeComparer orders GroupNode instances. The
' list holders and OgrLayerInfo keep the references handed to them rather than copies, so a caller
' and a holder share the same lists and OGR objects. No class here checks its inputs or keeps its
' values consistent with each other; ranges and statistics are whatever callers store.
Namespace GeoData

Friend NotInheritable Class DoubleComparer
    ''' <summary>
    ''' The private constructor prevents instances, leaving only the shared CompareValues.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' 0 when a and b lie within epsilon of each other, else -1 when a is the smaller, 1 when b is.
    ''' </summary>
    Friend Shared Function CompareValues(ByVal a As Double, ByVal b As Double, ByVal epsilon As Double) As Integer
        ' With epsilon 0.1, (1.0, 1.05) gives 0, (1.0, 1.2) gives -1 and (1.2, 1.0) gives 1.
        ' Closeness is not transitive: 0 and 0.08 match, and 0.08 and 0.16 match, yet 0 and 0.16
        ' do not, so an ordering built on it holds only for values more than epsilon apart.
        If Math.Abs(a - b) <= epsilon Then Return 0
        ' A NaN argument fails both the tolerance test and a < b, so it yields 1.
        Return If(a < b, -1, 1)
    End Function
End Class

Friend Class RandomSampler
    Private Const DefaultSeed As Integer = 57113
    Private _random As Random
    Private _points As List(Of Point)

    ''' <summary>
    ''' Keeps the caller's list itself, not a copy, and seeds Random so that a given seed reproduces
    ''' the same sequence of draws.
    ''' </summary>
    Private Sub New(ByVal points As List(Of Point), ByVal seed As Integer)
        Me._points = points
        Me._random = New Random(seed)
    End Sub
End Class

''' <summary>
''' Pairs a list of GeoPoint with an integer offset; the offset is stored as given and is never
''' checked against the list's size.
''' </summary>
Friend Class IndexedBwList
    Protected _offset As Integer
    Protected _items As List(Of GeoPoint)

    ''' <summary>
    ''' Starts at offset 0 with an empty list of its own.
    ''' </summary>
    Public Sub New()
        Me._offset = 0
        Me._items = New List(Of GeoPoint)
    End Sub

    ''' <summary>
    ''' Stores the caller's list reference, so later changes made to that list through either side
    ''' are seen by both.
    ''' </summary>
    Friend Sub New(ByVal startOffset As Integer, ByRef list As List(Of GeoPoint))
        Me._offset = startOffset
        Me._items = list
    End Sub

    ''' <summary>
    ''' Accepts any integer, negative included; nothing ties it to Items.
    ''' </summary>
    Public Property Offset() As Integer
        Get
            Return Me._offset
        End Get
        Set(ByVal Value As Integer)
            Me._offset = Value
        End Set
    End Property

    Public Property Items() As List(Of GeoPoint)
        Get
            Return Me._items
        End Get
        Set(ByVal Value As List(Of GeoPoint))
            Me._items = Value
        End Set
    End Property
End Class

''' <summary>
''' Like IndexedBwList, but holds several GeoPoint lists (groups) under one offset.
''' </summary>
Friend Class NestedBwList
    Protected _offset As Integer
    Protected _groups As List(Of List(Of GeoPoint))

    Public Sub New()
        Me._offset = 0
        Me._groups = New List(Of List(Of GeoPoint))
    End Sub

    ''' <summary>
    ''' Wraps the single list as the first and only group; the list itself is shared, not copied.
    ''' </summary>
    Public Sub New(ByVal startOffset As Integer, ByRef list As List(Of GeoPoint))
        Me._offset = startOffset
        Me._groups = New List(Of List(Of GeoPoint))
        Me._groups.Add(list)
    End Sub

    ''' <summary>
    ''' Adopts the caller's outer list directly, so groups the caller adds or removes later show up
    ''' here too.
    ''' </summary>
    Public Sub New(ByVal startOffset As Integer, ByRef lists As List(Of List(Of GeoPoint)))
        Me._offset = startOffset
        Me._groups = lists
    End Sub

    Public Property Offset() As Integer
        Get
            Return Me._offset
        End Get
        Set(ByVal Value As Integer)
            Me._offset = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Groups replaces the whole outer list reference, so the previous groups are no longer
    ''' reachable through this object.
    ''' </summary>
    Public Property Groups() As List(Of List(Of GeoPoint))
        Get
            Return Me._groups
        End Get
        Set(ByVal Value As List(Of List(Of GeoPoint)))
            Me._groups = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds GDAL/OGR objects and settings for one vector layer. Only DeleteDataSource disposes the
''' DataSource; otherwise its release stays with whoever opens the layer.
''' </summary>
Friend Class OgrLayerInfo
    Protected _path As String
    Protected _dataSource As OSGeo.OGR.DataSource
    Protected _layer As OSGeo.OGR.Layer
    Protected _featureDefn As OSGeo.OGR.FeatureDefn
    Protected _geometryType As OSGeo.OGR.wkbGeometryType
    Protected _driverName As String
    Protected _layerName As String
    Protected _driver As OSGeo.OGR.Driver
    Protected _projection As String
    ''' <summary>
    ''' Maps string keys to string values; this class neither builds nor reads it.
    ''' </summary>
    Protected _options As Dictionary(Of String, String)
    Protected _outputPath As String
    Protected _spatialRef As OSGeo.OSR.SpatialReference

    ''' <summary>
    ''' Strings start empty and OGR objects start as Nothing. Options also stays Nothing rather than
    ''' an empty dictionary, so code that reads Options must test for Nothing first. GeometryType
    ''' stays wkbUnknown until a caller sets it.
    ''' </summary>
    Public Sub New()
        Me._outputPath = String.Empty
        Me._path = String.Empty
        Me._dataSource = Nothing
        Me._layer = Nothing
        Me._featureDefn = Nothing
        Me._geometryType = OSGeo.OGR.wkbGeometryType.wkbUnknown
        Me._driverName = String.Empty
        Me._layerName = String.Empty
        Me._driver = Nothing
        Me._projection = String.Empty
        Me._options = Nothing
        Me._spatialRef = Nothing
    End Sub

    Public Property Path() As String
        Get
            Return Me._path
        End Get
        Set(ByVal Value As String)
            Me._path = Value
        End Set
    End Property

    Public Property DataSource() As OSGeo.OGR.DataSource
        Get
            Return Me._dataSource
        End Get
        Set(ByVal Value As OSGeo.OGR.DataSource)
            Me._dataSource = Value
        End Set
    End Property

    Public Property Layer() As OSGeo.OGR.Layer
        Get
            Return Me._layer
        End Get
        Set(ByVal Value As OSGeo.OGR.Layer)
            Me._layer = Value
        End Set
    End Property

    Public Property GeometryType() As OSGeo.OGR.wkbGeometryType
        Get
            Return Me._geometryType
        End Get
        Set(ByVal Value As OSGeo.OGR.wkbGeometryType)
            Me._geometryType = Value
        End Set
    End Property

    Public Property DriverName() As String
        Get
            Return Me._driverName
        End Get
        Set(ByVal Value As String)
            Me._driverName = Value
        End Set
    End Property

    Public Property LayerName() As String
        Get
            Return Me._layerName
        End Get
        Set(ByVal Value As String)
            Me._layerName = Value
        End Set
    End Property

    Public Property Driver() As OSGeo.OGR.Driver
        Get
            Return Me._driver
        End Get
        Set(ByVal Value As OSGeo.OGR.Driver)
            Me._driver = Value
        End Set
    End Property

    Public Property Projection() As String
        Get
            Return Me._projection
        End Get
        Set(ByVal Value As String)
            Me._projection = Value
        End Set
    End Property

    Public Property Options() As Dictionary(Of String, String)
        Get
            Return Me._options
        End Get
        Set(ByVal Value As Dictionary(Of String, String))
            Me._options = Value
        End Set
    End Property

    Public Property OutputPath() As String
        Get
            Return Me._outputPath
        End Get
        Set(ByVal Value As String)
            Me._outputPath = Value
        End Set
    End Property

    Public Property SpatialReference() As OSGeo.OSR.SpatialReference
        Get
            Return Me._spatialRef
        End Get
        Set(ByVal Value As OSGeo.OSR.SpatialReference)
            Me._spatialRef = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds statistics for one labelled quantity but computes nothing itself: Mean, Variance and
''' Deviation are stored values that are never derived here from Sum and SumSquares, so callers must
''' set them after updating the sums.
''' </summary>
Friend Class ExtentInfo
    Protected _min As Double
    Protected _max As Double
    Protected _sum As Double
    Protected _sumSquares As Double
    Protected _label As String
    Protected _mean As Double
    Protected _variance As Double
    Protected _deviation As Double

    ''' <summary>
    ''' Min starts at Double.MaxValue and Max at Double.MinValue (the most negative double), so the
    ''' first value compared against either replaces it. Until then Min &gt; Max marks an extent
    ''' that has seen no values.
    ''' </summary>
    Public Sub New()
        Me._min = Double.MaxValue
        Me._max = Double.MinValue
        Me._sum = 0
        Me._sumSquares = 0
        Me._label = ""
        Me._mean = 0
        Me._variance = 0
        Me._deviation = 0
    End Sub

    Public Property Min() As Double
        Get
            Return Me._min
        End Get
        Set(ByVal Value As Double)
            Me._min = Value
        End Set
    End Property

    Public Property Max() As Double
        Get
            Return Me._max
        End Get
        Set(ByVal Value As Double)
            Me._max = Value
        End Set
    End Property

    Public Property Sum() As Double
        Get
            Return Me._sum
        End Get
        Set(ByVal Value As Double)
            Me._sum = Value
        End Set
    End Property

    Public Property SumSquares() As Double
        Get
            Return Me._sumSquares
        End Get
        Set(ByVal Value As Double)
            Me._sumSquares = Value
        End Set
    End Property

    Public Property Label() As String
        Get
            Return Me._label
        End Get
        Set(ByVal Value As String)
            Me._label = Value
        End Set
    End Property

    Public Property Mean() As Double
        Get
            Return Me._mean
        End Get
        Set(ByVal Value As Double)
            Me._mean = Value
        End Set
    End Property

    Public Property Variance() As Double
        Get
            Return Me._variance
        End Get
        Set(ByVal Value As Double)
            Me._variance = Value
        End Set
    End Property

    Public Property Deviation() As Double
        Get
            Return Me._deviation
        End Get
        Set(ByVal Value As Double)
            Me._deviation = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds per-axis ranges for X, Y, Z, M and P plus scale, offset, rotation and tolerance settings,
''' with no logic beyond get and set.
''' </summary>
Friend Class StatisticsSummary
    Protected _minX As Double
    Protected _maxX As Double
    Protected _minY As Double
    Protected _maxY As Double
    Protected _minZ As Double
    Protected _maxZ As Double
    Protected _minM As Double
    Protected _maxM As Double
    Protected _minP As Double
    Protected _maxP As Double
    Protected _scale As Double
    Protected _offset As Double
    Protected _rotation As Double
    Protected _tolerance As Double

    ''' <summary>
    ''' Only the X range starts at the MaxValue/MinValue pair, so the first value in a running
    ''' minimum or maximum over X replaces it. Every other field, including the Y, Z, M and P
    ''' ranges, starts at 0.
    ''' </summary>
    Public Sub New()
        Me._minX = Double.MaxValue
        Me._maxX = Double.MinValue
        Me._minY = 0
        Me._maxY = 0
        Me._minZ = 0
        Me._maxZ = 0
        Me._minM = 0
        Me._maxM = 0
        Me._minP = 0
        Me._maxP = 0
        Me._scale = 0
        Me._offset = 0
        Me._rotation = 0
        Me._tolerance = 0
    End Sub

    Public Property MinX() As Double
        Get
            Return Me._minX
        End Get
        Set(ByVal Value As Double)
            Me._minX = Value
        End Set
    End Property

    Public Property MaxX() As Double
        Get
            Return Me._maxX
        End Get
        Set(ByVal Value As Double)
            Me._maxX = Value
        End Set
    End Property

    Public Property MinY() As Double
        Get
            Return Me._minY
        End Get
        Set(ByVal Value As Double)
            Me._minY = Value
        End Set
    End Property

    Public Property MaxY() As Double
        Get
            Return Me._maxY
        End Get
        Set(ByVal Value As Double)
            Me._maxY = Value
        End Set
    End Property

    Public Property MinZ() As Double
        Get
            Return Me._minZ
        End Get
        Set(ByVal Value As Double)
            Me._minZ = Value
        End Set
    End Property

    Public Property MaxZ() As Double
        Get
            Return Me._maxZ
        End Get
        Set(ByVal Value As Double)
            Me._maxZ = Value
        End Set
    End Property

    Public Property MinM() As Double
        Get
            Return Me._minM
        End Get
        Set(ByVal Value As Double)
            Me._minM = Value
        End Set
    End Property

    Public Property MaxM() As Double
        Get
            Return Me._maxM
        End Get
        Set(ByVal Value As Double)
            Me._maxM = Value
        End Set
    End Property

    Public Property MinP() As Double
        Get
            Return Me._minP
        End Get
        Set(ByVal Value As Double)
            Me._minP = Value
        End Set
    End Property

    Public Property MaxP() As Double
        Get
            Return Me._maxP
        End Get
        Set(ByVal Value As Double)
            Me._maxP = Value
        End Set
    End Property

    Public Property Scale() As Double
        Get
            Return Me._scale
        End Get
        Set(ByVal Value As Double)
            Me._scale = Value
        End Set
    End Property

    Public Property Offset() As Double
        Get
            Return Me._offset
        End Get
        Set(ByVal Value As Double)
            Me._offset = Value
        End Set
    End Property

    Public Property Rotation() As Double
        Get
            Return Me._rotation
        End Get
        Set(ByVal Value As Double)
            Me._rotation = Value
        End Set
    End Property

    Public Property Tolerance() As Double
        Get
            Return Me._tolerance
        End Get
        Set(ByVal Value As Double)
            Me._tolerance = Value
        End Set
    End Property
End Class

''' <summary>
''' Wraps one Point, held as given, with a weight and a cost that are both 0 until set.
''' </summary>
Friend Class WeightedItem
    Protected _item As Point
    Protected _weight As Double
    Protected _cost As Double

    Friend Sub New(ByVal V As Point)
        Me._item = V
        Me._weight = 0
        Me._cost = 0
    End Sub

    Public Property Item() As Point
        Get
            Return Me._item
        End Get
        Set(ByVal Value As Point)
            Me._item = Value
        End Set
    End Property

    Public Property Weight() As Double
        Get
            Return Me._weight
        End Get
        Set(ByVal Value As Double)
            Me._weight = Value
        End Set
    End Property

    Public Property Cost() As Double
        Get
            Return Me._cost
        End Get
        Set(ByVal Value As Double)
            Me._cost = Value
        End Set
    End Property
End Class

Friend Class GroupNode
    Protected _index As Integer
    Protected _score As Double
    Protected _parent As Point
    Protected _children As List(Of Point)

    ''' <summary>
    ''' Starts with Score 0, no Parent and an empty Children list of its own, so children can be
    ''' added at once without a null check.
    ''' </summary>
    Friend Sub New(ByVal V As Integer)
        Me._index = V
        Me._score = 0
        Me._parent = Nothing
        Me._children = New List(Of Point)
    End Sub

    Public Property Index() As Integer
        Get
            Return Me._index
        End Get
        Set(ByVal Value As Integer)
            Me._index = Value
        End Set
    End Property

    Public Property Score() As Double
        Get
            Return Me._score
        End Get
        Set(ByVal Value As Double)
            Me._score = Value
        End Set
    End Property

    Public Property Parent() As Point
        Get
            Return Me._parent
        End Get
        Set(ByVal Value As Point)
            Me._parent = Value
        End Set
    End Property

    Public Property Children() As List(Of Point)
        Get
            Return Me._children
        End Get
        Set(ByVal Value As List(Of Point))
            Me._children = Value
        End Set
    End Property

    ''' <summary>
    ''' The text is in Italian: index 4 with score 12.5 gives "Polilinea id=4 e quota=12.5", with
    ''' the number formatted by the current culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me._index = 0 Then
            Return String.Format("Polilinea id={0} e quota={1}", Me._index, Me._score)
        Else
            Return String.Format("Polilinea id={0} e quota={1}", Me._index, Me._score)
        End If
    End Function
End Class

''' <summary>
''' Sorting with this comparer puts the highest Score first, and equal scores fall back to ascending
''' Index. For example, nodes (Index 2, Score 5), (1, 5) and (3, 9) sort as 3, 1, 2.
''' </summary>
Friend Class NodeComparer : Implements IComparer(Of GroupNode)
    Public Function Compare(ByVal t1 As GroupNode, ByVal t2 As GroupNode) As Integer Implements IComparer(Of GroupNode).Compare
        ' Any exception, such as the NullReferenceException raised when either node is Nothing,
        ' becomes 0, so that node compares equal. A NaN Score fails both score tests, so such
        ' nodes are ordered by Index alone.
        Try
            If t1.Score > t2.Score Then Return -1
            If t1.Score < t2.Score Then Return 1
            If t1.Index < t2.Index Then Return -1
            If t1.Index > t2.Index Then Return 1
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class

End Namespace
