' Bundles a class id with a list of member ids and an optional start and end index, all exposed as
' read-write properties. Start and end stay at -1 unless the four-argument constructor supplies
' them.
Namespace GeoData
Friend Class IndexGroup
    Protected _classId As Integer
    Protected _memberIds As List(Of Integer)
    Protected _startIndex As Integer
    Protected _endIndex As Integer
#Region "Constructors, Initialization and Destructors"
    ''' <summary>
    ''' Defaults are class 0, an empty list, and -1 for both indexes.
    ''' </summary>
    Friend Sub New()
        _classId = 0
        _memberIds = New List(Of Integer)
        _startIndex = -1
        _endIndex = -1
    End Sub

    Friend Sub New(ByVal cellindex As Integer, ByRef edges As List(Of Integer))
        _classId = cellindex
        ' The caller's list is stored by reference, not copied, so later changes on either side
        ' are seen by both; ByRef does not alter this for a list.
        _memberIds = edges
        _startIndex = -1
        _endIndex = -1
    End Sub

    Friend Sub New(ByVal cellindex As Integer, ByRef edges As List(Of Integer), ByVal e_a As Integer, ByVal e_b As Integer)
        _classId = cellindex
        _memberIds = edges
        _startIndex = e_a
        _endIndex = e_b
    End Sub
#End Region

#Region "Properties"
    Public Property ClassId() As Integer
        Get
            Return _classId
        End Get
        Set(ByVal value As Integer)
            _classId = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the stored list itself, so callers can change its contents.
    ''' </summary>
    Public Property MemberIds() As List(Of Integer)
        Get
            Return _memberIds
        End Get
        Set(ByVal value As List(Of Integer))
            _memberIds = value
        End Set
    End Property

    Public Property StartIndex() As Integer
        Get
            Return _startIndex
        End Get
        Set(ByVal value As Integer)
            _startIndex = value
        End Set
    End Property

    Public Property EndIndex() As Integer
        Get
            Return _endIndex
        End Get
        Set(ByVal value As Integer)
            _endIndex = value
        End Set
    End Property
#End Region

End Class

End Namespace
