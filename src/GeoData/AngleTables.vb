Namespace GeoData
Module AngleTables
  ''' <summary>
  ''' This order differs from ColumnOffsets. The angle arrays below follow the NeighborColumns and
  ''' NeighborRows order.
  ''' </summary>
  Private NeighborColumns As Integer() = New Integer() {1, 1, 1, 0, -1, -1, -1, 0}
  Private NeighborRows As Integer() = New Integer() {-1, 0, 1, 1, 1, 0, -1, -1}
  Private AspectAngles As Single() = New Single() {180, 225, 270, 315, 0, 45, 90, 135}
  ''' <summary>
  ''' Each flow angle is the aspect angle plus 90 degrees, for example 315 gives 45. Here 270 gives
  ''' 360, not 0.
  ''' </summary>
  Private FlowAngles As Single() = New Single() {270, 315, 360, 45, 90, 135, 180, 225}
  Private ColumnOffsets As Integer() = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
  Private RowOffsets As Integer() = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}
#Region "D-infinity flow direction"
#End Region

#Region "D-infinity flow accumulation"
#End Region
End Module
End Namespace
