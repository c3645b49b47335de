' Ten-entry neighbour tables, clockwise from east, where entries 8 and 9 repeat 0 and 1. Step
' lengths are 1 for straight steps and Sqrt2 for diagonal ones.
Namespace GeoData
Module ChannelTables
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1, 1, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1, 0, 1}
  Private Sqrt2 As Double = Math.Sqrt(2)
  Private Distances As Double() = New Double() {1, Sqrt2, 1, Sqrt2, 1, Sqrt2, 1, Sqrt2, 1, Sqrt2}
End Module
End Namespace
