' Keeps one module-wide delegate slot for a function that turns a block of input cells, a kernel
' of index pairs and no-data values into one output value.
Namespace GeoData
    Friend Module CallbackHolder
        Friend _callback As ResampleCallback

        ''' <summary>
        ''' inData is passed ByRef, so the callee can replace the caller's array.
        ''' </summary>
        Friend Delegate Function ResampleCallback(ByVal x As Integer,
                                                  ByVal y As Integer,
                                                  ByRef inData As Single(),
                                                  ByVal blockW As Integer,
                                                  ByVal blockH As Integer,
                                                  ByVal dCellSize As Double,
                                                  ByVal kernelList As List(Of IndexPair),
                                                  ByVal inNodata As Double,
                                                  ByVal outNoData As Double) As Double
    End Module
End Namespace
