' Holds one sample's X and Y, a Single elevation and weight, an integer index and an optional
' TreeNode. GridSettings.Load builds these from TIN nodes with weight 0, and GridSettings reads X,
' Y and Elevation back. ToString shows only the index when no node is set. Otherwise it shows
' levels taken from that node and from its right child.
Namespace GeoData
Friend Class Point
#Region "Membre variable"
  Protected XCoord As Double
  Protected YCoord As Double
  ''' <summary>
  ''' This is a Single, so elevations given as Double are narrowed. GridSettings.Save writes this
  ''' value with round-trip formatting.
  ''' </summary>
  Protected ElevationValue As Single
  Protected WeightValue As Single
  Protected CellRef As TreeNode
  Protected IndexValue As Integer
#End Region

  ''' <summary>
  ''' Index starts at 0 and Cell at Nothing.
  ''' </summary>
  Friend Sub New(ByVal ax As Double, ByVal ay As Double, ByVal aElevation As Single, ByVal aWeight As Single)
    XCoord = ax
    YCoord = ay
    ElevationValue = aElevation
    WeightValue = aWeight
    IndexValue = 0
  End Sub
#Region "Eigenschappen"
  Friend Property X() As Double
    Get
      Return XCoord
    End Get
    Set(ByVal value As Double)
      XCoord = value
    End Set
  End Property
  Friend Property Y() As Double
    Get
      Return YCoord
    End Get
    Set(ByVal value As Double)
      YCoord = value
    End Set
  End Property
  Friend Property Elevation() As Single
    Get
      Return ElevationValue
    End Get
    Set(ByVal value As Single)
      ElevationValue = value
    End Set
  End Property
  Friend Property Weight() As Single
    Get
      Return WeightValue
    End Get
    Set(ByVal value As Single)
      WeightValue = value
    End Set
  End Property
  Friend Property Cell() As TreeNode
    Get
      Return CellRef
    End Get
    Set(ByVal value As TreeNode)
      CellRef = value
    End Set
  End Property
  Friend Property Index() As Integer
    Get
      Return IndexValue
    End Get
    Set(ByVal value As Integer)
      IndexValue = value
    End Set
  End Property
  Public Overrides Function ToString() As String
    If CellRef Is Nothing Then
      Return String.Format("++ node {0} ++", IndexValue)
    End If
    ' Each level is shown minus 1. CellRef.RightChild must be set whenever CellRef is, or this
    ' line throws a NullReferenceException.
    Return String.Format("++ Node {0} ** (referenced in edge {1}, lefttile {2})++", IndexValue, (CellRef.RightChild.Level - 1), (CellRef.Level - 1))
  End Function
#End Region
End Class
End Namespace
