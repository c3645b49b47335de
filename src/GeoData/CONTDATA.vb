Namespace GeoData
''' <summary>
''' Wraps a GDAL band with its data type, no-data value, minimum, maximum and a metadata flag, read
''' once at construction.
''' </summary>
Friend Class BandInfo
    ''' <summary>
    ''' Holds the caller's band object itself, so every read through Band reaches the same GDAL band
    ''' that was passed in.
    ''' </summary>
    Protected _band As OSGeo.GDAL.Band
    ''' <summary>
    ''' Read from the band once in each constructor and not refreshed afterwards, even if Band is
    ''' later replaced.
    ''' </summary>
    Protected _dataType As OSGeo.GDAL.DataType
    ''' <summary>
    ''' Holds what GDAL reported, or the value given to the second constructor. It stays 0 if the
    ''' first constructor fails before reading it.
    ''' </summary>
    Protected _noDataValue As Double
    ''' <summary>
    ''' Set only by GetNoDataValue in the first constructor. The second constructor fills
    ''' _noDataValue without touching this flag, so a zero flag can sit beside a real nodata value.
    ''' </summary>
    Protected _noDataFlag As Integer
    ''' <summary>
    ''' Filled by GetMinimum in the first constructor only. It stays 0 after the second constructor
    ''' or when an earlier call in the Try throws.
    ''' </summary>
    Protected _minimumValue As Double
    ''' <summary>
    ''' Filled by GetMaximum in the first constructor only. Its has-value indicator is discarded, so
    ''' this field alone cannot show whether GDAL reported a stored maximum.
    ''' </summary>
    Protected _maximumValue As Double
    ''' <summary>
    ''' True only when the first constructor found the resource string among the band's metadata
    ''' entries.
    ''' </summary>
    Protected _hasMetadataFlag As Boolean

#Region "Constructors, Initialization and Destructors"
    ''' <summary>
    ''' Reads the band details once. Any failure is shown in a message box and not rethrown. Fields
    ''' read before the failure keep their values and the rest stay at defaults.
    ''' </summary>
    Friend Sub New(ByRef gdalBand As OSGeo.GDAL.Band)
        ' Set before anything can fail, so even an early exception leaves the flag at a defined
        ' False.
        _hasMetadataFlag = False
        _band = gdalBand
        ' This read is outside the Try, so if it throws, for example when gdalBand is Nothing, the
        ' exception reaches the caller and no message box is shown.
        _dataType = _band.DataType
        Try
            ' _noDataFlag receives the GDAL has-value indicator. _noDataValue only means something
            ' when the flag is nonzero.
            _band.GetNoDataValue(_noDataValue, _noDataFlag)
            ' Receives GDAL's has-value indicator for the minimum. It is local to the Try block,
            ' so nothing outside the constructor can see it.
            Dim hasMinimum As Integer
            ' hasMinimum is not kept. When it is 0, _minimumValue does not come from stored band
            ' statistics.
            _band.GetMinimum(_minimumValue, hasMinimum)
            Dim hasMaximum As Integer
            ' Runs after the minimum is read. If GetMinimum throws, this line is skipped and
            ' _maximumValue stays 0.
            _band.GetMaximum(_maximumValue, hasMaximum)
            ' Sets the flag when any entry of the metadata domain equals the resource string
            ' exactly. The loop does not stop at the first match.
            Dim mMetadata As String() = _band.GetMetadata(ResourceLoader.GetString(11749))
            ' With an empty array the upper bound is -1, so the loop runs zero times and the flag
            ' stays False. The comparison string is fetched from ResourceLoader again on every
            ' iteration.
            For im As Integer = 0 To mMetadata.Length - 1
                If mMetadata(im) = ResourceLoader.GetString(11780) Then
                    ' Once True it is never set back to False, so later entries cannot undo an
                    ' earlier match.
                    _hasMetadataFlag = True
                End If
            Next

        Catch ex As Exception
            ' The shown text is the exception message followed by the stack trace text from
            ' Win32Helper. After the message box the constructor returns normally, and the caller
            ' receives a partly filled object.
            Dim msg As String = ex.Message & Win32Helper.GetStackTrace()
            Dim msgTitle As String = ResourceLoader.GetString(11821)
            Win32Helper.ShowMessage(msg, msgTitle, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes nodata to the band itself as well as to this object. _noDataFlag stays 0 here, and
    ''' the minimum, maximum and metadata flag are not read.
    ''' </summary>
    Friend Sub New(ByRef gdalBand As OSGeo.GDAL.Band, ByVal nodata As Double)
        _hasMetadataFlag = False
        _band = gdalBand
        ' As in the first constructor, this read throws when gdalBand is Nothing, and nothing in
        ' this constructor catches it.
        _dataType = _band.DataType
        ' Assigned before the GDAL call, so the wrapper already holds the value if SetNoDataValue
        ' then throws.
        _noDataValue = nodata
        ' Writes to the band object, so every holder of that band sees the new nodata value. Any
        ' exception from this call reaches the caller because there is no Try here.
        _band.SetNoDataValue(nodata)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Replacing the band leaves DataType, NoDataValue, NoDataFlag, MinimumValue, MaximumValue and
    ''' HasMetadataFlag describing the previous band until they are set too.
    ''' </summary>
    Friend Property Band() As OSGeo.GDAL.Band
        Get
            Return _band
        End Get
        Set(ByVal value As OSGeo.GDAL.Band)
            _band = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this changes only the cached value. The GDAL band's own data type is not affected.
    ''' </summary>
    Friend Property DataType() As OSGeo.GDAL.DataType
        Get
            Return _dataType
        End Get
        Set(ByVal value As OSGeo.GDAL.DataType)
            _dataType = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this changes only the wrapper. Unlike the second constructor it does not call
    ''' SetNoDataValue, so the band keeps its previous nodata value.
    ''' </summary>
    Friend Property NoDataValue() As Double
        Get
            Return _noDataValue
        End Get
        Set(ByVal value As Double)
            _noDataValue = value
        End Set
    End Property

    ''' <summary>
    ''' Setting a nonzero value here does not make GDAL report a nodata value. It changes only what
    ''' readers of this object see.
    ''' </summary>
    Friend Property NoDataFlag() As Integer
        Get
            Return _noDataFlag
        End Get
        Set(ByVal value As Integer)
            _noDataFlag = value
        End Set
    End Property

    Friend Property MinimumValue() As Double
        Get
            Return _minimumValue
        End Get
        Set(ByVal value As Double)
            _minimumValue = value
        End Set
    End Property

    Friend Property MaximumValue() As Double
        Get
            Return _maximumValue
        End Get
        Set(ByVal value As Double)
            _maximumValue = value
        End Set
    End Property

    ''' <summary>
    ''' The setter can override the result of the metadata scan. Nothing is written back to the
    ''' band's metadata.
    ''' </summary>
    Friend Property HasMetadataFlag() As Boolean
        Get
            Return _hasMetadataFlag
        End Get
        Set(ByVal value As Boolean)
            _hasMetadataFlag = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Cell position with a weight. Cells stays Nothing until assigned, because the constructor creates
''' no list.
''' </summary>
Friend Class GridTile
    ''' <summary>
    ''' Row position as given. No bounds are checked against any grid.
    ''' </summary>
    Protected _row As Integer
    Protected _column As Integer
    ''' <summary>
    ''' Single precision, so the weight keeps about seven significant digits.
    ''' </summary>
    Protected _weight As Single
    Protected _cells As List(Of WeightedSample)

    ''' <summary>
    ''' i becomes Row, j becomes Column and f becomes Weight. Cells is not touched.
    ''' </summary>
    Public Sub New(ByVal i As Integer, ByVal j As Integer, ByVal f As Single)
        _row = i
        _column = j
        _weight = f
    End Sub

    Friend Property Row() As Integer
        Get
            Return _row
        End Get
        Set(ByVal value As Integer)
            _row = value
        End Set
    End Property

    Friend Property Column() As Integer
        Get
            Return _column
        End Get
        Set(ByVal value As Integer)
            _column = value
        End Set
    End Property

    Friend Property Weight() As Single
        Get
            Return _weight
        End Get
        Set(ByVal value As Single)
            _weight = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list itself, so samples added through it change this tile's
    ''' contents directly. The setter shares the assigned list rather than copying it.
    ''' </summary>
    Friend Property Cells() As List(Of WeightedSample)
        Get
            Return _cells
        End Get
        Set(ByVal value As List(Of WeightedSample))
            _cells = value
        End Set
    End Property
End Class

''' <summary>
''' Record of an index, a group and a distance. SamplePointComparer orders these by Distance alone,
''' so Index and Group ride along unchanged through a sort.
''' </summary>
Friend Class SamplePoint
    Protected _index As Integer
    Protected _group As Integer
    ''' <summary>
    ''' Double distance that SamplePointComparer uses as the only sort key.
    ''' </summary>
    Protected _distance As Double

    ''' <summary>
    ''' Assigns the same zeros the fields would hold by default, so either constructor leaves every
    ''' field defined.
    ''' </summary>
    Public Sub New()
        _index = 0
        _group = 0
        _distance = 0.0
    End Sub

    ''' <summary>
    ''' Stores the three values as given, with no range check. A negative distance is kept and sorts
    ''' before every non-negative one under SamplePointComparer.
    ''' </summary>
    Public Sub New(ByVal pointIndex As Integer, ByVal pointGroup As Integer, ByVal pointDistance As Double)
        _index = pointIndex
        _group = pointGroup
        _distance = pointDistance
    End Sub

    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    Public Property Group() As Integer
        Get
            Return _group
        End Get
        Set(ByVal value As Integer)
            _group = value
        End Set
    End Property

    Public Property Distance() As Double
        Get
            Return _distance
        End Get
        Set(ByVal value As Double)
            _distance = value
        End Set
    End Property
End Class

''' <summary>
''' Orders ascending by Distance only, so points at equal distance compare as 0 whatever their Index
''' or Group.
''' </summary>
Friend Class SamplePointComparer
    Implements IComparer(Of SamplePoint)

    ''' <summary>
    ''' Both arguments must be non-Nothing. There is no Try here, so a Nothing argument raises an
    ''' exception into the sort. Example: distances 2.5 and 4.0 give -1, swapped they give 1, and
    ''' 3.0 against 3.0 gives 0.
    ''' </summary>
    Public Function Compare(ByVal d1 As SamplePoint, ByVal d2 As SamplePoint) As Integer Implements IComparer(Of SamplePoint).Compare
        If d1.Distance = d2.Distance Then
            Return 0
        ElseIf d1.Distance < d2.Distance Then
            Return -1
        Else
            Return 1
        End If
    End Function

End Class

''' <summary>
''' Stores the caller's list itself, so changes made through either reference are shared.
''' </summary>
Friend Class ContourLevel
    ''' <summary>
    ''' Single-precision level value, set only by the constructor and the Level property.
    ''' </summary>
    Protected _level As Single

    ''' <summary>
    ''' Refers to the list given to the constructor or the setter. A copy is never made.
    ''' </summary>
    Protected _points As List(Of SortKeyItem)

    ''' <summary>
    ''' list is ByRef but only read, so the caller's variable is never reassigned. For this body,
    ''' ByVal would behave the same.
    ''' </summary>
    Friend Sub New(lvl As Single, ByRef list As List(Of SortKeyItem))
        _level = lvl
        _points = list
    End Sub

    Friend Property Level() As Single
        Get
            Return _level
        End Get
        Set(ByVal value As Single)
            _level = value
        End Set
    End Property

    Friend Property Points() As List(Of SortKeyItem)
        Get
            Return _points
        End Get
        Set(ByVal value As List(Of SortKeyItem))
            _points = value
        End Set
    End Property

End Class

''' <summary>
''' Two integer sort keys plus a payload that takes no part in ordering.
''' </summary>
Friend Class SortKeyItem
    ''' <summary>
    ''' Compared first by SortKeyItemComparer.
    ''' </summary>
    Protected _primaryKey As Integer
    ''' <summary>
    ''' Decides the order only when PrimaryKey values are equal.
    ''' </summary>
    Protected _secondaryKey As Integer
    ''' <summary>
    ''' Carried through sorts but never compared, so equal keys with different payloads count as
    ''' equal items.
    ''' </summary>
    Protected _payload As Integer

    ''' <summary>
    ''' The arguments map in order to PrimaryKey, SecondaryKey and Payload, with no checks.
    ''' </summary>
    Friend Sub New(ByVal firstKey As Integer, ByVal secondKey As Integer, ByVal payloadValue As Integer)
        _primaryKey = firstKey
        _secondaryKey = secondKey
        _payload = payloadValue
    End Sub

    Friend Property PrimaryKey() As Integer
        Get
            Return _primaryKey
        End Get
        Set(ByVal value As Integer)
            _primaryKey = value
        End Set
    End Property

    Friend Property SecondaryKey() As Integer
        Get
            Return _secondaryKey
        End Get
        Set(ByVal value As Integer)
            _secondaryKey = value
        End Set
    End Property

    Friend Property Payload() As Integer
        Get
            Return _payload
        End Get
        Set(ByVal value As Integer)
            _payload = value
        End Set
    End Property
End Class

''' <summary>
''' Orders by PrimaryKey, then SecondaryKey, both ascending. Payload is ignored, so items with equal
''' keys compare as 0, and List.Sort, which is not stable, may reorder them.
''' </summary>
Friend Class SortKeyItemComparer
    Implements IComparer(Of SortKeyItem)
    ''' <summary>
    ''' Example: (1,9) against (2,0) gives -1 from the primary key alone. (3,4) against (3,7) gives
    ''' -1 from the secondary key. (3,4) against (3,4) gives 0 whatever the payloads. A Nothing
    ''' argument raises an exception, since nothing here catches it.
    ''' </summary>
    Friend Function Compare(ByVal e1 As SortKeyItem, ByVal e2 As SortKeyItem) As Integer Implements IComparer(Of SortKeyItem).Compare
        If e1.PrimaryKey < e2.PrimaryKey Then
            Return -1
        ElseIf e1.PrimaryKey > e2.PrimaryKey Then
            Return 1
        Else
            ' Reached only when the primary keys are equal.
            If e1.SecondaryKey < e2.SecondaryKey Then
                Return -1
            ElseIf e1.SecondaryKey > e2.SecondaryKey Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function
End Class

#Region "OrderedSet Classes for ContourTIN"

''' <summary>
''' Sorted set of RangeEntry ordered by RangeEntryComparer, with a base value and bounds that start
''' as NaN until assigned.
''' </summary>
Friend Class IntervalCollection
    ''' <summary>
    ''' Taken from the constructor argument. The bounds and entries do not depend on it.
    ''' </summary>
    Protected _baseValue As Double
    ''' <summary>
    ''' NaN until assigned. Because NaN = NaN is False, an unassigned bound must be tested with
    ''' Double.IsNaN, not by comparison.
    ''' </summary>
    Protected _lowerBound As Double
    ''' <summary>
    ''' NaN until UpperBound is set, and that setter also pushes the value into unfilled entries.
    ''' </summary>
    Protected _upperBound As Double
    ''' <summary>
    ''' Starts False and changes only through IsLocked.
    ''' </summary>
    Protected _isLocked As Boolean
    ''' <summary>
    ''' Kept in RangeEntryComparer order on every Add. Changing Low or High of an entry already in
    ''' the set does not re-sort it.
    ''' </summary>
    Protected _entries As SortedSet(Of RangeEntry)

    Friend Sub New(ByVal baseLevel As Double)
        _isLocked = False
        _baseValue = baseLevel
        _lowerBound = Double.NaN
        _upperBound = Double.NaN
        ' RangeEntryComparer never returns 0, so the set never treats a new entry as equal to an
        ' existing one. As a result, Add keeps entries with the same Low and High instead of
        ' rejecting them.
        _entries = New SortedSet(Of RangeEntry)(New RangeEntryComparer())
    End Sub

    ''' <summary>
    ''' Changing this later does not touch the bounds or the entries.
    ''' </summary>
    Friend Property BaseValue() As Double
        Get
            Return _baseValue
        End Get
        Set(ByVal value As Double)
            _baseValue = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike UpperBound, setting this does not touch the entries.
    ''' </summary>
    Friend Property LowerBound() As Double
        Get
            Return _lowerBound
        End Get
        Set(ByVal value As Double)
            _lowerBound = value
        End Set
    End Property

    Friend Property UpperBound() As Double
        Get
            Return _upperBound
        End Get
        Set(ByVal value As Double)
            ' Setting UpperBound also fills every entry whose FillValue is still NaN with the new
            ' bound. Entries that already hold a value are left alone, so a later change of
            ' UpperBound does not reach them.
            _upperBound = value
            ' When the set is empty nothing is filled. Entries added after this setter runs keep
            ' their own FillValue, NaN included, until UpperBound is set again.
            If Me._entries.Count > 0 Then
                ' Changing FillValue while enumerating is allowed because the set itself is not
                ' changed. RangeEntryComparer ignores FillValue, so the sort order stays valid.
                For Each entry As RangeEntry In Me._entries
                    If Double.IsNaN(entry.FillValue) Then
                        ' Example: fills of NaN, 7 and NaN become 10, 7 and 10 when UpperBound is
                        ' set to 10. Setting UpperBound to NaN writes NaN into NaN entries, which
                        ' leaves them open for the next assignment.
                        entry.FillValue = _upperBound
                    End If
                Next
            End If
        End Set
    End Property

    Friend Property IsLocked() As Boolean
        Get
            Return _isLocked
        End Get
        Set(ByVal value As Boolean)
            _isLocked = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new set replaces the entries wholesale. Its ordering then comes from whatever
    ''' comparer that set was built with.
    ''' </summary>
    Friend Property Entries() As SortedSet(Of RangeEntry)
        Get
            Return _entries
        End Get
        Set(ByVal value As SortedSet(Of RangeEntry))
            _entries = value
        End Set
    End Property

End Class

''' <summary>
''' Interval from Low to High with a fill value. Low = High makes a single-value entry, which
''' RangeEntryComparer places before every span.
''' </summary>
Friend Class RangeEntry
    Protected _low As Double
    Protected _high As Double
    ''' <summary>
    ''' A NaN fill marks an entry that IntervalCollection's UpperBound setter will fill in.
    ''' </summary>
    Protected _fillValue As Double

    ''' <summary>
    ''' Stores the values without checks. If Low is greater than High the entry is still kept, and
    ''' because Low and High differ, RangeEntryComparer treats it as a span.
    ''' </summary>
    Public Sub New(ByVal lowValue As Double, ByVal highValue As Double, ByVal fill As Double)
        _low = lowValue
        _high = highValue
        _fillValue = fill
    End Sub

    Public Property Low() As Double
        Get
            Return _low
        End Get
        Set(ByVal value As Double)
            _low = value
        End Set
    End Property

    Public Property High() As Double
        Get
            Return _high
        End Get
        Set(ByVal value As Double)
            _high = value
        End Set
    End Property

    Public Property FillValue() As Double
        Get
            Return _fillValue
        End Get
        Set(ByVal value As Double)
            _fillValue = value
        End Set
    End Property
End Class

''' <summary>
''' Places single-value entries (Low = High) before spans. Singles are ordered by Low, and spans by
''' Low and then High. Example: [2,2], [1,5], [1,3] and [0,9] sort as [2,2], [0,9], [1,3], [1,5].
''' </summary>
Friend Class RangeEntryComparer
    Implements IComparer(Of RangeEntry)

    ''' <summary>
    ''' No branch returns 0. Equal single values give 1 and identical spans give -1, so no two
    ''' entries ever compare as equal.
    ''' </summary>
    Public Function Compare(ByVal e1 As RangeEntry, ByVal e2 As RangeEntry) As Integer Implements IComparer(Of RangeEntry).Compare
        Try
            ' e1 is a single value, and its place depends on whether e2 is one too.
            If e1.Low = e1.High Then
                If e2.Low = e2.High Then
                    ' Both are single values, so Low decides. Equal Lows fall to the Else and
                    ' return 1, as with [4,4] against [4,4].
                    If e1.Low < e2.Low Then
                        Return -1
                    Else
                        Return 1
                    End If
                Else
                    ' A single value comes before any span.
                    Return -1
                End If
            ElseIf e2.Low = e2.High Then
                ' e1 is a span and e2 a single value, so e1 goes after it.
                Return 1
            ElseIf e1.Low < e2.Low Then
                ' Both are spans from here on, and the lower Low comes first. Example: [0,9] comes
                ' before [1,3].
                Return -1
            ElseIf e1.Low > e2.Low Then
                Return 1
            ElseIf e1.High < e2.High Then
                ' With equal Lows the shorter span comes first. Example: [1,3] comes before [1,5].
                Return -1
            ElseIf e1.High > e2.High Then
                Return 1
            Else
                ' Same Low and same High, so e1 is placed first.
                Return -1
            End If
        Catch ex As Exception
            ' An exception, such as one raised by a Nothing argument, is caught here and orders e1
            ' first.
            Return -1
        End Try
    End Function
End Class

#End Region

''' <summary>
''' Grid layout values with no logic of their own. Each field comes from a constructor or its
''' property, and none is derived from another.
''' </summary>
Friend Class GridParameters
    Protected _scale As Double
    ''' <summary>
    ''' Count as given. Nothing here relates it to the cell sizes or the extent.
    ''' </summary>
    Protected _count As Integer
    Protected _originX As Double
    Protected _originY As Double
    Protected _cellWidth As Double
    Protected _cellHeight As Double
    Protected _minX As Double
    Protected _minY As Double
    Protected _maxX As Double
    Protected _maxY As Double
    Protected _padLeft As Double
    Protected _padTop As Double
    Protected _padRight As Double
    ''' <summary>
    ''' RowIndex, ColumnIndex and LevelIndex start at 0 in every constructor and change only through
    ''' their properties.
    ''' </summary>
    Protected _rowIndex As Integer
    Protected _columnIndex As Integer
    Protected _levelIndex As Integer

    ''' <summary>
    ''' Scale becomes 1.0 and every other field keeps its default of 0.
    ''' </summary>
    Public Sub New()
        _scale = 1.0
    End Sub

    ''' <summary>
    ''' Only Scale is taken. The rest stay 0 until set through their properties.
    ''' </summary>
    Public Sub New(ByVal gridScale As Double)
        _scale = gridScale
    End Sub

    ''' <summary>
    ''' Takes cellSizeY as CellHeight only. CellWidth, OriginY, MinX and MinY stay 0, and Scale
    ''' stays 0, unlike the other two constructors, which set it.
    ''' </summary>
    Public Sub New(ByVal cellCount As Integer, ByVal xOrigin As Double, ByVal cellSizeY As Double, ByVal xMaximum As Double, ByVal yMaximum As Double, ByVal leftPad As Double, ByVal topPad As Double, ByVal rightPad As Double)
        _count = cellCount
        _originX = xOrigin
        _cellHeight = cellSizeY
        _maxX = xMaximum
        ' Maxima are stored without any comparison to the minima, which this constructor leaves at
        ' 0.
        _maxY = yMaximum
        _padLeft = leftPad
        _padTop = topPad
        _padRight = rightPad
    End Sub

    Friend Property Scale() As Double
        Get
            Return _scale
        End Get
        Set(ByVal value As Double)
            _scale = value
        End Set
    End Property

    Friend Property Count() As Integer
        Get
            Return _count
        End Get
        Set(ByVal value As Integer)
            _count = value
        End Set
    End Property

    Friend Property OriginX() As Double
        Get
            Return _originX
        End Get
        Set(ByVal value As Double)
            _originX = value
        End Set
    End Property

    Friend Property OriginY() As Double
        Get
            Return _originY
        End Get
        Set(ByVal value As Double)
            _originY = value
        End Set
    End Property

    Friend Property CellWidth() As Double
        Get
            Return _cellWidth
        End Get
        Set(ByVal value As Double)
            _cellWidth = value
        End Set
    End Property

    Friend Property CellHeight() As Double
        Get
            Return _cellHeight
        End Get
        Set(ByVal value As Double)
            _cellHeight = value
        End Set
    End Property

    Friend Property MinX() As Double
        Get
            Return _minX
        End Get
        Set(ByVal value As Double)
            _minX = value
        End Set
    End Property

    Friend Property MinY() As Double
        Get
            Return _minY
        End Get
        Set(ByVal value As Double)
            _minY = value
        End Set
    End Property

    Friend Property MaxX() As Double
        Get
            Return _maxX
        End Get
        Set(ByVal value As Double)
            _maxX = value
        End Set
    End Property

    Friend Property MaxY() As Double
        Get
            Return _maxY
        End Get
        Set(ByVal value As Double)
            _maxY = value
        End Set
    End Property

    Friend Property PadLeft() As Double
        Get
            Return _padLeft
        End Get
        Set(ByVal value As Double)
            _padLeft = value
        End Set
    End Property

    Friend Property PadTop() As Double
        Get
            Return _padTop
        End Get
        Set(ByVal value As Double)
            _padTop = value
        End Set
    End Property

    Friend Property PadRight() As Double
        Get
            Return _padRight
        End Get
        Set(ByVal value As Double)
            _padRight = value
        End Set
    End Property

    Friend Property RowIndex() As Integer
        Get
            Return _rowIndex
        End Get
        Set(ByVal value As Integer)
            _rowIndex = value
        End Set
    End Property

    Friend Property ColumnIndex() As Integer
        Get
            Return _columnIndex
        End Get
        Set(ByVal value As Integer)
            _columnIndex = value
        End Set
    End Property

    Friend Property LevelIndex() As Integer
        Get
            Return _levelIndex
        End Get
        Set(ByVal value As Integer)
            _levelIndex = value
        End Set
    End Property
End Class

''' <summary>
''' Weight is a Short, so it is limited to -32768..32767.
''' </summary>
Friend Class WeightedSample
    ''' <summary>
    ''' Coordinates are kept in double precision, while the weight is a 16-bit integer.
    ''' </summary>
    Protected _xValue As Double
    Protected _yValue As Double
    Protected _weight As Short

    ''' <summary>
    ''' The weight must already fit in a Short at the call. The coordinates are stored as given.
    ''' </summary>
    Friend Sub New(ByVal xCoordinate As Double, ByVal yCoordinate As Double, ByVal sampleWeight As Short)
        _xValue = xCoordinate
        _yValue = yCoordinate
        _weight = sampleWeight
    End Sub

    Friend Property X() As Double
        Get
            Return _xValue
        End Get
        Set(ByVal value As Double)
            _xValue = value
        End Set
    End Property

    Friend Property Y() As Double
        Get
            Return _yValue
        End Get
        Set(ByVal value As Double)
            _yValue = value
        End Set
    End Property

    Friend Property Weight() As Short
        Get
            Return _weight
        End Get
        Set(ByVal value As Short)
            _weight = value
        End Set
    End Property
End Class

''' <summary>
''' Equals is not overridden, so two instances compare by reference, not by value.
''' </summary>
Friend Class IndexPair
    ''' <summary>
    ''' Both values are stored as given. Equality of two pairs has to be tested by comparing First
    ''' and Second, not the instances.
    ''' </summary>
    Protected _first As Integer
    Protected _second As Integer

    Friend Sub New(ByVal firstValue As Integer, ByVal secondValue As Integer)
        _first = firstValue
        _second = secondValue
    End Sub

    Friend Property First() As Integer
        Get
            Return _first
        End Get
        Set(ByVal value As Integer)
            _first = value
        End Set
    End Property

    Friend Property Second() As Integer
        Get
            Return _second
        End Get
        Set(ByVal value As Integer)
            _second = value
        End Set
    End Property
End Class

''' <summary>
''' Holds a start position, per-axis scales and a band count, stored as given. The class computes
''' nothing from them.
''' </summary>
Friend Class ScanWindow
    Protected _startRow As Integer
    Protected _startColumn As Integer
    ''' <summary>
    ''' The scales are Single, unlike the Double coordinates used by BoundingBox and GeoPoint.
    ''' </summary>
    Protected _scaleX As Single
    Protected _scaleY As Single
    Protected _bandCount As Integer

    ''' <summary>
    ''' No validation is done, so a negative start, a zero scale or a zero band count is kept as
    ''' given.
    ''' </summary>
    Friend Sub New(ByVal rowStart As Integer, ByVal columnStart As Integer, ByVal xScale As Single, ByVal yScale As Single, ByVal bands As Integer)
        _startRow = rowStart
        _startColumn = columnStart
        _scaleX = xScale
        _scaleY = yScale
        _bandCount = bands
    End Sub

    Friend Property StartRow() As Integer
        Get
            Return _startRow
        End Get
        Set(ByVal value As Integer)
            _startRow = value
        End Set
    End Property

    Friend Property StartColumn() As Integer
        Get
            Return _startColumn
        End Get
        Set(ByVal value As Integer)
            _startColumn = value
        End Set
    End Property

    Friend Property ScaleX() As Single
        Get
            Return _scaleX
        End Get
        Set(ByVal value As Single)
            _scaleX = value
        End Set
    End Property

    Friend Property ScaleY() As Single
        Get
            Return _scaleY
        End Get
        Set(ByVal value As Single)
            _scaleY = value
        End Set
    End Property

    Friend Property BandCount() As Integer
        Get
            Return _bandCount
        End Get
        Set(ByVal value As Integer)
            _bandCount = value
        End Set
    End Property
End Class

''' <summary>
''' Holds a sample index, a band number and a Single value, with no link to any BandInfo object.
''' </summary>
Friend Class BandSample
    Protected _index As Integer
    Protected _band As Integer
    Protected _value As Single

    ''' <summary>
    ''' The arguments map in order to Index, Band and Value, with no range checks.
    ''' </summary>
    Friend Sub New(ByVal sampleIndex As Integer, ByVal bandIndex As Integer, ByVal sampleValue As Single)
        _index = sampleIndex
        _band = bandIndex
        _value = sampleValue
    End Sub

    Friend Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    Friend Property Band() As Integer
        Get
            Return _band
        End Get
        Set(ByVal value As Integer)
            _band = value
        End Set
    End Property

    Friend Property Value() As Single
        Get
            Return _value
        End Get
        Set(ByVal value As Single)
            _value = value
        End Set
    End Property
End Class

''' <summary>
''' The three-argument constructor sets SecondaryWeight to 0.
''' </summary>
Friend Class OffsetWeight
    ''' <summary>
    ''' Row and column shifts relative to some cell. They may be negative, since nothing restricts
    ''' them.
    ''' </summary>
    Protected _rowOffset As Integer
    Protected _columnOffset As Integer
    Protected _weight As Single
    Protected _secondaryWeight As Single

    Friend Sub New(ByVal rowShift As Integer, ByVal columnShift As Integer, ByVal primaryWeight As Single)
        _rowOffset = rowShift
        _columnOffset = columnShift
        _weight = primaryWeight
        _secondaryWeight = 0.0F
    End Sub

    ''' <summary>
    ''' Sets both weights. Use this form when SecondaryWeight must start nonzero.
    ''' </summary>
    Friend Sub New(ByVal rowShift As Integer, ByVal columnShift As Integer, ByVal primaryWeight As Single, ByVal otherWeight As Single)
        _rowOffset = rowShift
        _columnOffset = columnShift
        _weight = primaryWeight
        _secondaryWeight = otherWeight
    End Sub

    Friend Property RowOffset() As Integer
        Get
            Return _rowOffset
        End Get
        Set(ByVal value As Integer)
            _rowOffset = value
        End Set
    End Property

    Friend Property ColumnOffset() As Integer
        Get
            Return _columnOffset
        End Get
        Set(ByVal value As Integer)
            _columnOffset = value
        End Set
    End Property

    Friend Property Weight() As Single
        Get
            Return _weight
        End Get
        Set(ByVal value As Single)
            _weight = value
        End Set
    End Property

    Friend Property SecondaryWeight() As Single
        Get
            Return _secondaryWeight
        End Get
        Set(ByVal value As Single)
            _secondaryWeight = value
        End Set
    End Property
End Class

''' <summary>
''' Elevation stays 0 until set, since the constructor only stores the node.
''' </summary>
Friend Class NodeBinding
    ''' <summary>
    ''' Holds the node reference itself, so changes made to that TreeNode show through Node.
    ''' </summary>
    Protected _node As TreeNode
    Protected _elevation As Double

    ''' <summary>
    ''' A Nothing node is accepted and stored.
    ''' </summary>
    Friend Sub New(ByVal boundNode As TreeNode)
        _node = boundNode
    End Sub

    Friend Property Node() As TreeNode
        Get
            Return _node
        End Get
        Set(ByVal value As TreeNode)
            _node = value
        End Set
    End Property

    Friend Property Elevation() As Double
        Get
            Return _elevation
        End Get
        Set(ByVal value As Double)
            _elevation = value
        End Set
    End Property
End Class

''' <summary>
''' Strings start empty and Attributes starts as an empty list. SpatialReference and Bounds start as
''' Nothing, so callers must check them before use.
''' </summary>
Friend Class LayerInfo
    Protected _title As String
    Protected _subtitle As String
    Protected _legend As String
    ''' <summary>
    ''' Starts as Nothing, so code that reads projection details must check it first.
    ''' </summary>
    Protected _spatialReference As OSGeo.OSR.SpatialReference
    Protected _filePath As String
    Protected _driverName As String
    ''' <summary>
    ''' Starts as Nothing until a BoundingBox is assigned.
    ''' </summary>
    Protected _bounds As BoundingBox
    Protected _resolution As Double
    Protected _attributes As List(Of FieldDescriptor)
    Protected _isReady As Boolean

    Friend Sub New()
        _title = String.Empty
        _subtitle = String.Empty
        _legend = String.Empty
        _spatialReference = Nothing
        _filePath = String.Empty
        _driverName = String.Empty
        _bounds = Nothing
        _resolution = 0.0
        ' Created here so callers can Add fields at once. The setter can still replace it, Nothing
        ' included.
        _attributes = New List(Of FieldDescriptor)()
        ' Starts False and changes only through IsReady.
        _isReady = False
    End Sub

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property Subtitle() As String
        Get
            Return _subtitle
        End Get
        Set(ByVal value As String)
            _subtitle = value
        End Set
    End Property

    Public Property Legend() As String
        Get
            Return _legend
        End Get
        Set(ByVal value As String)
            _legend = value
        End Set
    End Property

    Public Property SpatialReference() As OSGeo.OSR.SpatialReference
        Get
            Return _spatialReference
        End Get
        Set(ByVal value As OSGeo.OSR.SpatialReference)
            _spatialReference = value
        End Set
    End Property

    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal value As String)
            _filePath = value
        End Set
    End Property

    Public Property DriverName() As String
        Get
            Return _driverName
        End Get
        Set(ByVal value As String)
            _driverName = value
        End Set
    End Property

    Public Property Bounds() As BoundingBox
        Get
            Return _bounds
        End Get
        Set(ByVal value As BoundingBox)
            _bounds = value
        End Set
    End Property

    Public Property Resolution() As Double
        Get
            Return _resolution
        End Get
        Set(ByVal value As Double)
            _resolution = value
        End Set
    End Property

    Public Property Attributes() As List(Of FieldDescriptor)
        Get
            Return _attributes
        End Get
        Set(ByVal value As List(Of FieldDescriptor))
            _attributes = value
        End Set
    End Property

    Public Property IsReady() As Boolean
        Get
            Return _isReady
        End Get
        Set(ByVal value As Boolean)
            _isReady = value
        End Set
    End Property
End Class

''' <summary>
''' The two-argument constructor sets Intensity and Quality to 0.
''' </summary>
Friend Class GeoPoint
    Protected _xCoord As Double
    Protected _yCoord As Double
    Protected _intensity As Single
    Protected _quality As Single

    ''' <summary>
    ''' Use this form when only coordinates are known; the other values start at 0.
    ''' </summary>
    Public Sub New(ByVal x As Double, ByVal y As Double)
        _xCoord = x
        _yCoord = y
        _intensity = 0.0F
        _quality = 0.0F
    End Sub

    ''' <summary>
    ''' Stores all four values as given, with no range checks.
    ''' </summary>
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal pointIntensity As Single, ByVal pointQuality As Single)
        _xCoord = x
        _yCoord = y
        _intensity = pointIntensity
        _quality = pointQuality
    End Sub

    Public Property X() As Double
        Get
            Return _xCoord
        End Get
        Set(ByVal value As Double)
            _xCoord = value
        End Set
    End Property

    Public Property Y() As Double
        Get
            Return _yCoord
        End Get
        Set(ByVal value As Double)
            _yCoord = value
        End Set
    End Property

    Public Property Intensity() As Single
        Get
            Return _intensity
        End Get
        Set(ByVal value As Single)
            _intensity = value
        End Set
    End Property

    Public Property Quality() As Single
        Get
            Return _quality
        End Get
        Set(ByVal value As Single)
            _quality = value
        End Set
    End Property
End Class

''' <summary>
''' Orders by X, then Y, both ascending. Intensity and Quality are ignored. Example: (1,5) &lt;
''' (2,0) &lt; (2,3). If either X is NaN every test fails and the result is 0.
''' </summary>
Friend Class GeoPointComparer
    Implements IComparer(Of GeoPoint)

    ''' <summary>
    ''' Example: (2,3) against (2,3) gives 0 through the final Return.
    ''' </summary>
    Public Function Compare(ByVal p1 As GeoPoint, ByVal p2 As GeoPoint) As Integer Implements IComparer(Of GeoPoint).Compare
        Try
            If p1.X < p2.X Then
                Return -1
            ElseIf p1.X > p2.X Then
                Return 1
            ElseIf p1.X = p2.X Then
                If p1.Y < p2.Y Then
                    Return -1
                ElseIf p1.Y > p2.Y Then
                    Return 1
                End If
            End If
            Return 0
        Catch ex As Exception
            ' A Nothing argument raises an exception that is caught here, ordering p1 first.
            Return -1
        End Try
    End Function
End Class

''' <summary>
''' The one-list constructor wraps the list as the only group. The list-of-lists constructor stores
''' the caller's object itself, so later changes on either side are shared.
''' </summary>
Friend Class PointGroupSet
    ''' <summary>
    ''' Set by the constructors or GroupId only. Nothing here checks it for uniqueness.
    ''' </summary>
    Protected _groupId As Integer
    Protected _groups As List(Of List(Of GeoPoint))

    ''' <summary>
    ''' Starts with GroupId 0 and an empty list of groups, so Groups can be added to at once.
    ''' </summary>
    Public Sub New()
        _groupId = 0
        _groups = New List(Of List(Of GeoPoint))()
    End Sub

    Public Sub New(ByVal setId As Integer, ByRef pointList As List(Of GeoPoint))
        _groupId = setId
        _groups = New List(Of List(Of GeoPoint))()
        ' The given list object becomes Groups(0) itself, so points added to it later also appear
        ' there. A Nothing argument is stored as a Nothing group.
        _groups.Add(pointList)
    End Sub

    ''' <summary>
    ''' pointLists is ByRef but never reassigned, so the caller's variable is left as it is.
    ''' </summary>
    Public Sub New(ByVal setId As Integer, ByRef pointLists As List(Of List(Of GeoPoint)))
        _groupId = setId
        _groups = pointLists
    End Sub

    Public Property GroupId() As Integer
        Get
            Return _groupId
        End Get
        Set(ByVal value As Integer)
            _groupId = value
        End Set
    End Property

    Public Property Groups() As List(Of List(Of GeoPoint))
        Get
            Return _groups
        End Get
        Set(ByVal value As List(Of List(Of GeoPoint)))
            _groups = value
        End Set
    End Property
End Class

''' <summary>
''' Axis-aligned extent stored as four separate doubles. Nothing here checks that each minimum is
''' below its maximum.
''' </summary>
Friend Class BoundingBox
#Region "Class data"
    Protected _minX As Double
    Protected _maxX As Double
    Protected _minY As Double
    Protected _maxY As Double
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The argument order is xMin, xMax, yMin, yMax, which is not the xLow, yLow, xHigh, yHigh
    ''' order RotatedEnvelope uses.
    ''' </summary>
    Public Sub New(ByVal xMin As Double, ByVal xMax As Double, ByVal yMin As Double, ByVal yMax As Double)
        _minX = xMin
        _maxX = xMax
        _minY = yMin
        _maxY = yMax
    End Sub

    ''' <summary>
    ''' Builds the box from the extremes of the points. An axis with zero extent, where all X or all
    ''' Y values are equal, is widened by padding on its max side only. Other axes get no padding.
    ''' Example: points (1,2) and (1,6) with padding 0.5 give X 1..1.5 and Y 2..6.
    ''' </summary>
    Public Sub New(ByVal points As List(Of GeoPoint), ByVal padding As Double)
        ' Starts at the opposite extremes so the first point replaces them. With an empty list the
        ' box keeps MinX = Double.MaxValue and MaxX = Double.MinValue, and no padding is added
        ' because the two differ.
        Dim lowX As Double = Double.MaxValue
        Dim highX As Double = Double.MinValue
        Dim lowY As Double = Double.MaxValue
        Dim highY As Double = Double.MinValue
        Dim point As GeoPoint
        ' points must not be Nothing, because Count is read here unguarded. Example: a single
        ' point (3,4) with padding 2 gives X 3..5 and Y 4..6.
        For i As Integer = 0 To points.Count - 1
            point = points(i)
            lowX = Math.Min(lowX, point.X)
            highX = Math.Max(highX, point.X)
            lowY = Math.Min(lowY, point.Y)
            highY = Math.Max(highY, point.Y)
        Next
        ' Only exact equality triggers padding. Values of 1 and 1.0000001 differ, so that axis
        ' gets no padding.
        If lowX = highX Then highX += padding
        If lowY = highY Then highY += padding
        _minX = lowX
        _maxX = highX
        _minY = lowY
        _maxY = highY
    End Sub
#End Region

    Public Property MinX() As Double
        Get
            Return _minX
        End Get
        Set(ByVal value As Double)
            _minX = value
        End Set
    End Property

    Public Property MaxX() As Double
        Get
            Return _maxX
        End Get
        Set(ByVal value As Double)
            _maxX = value
        End Set
    End Property

    Public Property MinY() As Double
        Get
            Return _minY
        End Get
        Set(ByVal value As Double)
            _minY = value
        End Set
    End Property

    Public Property MaxY() As Double
        Get
            Return _maxY
        End Get
        Set(ByVal value As Double)
            _maxY = value
        End Set
    End Property
End Class

''' <summary>
''' SequenceNumber stays 0 until set.
''' </summary>
Friend Class TreeNode
    ''' <summary>
    ''' Shown minus 1 by ToString.
    ''' </summary>
    Protected _level As Integer
    ''' <summary>
    ''' LeftChild and RightChild start as Nothing. ToString reads the left child's own LeftChild,
    ''' two levels down.
    ''' </summary>
    Protected _leftChild As TreeNode
    Protected _rightChild As TreeNode
    ''' <summary>
    ''' Starts as Nothing until assigned through Owner.
    ''' </summary>
    Protected _owner As Reach
    Protected _sequenceNumber As Integer
    ''' <summary>
    ''' Starts at 0 and changes only through Flags.
    ''' </summary>
    Protected _flags As Integer

    ''' <summary>
    ''' Only nodeLevel is stored from the arguments. The children and owner start as Nothing and the
    ''' flags at 0.
    ''' </summary>
    Friend Sub New(ByVal nodeId As Integer, ByVal nodeLevel As Integer)
        _level = nodeLevel
        _leftChild = Nothing
        _rightChild = Nothing
        _owner = Nothing
        _flags = 0
    End Sub

    Friend Property Level() As Integer
        Get
            Return _level
        End Get
        Set(ByVal value As Integer)
            _level = value
        End Set
    End Property

    Friend Property LeftChild() As TreeNode
        Get
            Return _leftChild
        End Get
        Set(ByVal value As TreeNode)
            _leftChild = value
        End Set
    End Property

    Friend Property RightChild() As TreeNode
        Get
            Return _rightChild
        End Get
        Set(ByVal value As TreeNode)
            _rightChild = value
        End Set
    End Property

    Friend Property Owner() As Reach
        Get
            Return _owner
        End Get
        Set(ByVal value As Reach)
            _owner = value
        End Set
    End Property

    Friend Property SequenceNumber() As Integer
        Get
            Return _sequenceNumber
        End Get
        Set(ByVal value As Integer)
            _sequenceNumber = value
        End Set
    End Property

    Friend Property Flags() As Integer
        Get
            Return _flags
        End Get
        Set(ByVal value As Integer)
            _flags = value
        End Set
    End Property

    ''' <summary>
    ''' Levels are shown minus 1. With no right child, a leaf or a node whose left child has no left
    ''' child uses the one-level format. Otherwise the range runs from the level of the left child's
    ''' left child. With a right child, the range starts at that child's level. Example: Level 5
    ''' with a right child at Level 3 formats 2 and 4.
    ''' </summary>
    Public Overrides Function ToString() As String
        If _rightChild Is Nothing Then
            If _leftChild Is Nothing Then
                ' Example: a leaf at Level 1 formats 0.
                Return String.Format(ResourceLoader.GetString(11970), _level - 1)
            ElseIf _leftChild.LeftChild Is Nothing Then
                ' The left child has no left child of its own, so the left child's level is not
                ' shown.
                Return String.Format(ResourceLoader.GetString(11970), _level - 1)
            Else
                ' Example: a node at Level 6 with no right child, whose left child has a left
                ' child at Level 2, formats 1 and 5. The left child's own level is never used.
                Return String.Format(ResourceLoader.GetString(11993), _leftChild._leftChild.Level - 1, _level - 1)
            End If
        Else
            ' When a right child exists, the left child is not examined at all.
            Return String.Format(ResourceLoader.GetString(11993), _rightChild.Level - 1, _level - 1)
        End If
    End Function
End Class

''' <summary>
''' TypeLabel is set only here. Changing FieldType later does not update it.
''' </summary>
Friend Class FieldDescriptor
    ''' <summary>
    ''' Name as given. Nothing checks it for Nothing or emptiness.
    ''' </summary>
    Protected _name As String
    Protected _fieldType As OSGeo.OGR.FieldType
    Protected _typeLabel As String

    ''' <summary>
    ''' Maps the OGR type to a label. Both integer kinds share one label, as do both string kinds
    ''' and all three date/time kinds. Real has its own label, and every other type gets the
    ''' fallback label.
    ''' </summary>
    Public Sub New(ByVal fieldName As String, ByVal fieldKind As OSGeo.OGR.FieldType)
        _name = fieldName
        _fieldType = fieldKind
        ' _fieldType was just assigned from fieldKind, so testing either gives the same result.
        ' Example: OFTInteger64 gets the same label as OFTInteger.
        If _fieldType = OSGeo.OGR.FieldType.OFTInteger Or fieldKind = OSGeo.OGR.FieldType.OFTInteger64 Then
            _typeLabel = ResourceLoader.GetString(12014)
        ElseIf fieldKind = OSGeo.OGR.FieldType.OFTReal Then
            _typeLabel = ResourceLoader.GetString(12029)
        ElseIf fieldKind = OSGeo.OGR.FieldType.OFTString Or fieldKind = OSGeo.OGR.FieldType.OFTWideString Then
            _typeLabel = ResourceLoader.GetString(12038)
        ElseIf fieldKind = OSGeo.OGR.FieldType.OFTDate Or fieldKind = OSGeo.OGR.FieldType.OFTTime Or fieldKind = OSGeo.OGR.FieldType.OFTDateTime Then
            _typeLabel = ResourceLoader.GetString(12051)
        Else
            ' Example: OFTBinary matches none of the tests above and lands here.
            _typeLabel = ResourceLoader.GetString(2077)
        End If
    End Sub

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property FieldType() As OSGeo.OGR.FieldType
        Get
            Return _fieldType
        End Get
        Set(ByVal value As OSGeo.OGR.FieldType)
            _fieldType = value
        End Set
    End Property

    Public Property TypeLabel() As String
        Get
            Return _typeLabel
        End Get
        Set(ByVal value As String)
            _typeLabel = value
        End Set
    End Property
End Class

''' <summary>
''' The second constructor stores the caller's list itself rather than a copy.
''' </summary>
Friend Class IndexListSet
    Protected _setId As Integer
    Protected _indexLists As List(Of List(Of Integer))

    ''' <summary>
    ''' Starts with SetId 0 and an empty outer list, so inner lists can be added at once.
    ''' </summary>
    Public Sub New()
        _setId = 0
        _indexLists = New List(Of List(Of Integer))()
    End Sub

    ''' <summary>
    ''' lists is ByRef but only read, so the caller's variable is never reassigned.
    ''' </summary>
    Public Sub New(ByVal listSetId As Integer, ByRef lists As List(Of List(Of Integer)))
        _setId = listSetId
        _indexLists = lists
    End Sub

    Public Property SetId() As Integer
        Get
            Return _setId
        End Get
        Set(ByVal value As Integer)
            _setId = value
        End Set
    End Property

    Public Property IndexLists() As List(Of List(Of Integer))
        Get
            Return _indexLists
        End Get
        Set(ByVal value As List(Of List(Of Integer)))
            _indexLists = value
        End Set
    End Property
End Class

''' <summary>
''' Bands starts empty and BandCount at 0. Nothing here keeps the two in step. _geoTransform holds 6
''' values (indexes 0 to 5), the length of a GDAL geotransform.
''' </summary>
Friend Class RasterFile
    Protected _name As String
    Protected _dataset As OSGeo.GDAL.Dataset
    Protected _dataType As OSGeo.GDAL.DataType
    Protected _width As Integer
    Protected _height As Integer
    Protected _bandCount As Integer
    Protected _projectionWkt As String
    ''' <summary>
    ''' The field initializer gives each instance its own six-element array of zeros before the
    ''' constructor body runs. OriginX, PixelWidth and the other geometry fields are stored
    ''' separately, and nothing here fills them from this array.
    ''' </summary>
    Protected _geoTransform As Double() = New Double(5) {}
    Protected _spatialReference As OSGeo.OSR.SpatialReference
    Protected _originX As Double
    Protected _originY As Double
    Protected _pixelWidth As Double
    Protected _pixelHeight As Double
    Protected _rotation As Double
    Protected _bands As List(Of BandInfo)
    ''' <summary>
    ''' Set by its initializer rather than by the constructor, with the same effect of starting
    ''' empty.
    ''' </summary>
    Protected _sourcePath As String = String.Empty

    ''' <summary>
    ''' Width, Height, DataType, SpatialReference and the geometry fields keep their defaults until
    ''' set through properties.
    ''' </summary>
    Friend Sub New()
        _dataset = Nothing
        _bandCount = 0
        _name = String.Empty
        _projectionWkt = String.Empty
        _bands = New List(Of BandInfo)()
    End Sub

    Public Property Dataset() As OSGeo.GDAL.Dataset
        Get
            Return _dataset
        End Get
        Set(ByVal value As OSGeo.GDAL.Dataset)
            _dataset = value
        End Set
    End Property

    Public Property DataType() As OSGeo.GDAL.DataType
        Get
            Return _dataType
        End Get
        Set(ByVal value As OSGeo.GDAL.DataType)
            _dataType = value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    Public Property Height() As Integer
        Get
            Return _height
        End Get
        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not add or remove entries in Bands.
    ''' </summary>
    Public Property BandCount() As Integer
        Get
            Return _bandCount
        End Get
        Set(ByVal value As Integer)
            _bandCount = value
        End Set
    End Property

    Public Property ProjectionWkt() As String
        Get
            Return _projectionWkt
        End Get
        Set(ByVal value As String)
            _projectionWkt = value
        End Set
    End Property

    Public Property SpatialReference() As OSGeo.OSR.SpatialReference
        Get
            Return _spatialReference
        End Get
        Set(ByVal value As OSGeo.OSR.SpatialReference)
            _spatialReference = value
        End Set
    End Property

    Public Property OriginX() As Double
        Get
            Return _originX
        End Get
        Set(ByVal value As Double)
            _originX = value
        End Set
    End Property

    Public Property OriginY() As Double
        Get
            Return _originY
        End Get
        Set(ByVal value As Double)
            _originY = value
        End Set
    End Property

    Public Property PixelWidth() As Double
        Get
            Return _pixelWidth
        End Get
        Set(ByVal value As Double)
            _pixelWidth = value
        End Set
    End Property

    Public Property PixelHeight() As Double
        Get
            Return _pixelHeight
        End Get
        Set(ByVal value As Double)
            _pixelHeight = value
        End Set
    End Property

    Public Property Rotation() As Double
        Get
            Return _rotation
        End Get
        Set(ByVal value As Double)
            _rotation = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the list itself, so adding a BandInfo through it changes this object
    ''' without updating BandCount.
    ''' </summary>
    Public Property Bands() As List(Of BandInfo)
        Get
            Return _bands
        End Get
        Set(ByVal value As List(Of BandInfo))
            _bands = value
        End Set
    End Property

    Public Property SourcePath() As String
        Get
            Return _sourcePath
        End Get
        Set(ByVal value As String)
            _sourcePath = value
        End Set
    End Property
End Class

''' <summary>
''' Values are stored as passed, with no check that minimums are below maximums.
''' </summary>
Friend Class RotatedEnvelope
    Protected _xMin As Double
    Protected _yMin As Double
    Protected _xMax As Double
    Protected _yMax As Double
    Protected _angle As Double

    ''' <summary>
    ''' The argument order is xLow, yLow, xHigh, yHigh, followed by the rotation. The angle is
    ''' stored as given, and no unit is applied here.
    ''' </summary>
    Friend Sub New(ByVal xLow As Double, ByVal yLow As Double, ByVal xHigh As Double, ByVal yHigh As Double, ByVal rotation As Double)
        _xMin = xLow
        _yMin = yLow
        _xMax = xHigh
        _yMax = yHigh
        _angle = rotation
    End Sub

    Friend Property XMin() As Double
        Get
            Return _xMin
        End Get
        Set(ByVal value As Double)
            _xMin = value
        End Set
    End Property

    Friend Property YMin() As Double
        Get
            Return _yMin
        End Get
        Set(ByVal value As Double)
            _yMin = value
        End Set
    End Property

    Friend Property XMax() As Double
        Get
            Return _xMax
        End Get
        Set(ByVal value As Double)
            _xMax = value
        End Set
    End Property

    Friend Property YMax() As Double
        Get
            Return _yMax
        End Get
        Set(ByVal value As Double)
            _yMax = value
        End Set
    End Property

    Friend Property Angle() As Double
        Get
            Return _angle
        End Get
        Set(ByVal value As Double)
            _angle = value
        End Set
    End Property
End Class

''' <summary>
''' The constructor sets only Id and SampleGroups, storing the caller's list itself. Counts and
''' min/max stay 0 until assigned.
''' </summary>
Friend Class SampleGroupSummary
    Protected _id As Integer
    Protected _rowCount As Integer
    Protected _columnCount As Integer
    Protected _bandCount As Integer
    Protected _classCount As Integer
    Protected _minValue As Double
    Protected _maxValue As Double
    Protected _sampleGroups As List(Of List(Of WeightedSample))

    ''' <summary>
    ''' Only the id and the list are taken. Counts, MinValue and MaxValue keep their defaults, and a
    ''' Nothing list is accepted.
    ''' </summary>
    Public Sub New(ByVal summaryId As Integer, ByVal groups As List(Of List(Of WeightedSample)))
        _id = summaryId
        _sampleGroups = groups
    End Sub

    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property RowCount() As Integer
        Get
            Return _rowCount
        End Get
        Set(ByVal value As Integer)
            _rowCount = value
        End Set
    End Property

    Public Property ColumnCount() As Integer
        Get
            Return _columnCount
        End Get
        Set(ByVal value As Integer)
            _columnCount = value
        End Set
    End Property

    Public Property BandCount() As Integer
        Get
            Return _bandCount
        End Get
        Set(ByVal value As Integer)
            _bandCount = value
        End Set
    End Property

    Public Property ClassCount() As Integer
        Get
            Return _classCount
        End Get
        Set(ByVal value As Integer)
            _classCount = value
        End Set
    End Property

    Public Property MinValue() As Double
        Get
            Return _minValue
        End Get
        Set(ByVal value As Double)
            _minValue = value
        End Set
    End Property

    Public Property MaxValue() As Double
        Get
            Return _maxValue
        End Get
        Set(ByVal value As Double)
            _maxValue = value
        End Set
    End Property

    Public Property SampleGroups() As List(Of List(Of WeightedSample))
        Get
            Return _sampleGroups
        End Get
        Set(ByVal value As List(Of List(Of WeightedSample)))
            _sampleGroups = value
        End Set
    End Property
End Class

End Namespace
