' Holds seven Double parameters named as three translations, three rotations and a scale. Each one
' sits behind a read-write property that stores and returns the value unchanged. Nothing here
' applies the parameters or checks their range.
Namespace GeoData
Friend Class HelmertParameters
#Region "Member variables"
  Protected DeltaX As Double = 0
  Protected DeltaY As Double = 0
  Protected DeltaZ As Double = 0
  ''' <summary>
  ''' The rotations are kept in whatever units callers store, with no conversion in this class.
  ''' </summary>
  Protected RotationAlpha As Double = 0
  Protected RotationBeta As Double = 0
  Protected RotationGamma As Double = 0
  ''' <summary>
  ''' ScaleFactor starts at 0 like the translations and rotations, so Scale reads back 0 until it is
  ''' set.
  ''' </summary>
  Protected ScaleFactor As Double = 0
  Public Sub New()
  End Sub
#End Region
  Public Property TranslationX() As Double
    Get
      Return DeltaX
    End Get
    Set(ByVal value As Double)
      DeltaX = value
    End Set
  End Property
  Public Property TranslationY() As Double
    Get
      Return DeltaY
    End Get
    Set(ByVal value As Double)
      DeltaY = value
    End Set
  End Property
  Public Property TranslationZ() As Double
    Get
      Return DeltaZ
    End Get
    Set(ByVal value As Double)
      DeltaZ = value
    End Set
  End Property
  Public Property RotationX() As Double
    Get
      Return RotationAlpha
    End Get
    Set(ByVal value As Double)
      RotationAlpha = value
    End Set
  End Property
  Public Property RotationY() As Double
    Get
      Return RotationBeta
    End Get
    Set(ByVal value As Double)
      RotationBeta = value
    End Set
  End Property
  Public Property RotationZ() As Double
    Get
      Return RotationGamma
    End Get
    Set(ByVal value As Double)
      RotationGamma = value
    End Set
  End Property
  Public Property Scale() As Double
    Get
      Return ScaleFactor
    End Get
    Set(ByVal value As Double)
      ScaleFactor = value
    End Set
  End Property
End Class
End Namespace
