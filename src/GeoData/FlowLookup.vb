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
End Module
End Namespace
