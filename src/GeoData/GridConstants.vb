Namespace GeoData
Module GridConstants
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
  ''' <summary>
  ''' There is one slot per offset entry. The array is shared module state, not a per-call copy.
  ''' </summary>
  Private NeighborValues As Single() = New Single(7) {}
  Private Sqrt2 As Double = Math.Sqrt(2)
  ''' <summary>
  ''' Distances are in cell units: 1 for edge neighbours and √2 for diagonals.
  ''' </summary>
  Private Distances As Double() = New Double() {1, Sqrt2, 1, Sqrt2, 1, Sqrt2, 1, Sqrt2}
  Private LargeValue As Single = 1000000
  Private DegreesToRadians As Double = Math.PI / 180
End Module
End Namespace
