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
End Module
End Namespace
