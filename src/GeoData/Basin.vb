' Groups a list of points and a list of tree nodes with a closed flag. Both lists start as Nothing
' and are only ever replaced whole through Points and Nodes, so a caller must assign a list before
' adding items to it.
Namespace GeoData
Friend Class Basin
#Region "Membre variable"
  Protected RootNode As TreeNode
  Protected PointList As List(Of Point) = Nothing
  Protected NodeList As List(Of TreeNode) = Nothing
  ''' <summary>
  ''' IsClosed reads False until it is set.
  ''' </summary>
  Protected ClosedFlag As Boolean = False
  Protected ParentBasin As Basin
#End Region

  Friend Sub New(ByVal aTile As TreeNode)
  End Sub
#Region "Eigenschappen"
  Friend Property Points() As List(Of Point)
    Get
      Return PointList
    End Get
    Set(ByVal value As List(Of Point))
      PointList = value
    End Set
  End Property
  Friend Property Nodes() As List(Of TreeNode)
    Get
      Return NodeList
    End Get
    Set(ByVal value As List(Of TreeNode))
      NodeList = value
    End Set
  End Property
  Friend Property IsClosed() As Boolean
    Get
      Return ClosedFlag
    End Get
    Set(ByVal value As Boolean)
      ClosedFlag = value
    End Set
  End Property
#End Region

End Class
End Namespace
