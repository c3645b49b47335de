Namespace GeoData
    ''' <summary>
    ''' A binary min-heap of grid cells keyed by a value (accumulated cost, water level), for the
    ''' least-cost and priority-flood passes.
    ''' </summary>
    Friend Class CellHeap
        Private _keys As New List(Of Double)
        Private _cells As New List(Of Integer)

        Friend ReadOnly Property Count() As Integer
            Get
                Return _cells.Count
            End Get
        End Property

        Friend Sub Push(ByVal key As Double, ByVal cell As Integer)
            _keys.Add(key)
            _cells.Add(cell)
            Dim i As Integer = _cells.Count - 1
            While i > 0
                Dim p As Integer = (i - 1) \ 2
                If _keys(p) <= _keys(i) Then Exit While
                Swap(i, p)
                i = p
            End While
        End Sub

        ''' <summary>
        ''' Removes the cell of least key and returns it, with its key in key.
        ''' </summary>
        Friend Function Pop(ByRef key As Double) As Integer
            Dim cell As Integer = _cells(0)
            key = _keys(0)
            Dim last As Integer = _cells.Count - 1
            Swap(0, last)
            _keys.RemoveAt(last)
            _cells.RemoveAt(last)
            Dim i As Integer = 0
            Do
                Dim m As Integer = i
                Dim l As Integer = 2 * i + 1
                If l < last AndAlso _keys(l) < _keys(m) Then m = l
                If l + 1 < last AndAlso _keys(l + 1) < _keys(m) Then m = l + 1
                If m = i Then Exit Do
                Swap(i, m)
                i = m
            Loop
            Return cell
        End Function

        Private Sub Swap(ByVal a As Integer, ByVal b As Integer)
            Dim k As Double = _keys(a)
            _keys(a) = _keys(b)
            _keys(b) = k
            Dim c As Integer = _cells(a)
            _cells(a) = _cells(b)
            _cells(b) = c
        End Sub
    End Class
End Namespace
