Namespace GeoData
    ''' <summary>
    ''' Module members are shared and can be used without qualification anywhere in the GeoData
    ''' namespace. For example, an Integer 3 times Billion yields 3,000,000,000 as a Long, which is
    ''' above Integer.MaxValue (2,147,483,647).
    ''' </summary>
    Module ScaleConstants
        ''' <summary>
        ''' Declared as Long, so multiplying it by an Integer is done in Long and cannot overflow
        ''' the Integer range.
        ''' </summary>
        Public Billion As Long = 1000000000
    End Module

    ''' <summary>
    ''' Five-component coordinate. Components not passed to a constructor stay 0, so a 2D point
    ''' reports Z, M and W as 0 rather than as absent.
    ''' </summary>
    Friend Class Coordinate5
        ''' <summary>
        ''' Fields are Protected, so subclasses can change them without going through the property
        ''' setters.
        ''' </summary>
        Protected _x As Double
        ''' <summary>
        ''' The components are Double, so each one defaults to 0.0 rather than NaN, and an unset
        ''' component cannot be told apart from a real zero.
        ''' </summary>
        Protected _y As Double
        Protected _z As Double
        Protected _m As Double
        Protected _w As Double

        ''' <summary>
        ''' All five components stay 0 here, so a default Coordinate5 is the origin.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Segment's four-Double constructor goes through this overload, so its end points carry
        ''' only X and Y.
        ''' </summary>
        Friend Sub New(dx As Double, dy As Double)
            _x = dx
            _y = dy
        End Sub

        ''' <summary>
        ''' Each larger overload appends the next component in the fixed order X, Y, Z, M, W.
        ''' </summary>
        Friend Sub New(dx As Double, dy As Double, dz As Double)
            _x = dx
            _y = dy
            _z = dz
        End Sub

        ''' <summary>
        ''' No overload sets W without M, so a caller that needs W but has no measure passes 0 for M
        ''' in the five-argument form.
        ''' </summary>
        Friend Sub New(dx As Double, dy As Double, dz As Double, dm As Double)
            _x = dx
            _y = dy
            _z = dz
            _m = dm
        End Sub

        ''' <summary>
        ''' Arguments map to components by position only, so passing M where Z is expected silently
        ''' swaps their meaning.
        ''' </summary>
        Friend Sub New(dx As Double, dy As Double, dz As Double, dm As Double, dw As Double)
            _x = dx
            _y = dy
            _z = dz
            _m = dm
            _w = dw
        End Sub

        ''' <summary>
        ''' The getters and setters read and write the field directly with no validation, so NaN or
        ''' infinite values are stored as given.
        ''' </summary>
        Friend Property X As Double
            Get
                Return _x
            End Get
            Set(dx As Double)
                _x = dx
            End Set
        End Property

        Friend Property Y As Double
            Get
                Return _y
            End Get
            Set(dy As Double)
                _y = dy
            End Set
        End Property

        Friend Property Z As Double
            Get
                Return _z
            End Get
            Set(dz As Double)
                _z = dz
            End Set
        End Property

        Friend Property M As Double
            Get
                Return _m
            End Get
            Set(dm As Double)
                _m = dm
            End Set
        End Property

        Friend Property W As Double
            Get
                Return _w
            End Get
            Set(dw As Double)
                _w = dw
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Point with an integer Index and no M component. The four-argument constructor leaves W at 0,
    ''' and Index is stored without any range or uniqueness check.
    ''' </summary>
    Friend Class IndexedPoint
        ''' <summary>
        ''' Unlike Coordinate5 there is no M field, so copying a Coordinate5 into an IndexedPoint
        ''' drops its M value.
        ''' </summary>
        Protected _x As Double
        Protected _y As Double
        Protected _z As Double
        Protected _w As Double
        ''' <summary>
        ''' _index defaults to 0 when the parameterless constructor is used, which is
        ''' indistinguishable from a real index of 0.
        ''' </summary>
        Protected _index As Integer

        Friend Sub New()

        End Sub

        Friend Sub New(dx As Double, dy As Double, dz As Double, idx As Integer)
            _x = dx
            _y = dy
            _z = dz
            _index = idx
        End Sub

        ''' <summary>
        ''' W comes before idx in this overload, so the index is always the last argument in both
        ''' constructors.
        ''' </summary>
        Friend Sub New(dx As Double, dy As Double, dz As Double, dw As Double, idx As Integer)
            _x = dx
            _y = dy
            _z = dz
            _w = dw
            _index = idx
        End Sub

        Friend Property X As Double
            Get
                Return _x
            End Get
            Set(dx As Double)
                _x = dx
            End Set
        End Property

        Friend Property Y As Double
            Get
                Return _y
            End Get
            Set(dy As Double)
                _y = dy
            End Set
        End Property

        Friend Property Z As Double
            Get
                Return _z
            End Get
            Set(dz As Double)
                _z = dz
            End Set
        End Property

        Friend Property W As Double
            Get
                Return _w
            End Get
            Set(dw As Double)
                _w = dw
            End Set
        End Property

        ''' <summary>
        ''' The setter overwrites the index directly, so two points can end up with the same Index.
        ''' </summary>
        Friend Property Index As Integer
            Get
                Return _index
            End Get
            Set(idx As Integer)
                _index = idx
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Constructor arguments are stored as given. Nothing checks that MinX ≤ MaxX or MinY ≤ MaxY,
    ''' so swapped corners stay swapped.
    ''' </summary>
    Friend Class Bounds
        ''' <summary>
        ''' The four edges are independent Doubles that default to 0, so a default Bounds is the
        ''' degenerate box at the origin.
        ''' </summary>
        Protected _minX As Double
        Protected _minY As Double
        Protected _maxX As Double
        Protected _maxY As Double

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The arguments are assigned by position only. For example, New(10, 0, 2, 5) gives MinX 10
        ''' and MaxX 2.
        ''' </summary>
        Friend Sub New(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            _minX = x1
            _minY = y1
            _maxX = x2
            _maxY = y2
        End Sub

        ''' <summary>
        ''' Any width taken as MaxX minus MinX is negative when the corners were passed swapped, as
        ''' in the 10 and 2 example above.
        ''' </summary>
        Friend Property MinX As Double
            Get
                Return _minX
            End Get
            Set(value As Double)
                _minX = value
            End Set
        End Property

        Friend Property MinY As Double
            Get
                Return _minY
            End Get
            Set(value As Double)
                _minY = value
            End Set
        End Property

        Friend Property MaxX As Double
            Get
                Return _maxX
            End Get
            Set(value As Double)
                _maxX = value
            End Set
        End Property

        Friend Property MaxY As Double
            Get
                Return _maxY
            End Get
            Set(value As Double)
                _maxY = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Each end is a full Coordinate5, but only its X and Y take part in Length.
    ''' </summary>
    Friend Class Segment
        Protected _start As Coordinate5
        Protected _end As Coordinate5
        ''' <summary>
        ''' Start and End must both be assigned before Length is read.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Stores the references, not copies, so moving a Coordinate5 that is shared with another
        ''' Segment or a caller changes both.
        ''' </summary>
        Friend Sub New(st As Coordinate5, e As Coordinate5)
            _start = st
            _end = e
        End Sub

        ''' <summary>
        ''' This overload creates two new Coordinate5 objects through the two-argument constructor,
        ''' so Z, M and W are 0 and the ends are not shared with any caller.
        ''' </summary>
        Friend Sub New(sx As Double, sy As Double, ex As Double, ey As Double)
            _start = New Coordinate5(sx, sy)
            _end = New Coordinate5(ex, ey)
        End Sub

        ''' <summary>
        ''' Assigning Start replaces the reference, whereas setting Start.X changes the Coordinate5
        ''' object itself, and that change is seen by every holder of it.
        ''' </summary>
        Friend Property [Start] As Coordinate5
            Get
                Return _start
            End Get
            Set(value As Coordinate5)
                _start = value
            End Set
        End Property

        ''' <summary>
        ''' The name is bracketed because End is a reserved word in Visual Basic.
        ''' </summary>
        Friend Property [End] As Coordinate5
            Get
                Return _end
            End Get
            Set(value As Coordinate5)
                _end = value
            End Set
        End Property

        ''' <summary>
        ''' Planar length from X and Y only; Z is ignored. For (0,0)-(3,4) it is 5. A Segment made
        ''' with the parameterless constructor has Nothing at both ends, so reading Length then
        ''' throws NullReferenceException.
        ''' </summary>
        Friend ReadOnly Property Length As Double
            Get
                ' Subtracting End minus Start only fixes the sign of dx and dy, and squaring
                ' removes it, so a reversed segment has the same Length.
                Dim dx = [End].X - [Start].X
                Dim dy = [End].Y - [Start].Y
                ' With (0,0)-(3,4), dx is 3 and dy is 4, which gives Sqrt(9 + 16) = 5. If dx
                ' reaches about 1e200, then dx * dx overflows to Double infinity and so does
                ' Length.
                Return Math.Sqrt(dx * dx + dy * dy)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds an OGR Geometry by reference and has no Dispose, so releasing the native geometry
    ''' stays with whoever created it.
    ''' </summary>
    Friend Class GeometryFeature
        ''' <summary>
        ''' _shape is Nothing after the parameterless constructor, and _id is 0.
        ''' </summary>
        Protected _shape As OSGeo.OGR.Geometry
        Protected _id As Integer

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' featureId is stored as given; nothing ties it to an id held inside the OGR geometry.
        ''' </summary>
        Friend Sub New(geometry As OSGeo.OGR.Geometry, featureId As Integer)
            _shape = geometry
            _id = featureId
        End Sub

        ''' <summary>
        ''' The setter swaps the reference only, so the previously held geometry is not released
        ''' here.
        ''' </summary>
        Friend Property Shape As OSGeo.OGR.Geometry
            Get
                Return _shape
            End Get
            Set(value As OSGeo.OGR.Geometry)
                _shape = value
            End Set
        End Property

        Friend Property Id As Integer
            Get
                Return _id
            End Get
            Set(value As Integer)
                _id = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' An index paired with a Segment, stored independently of the Segment's own end points.
    ''' </summary>
    Friend Class IndexedSegment
        Protected _edge As Segment
        Protected _index As Integer

        ''' <summary>
        ''' Edge stays Nothing, so reading Edge.Length on a default instance throws
        ''' NullReferenceException.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Edge is kept by reference, and Index is stored unchecked.
        ''' </summary>
        Friend Sub New(seg As Segment, idx As Integer)
            _edge = seg
            _index = idx
        End Sub

        ''' <summary>
        ''' The getter returns the stored Segment itself, so changing its ends through this property
        ''' also changes what any other holder of that Segment sees.
        ''' </summary>
        Friend Property Edge As Segment
            Get
                Return _edge
            End Get
            Set(value As Segment)
                _edge = value
            End Set
        End Property

        Friend Property Index As Integer
            Get
                Return _index
            End Get
            Set(value As Integer)
                _index = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Nine entries named by row, then column. The parameterless constructor leaves every entry 0,
    ''' which gives the zero matrix, not the identity.
    ''' </summary>
    Friend Class Matrix3
        ''' <summary>
        ''' The digits give the row, then the column, so _m12 is row 1, column 2, and _m31 is row 3,
        ''' column 1.
        ''' </summary>
        Protected _m11 As Double
        Protected _m12 As Double
        Protected _m13 As Double
        Protected _m21 As Double
        Protected _m22 As Double
        Protected _m23 As Double
        Protected _m31 As Double
        Protected _m32 As Double
        Protected _m33 As Double

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The arguments run row by row. For example, New(1, 0, 0, 0, 1, 0, 0, 0, 1) gives the
        ''' identity matrix.
        ''' </summary>
        Friend Sub New(a11 As Double, a12 As Double, a13 As Double, a21 As Double, a22 As Double, a23 As Double, a31 As Double, a32 As Double, a33 As Double)
            _m11 = a11
            _m12 = a12
            _m13 = a13
            _m21 = a21
            _m22 = a22
            _m23 = a23
            _m31 = a31
            _m32 = a32
            _m33 = a33
        End Sub

        ''' <summary>
        ''' Each entry property is a plain field accessor; the class does no multiplication or
        ''' inversion with them.
        ''' </summary>
        Friend Property M11 As Double
            Get
                Return _m11
            End Get
            Set(value As Double)
                _m11 = value
            End Set
        End Property

        Friend Property M12 As Double
            Get
                Return _m12
            End Get
            Set(value As Double)
                _m12 = value
            End Set
        End Property

        Friend Property M13 As Double
            Get
                Return _m13
            End Get
            Set(value As Double)
                _m13 = value
            End Set
        End Property

        Friend Property M21 As Double
            Get
                Return _m21
            End Get
            Set(value As Double)
                _m21 = value
            End Set
        End Property

        Friend Property M22 As Double
            Get
                Return _m22
            End Get
            Set(value As Double)
                _m22 = value
            End Set
        End Property

        Friend Property M23 As Double
            Get
                Return _m23
            End Get
            Set(value As Double)
                _m23 = value
            End Set
        End Property

        Friend Property M31 As Double
            Get
                Return _m31
            End Get
            Set(value As Double)
                _m31 = value
            End Set
        End Property

        Friend Property M32 As Double
            Get
                Return _m32
            End Get
            Set(value As Double)
                _m32 = value
            End Set
        End Property

        Friend Property M33 As Double
            Get
                Return _m33
            End Get
            Set(value As Double)
                _m33 = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A string paired with a numeric weight and size.
    ''' </summary>
    Friend Class StyledText
        Protected _text As String
        ''' <summary>
        ''' Weight is a Short, so it holds values from -32768 to 32767.
        ''' </summary>
        Protected _weight As Short
        Protected _size As Double

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' content may be Nothing and is stored unchanged, as are the weight and size, with no
        ''' range check.
        ''' </summary>
        Friend Sub New(content As String, fontWeight As Short, fontSize As Double)
            _text = content
            _weight = fontWeight
            _size = fontSize
        End Sub

        Friend Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
            End Set
        End Property

        Friend Property Weight As Short
            Get
                Return _weight
            End Get
            Set(value As Short)
                _weight = value
            End Set
        End Property

        Friend Property Size As Double
            Get
                Return _size
            End Get
            Set(value As Double)
                _size = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs a label with a location held by reference.
    ''' </summary>
    Friend Class LabeledPoint
        Protected _label As String
        Protected _location As Coordinate5
        ''' <summary>
        ''' This Weight is a Double, unlike StyledText's Short weight, so the two cannot be assigned
        ''' to each other without conversion.
        ''' </summary>
        Protected _weight As Double

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' point is kept by reference, so later changes to that Coordinate5 show up in Location.
        ''' </summary>
        Friend Sub New(labelText As String, point As Coordinate5, pointWeight As Double)
            _label = labelText
            _location = point
            _weight = pointWeight
        End Sub

        Friend Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
            End Set
        End Property

        Friend Property Location As Coordinate5
            Get
                Return _location
            End Get
            Set(value As Coordinate5)
                _location = value
            End Set
        End Property

        Friend Property Weight As Double
            Get
                Return _weight
            End Get
            Set(value As Double)
                _weight = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same four bounds as Bounds, with the same lack of ordering checks, plus a label. The two are
    ''' separate types and neither converts to the other.
    ''' </summary>
    Friend Class Extent
        ''' <summary>
        ''' The field layout is the same as Bounds plus _label, which defaults to Nothing.
        ''' </summary>
        Protected _minX As Double
        Protected _minY As Double
        Protected _maxX As Double
        Protected _maxY As Double
        Protected _label As String

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The first four arguments follow the same positional rule as Bounds, and the label comes
        ''' last.
        ''' </summary>
        Friend Sub New(x1 As Double, y1 As Double, x2 As Double, y2 As Double, labelText As String)
            _minX = x1
            _minY = y1
            _maxX = x2
            _maxY = y2
            _label = labelText
        End Sub

        ''' <summary>
        ''' Like Bounds, the edges are stored as assigned, so Extent carries the same risk of
        ''' swapped corners.
        ''' </summary>
        Friend Property MinX As Double
            Get
                Return _minX
            End Get
            Set(value As Double)
                _minX = value
            End Set
        End Property

        Friend Property MinY As Double
            Get
                Return _minY
            End Get
            Set(value As Double)
                _minY = value
            End Set
        End Property

        Friend Property MaxX As Double
            Get
                Return _maxX
            End Get
            Set(value As Double)
                _maxX = value
            End Set
        End Property

        Friend Property MaxY As Double
            Get
                Return _maxY
            End Get
            Set(value As Double)
                _maxY = value
            End Set
        End Property

        Friend Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Three independent text fields with no relation enforced between them.
    ''' </summary>
    Friend Class Annotation
        Protected _title As String
        Protected _description As String
        Protected _note As String

        ''' <summary>
        ''' String members of these holders stay Nothing, not empty, when the parameterless
        ''' constructor is used.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Each argument is stored as given, so Nothing and empty strings both pass through
        ''' unchanged.
        ''' </summary>
        Friend Sub New(titleText As String, descriptionText As String, noteText As String)
            _title = titleText
            _description = descriptionText
            _note = noteText
        End Sub

        ''' <summary>
        ''' A caller that reads Title on a default instance must handle Nothing.
        ''' </summary>
        Friend Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                _title = value
            End Set
        End Property

        Friend Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                _description = value
            End Set
        End Property

        Friend Property Note As String
            Get
                Return _note
            End Get
            Set(value As String)
                _note = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the settings needed to describe one OGR attribute field.
    ''' </summary>
    Friend Class FieldDefinition
        Protected _name As String
        ''' <summary>
        ''' The type uses OGR's FieldType enumeration, and the parameterless constructor leaves it
        ''' at that enumeration's zero value.
        ''' </summary>
        Protected _fieldType As OSGeo.OGR.FieldType
        Protected _width As Integer
        Protected _precision As Integer

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Width and Precision are stored unchecked; whether a value fits is left to OGR when the
        ''' field is created.
        ''' </summary>
        Friend Sub New(fieldName As String, ogrType As OSGeo.OGR.FieldType, fieldWidth As Integer, fieldPrecision As Integer)
            ' The name is stored unchanged, with no check for length or duplicates against other
            ' definitions.
            _name = fieldName
            _fieldType = ogrType
            _width = fieldWidth
            _precision = fieldPrecision
        End Sub

        Friend Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' The property is named DataType while its backing field is _fieldType; both refer to the
        ''' same OGR FieldType value.
        ''' </summary>
        Friend Property DataType As OSGeo.OGR.FieldType
            Get
                Return _fieldType
            End Get
            Set(value As OSGeo.OGR.FieldType)
                _fieldType = value
            End Set
        End Property

        Friend Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                _width = value
            End Set
        End Property

        ''' <summary>
        ''' Precision is stored independently of Width, so nothing here stops it from exceeding
        ''' Width.
        ''' </summary>
        Friend Property Precision As Integer
            Get
                Return _precision
            End Get
            Set(value As Integer)
                _precision = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs an integer Id with a label; neither uniqueness nor a non-empty label is enforced.
    ''' </summary>
    Friend Class IdentifiedName
        ''' <summary>
        ''' _id defaults to 0 and _label to Nothing under the parameterless constructor.
        ''' </summary>
        Protected _id As Integer
        Protected _label As String

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The identifier and label are stored as given.
        ''' </summary>
        Friend Sub New(identifier As Integer, labelText As String)
            _id = identifier
            _label = labelText
        End Sub

        Friend Property Id As Integer
            Get
                Return _id
            End Get
            Set(value As Integer)
                _id = value
            End Set
        End Property

        ''' <summary>
        ''' Any string, including Nothing, is accepted and returned unchanged.
        ''' </summary>
        Friend Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
            End Set
        End Property
    End Class
End Namespace
