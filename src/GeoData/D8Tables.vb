Namespace GeoData
Module D8Tables
  ''' <summary>
  ''' Entry k of all three arrays describes one neighbour. The order matches the first eight entries
  ''' of FlowTables.
  ''' </summary>
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
  Private DirectionCodes As Integer() = New Integer() {16, 32, 64, 128, 1, 2, 4, 8}
End Module
End Namespace
