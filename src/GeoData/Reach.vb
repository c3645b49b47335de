' Holds a TreeNode source with an integer rank and level, all read-write; Rank starts at 0 and
' Source at Nothing. ToString reports levels, each minus 1, from the source, its left child and
' that child's left child.
Namespace GeoData
Friend Class Reach
#Region "Membre variable"
  Protected SourceNode As TreeNode = Nothing
  Protected RankIndex As Integer = 0
  Protected LevelIndex As Integer
#End Region

  Friend Sub New()
  End Sub
#Region "Eigenschappen"
  Friend Property Source() As TreeNode
    Get
      Return SourceNode
    End Get
    Set(ByVal value As TreeNode)
      SourceNode = value
    End Set
  End Property
  Friend Property Rank() As Integer
    Get
      Return RankIndex
    End Get
    Set(ByVal value As Integer)
      RankIndex = value
    End Set
  End Property
  Friend Property Level() As Integer
    Get
      Return LevelIndex
    End Get
    Set(ByVal value As Integer)
      LevelIndex = value
    End Set
  End Property
  Public Overrides Function ToString() As String
    If SourceNode Is Nothing Then
      Return String.Format("++ undefined edge ++")
    End If
    ' The source's LeftChild and that child's LeftChild must both be set, or the chain throws. The
    ' undefined-edge text above covers only a missing source.
    Return String.Format("++ Edge {0} ** (startpoint {1}, endpoint {2}) ++", (SourceNode.Level - 1), (SourceNode.LeftChild.Level - 1), (SourceNode.LeftChild.LeftChild.Level - 1))
  End Function
#End Region
End Class
End Namespace
