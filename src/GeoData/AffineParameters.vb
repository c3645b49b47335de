' Holds six Double coefficients. Each one sits behind a read-write property that stores and
' returns the value unchanged, with no range checks and no arithmetic here. All six start at 0, so
' any coefficient left unset reads back as 0.
Namespace GeoData
Friend Class AffineParameters
#Region "Member variables"
  ''' <summary>
  ''' Term1 to Term6 back Coefficient1 to Coefficient6 in order. They are Protected, so a derived
  ''' class can set them without going through the properties.
  ''' </summary>
  Protected Term1 As Double = 0
  Protected Term2 As Double = 0
  Protected Term3 As Double = 0
  Protected Term4 As Double = 0
  Protected Term5 As Double = 0
  Protected Term6 As Double = 0
  Public Sub New()
  End Sub
#End Region
  Public Property Coefficient1() As Double
    Get
      Return Term1
    End Get
    Set(ByVal value As Double)
      Term1 = value
    End Set
  End Property
  Public Property Coefficient2() As Double
    Get
      Return Term2
    End Get
    Set(ByVal value As Double)
      Term2 = value
    End Set
  End Property
  Public Property Coefficient3() As Double
    Get
      Return Term3
    End Get
    Set(ByVal value As Double)
      Term3 = value
    End Set
  End Property
  Public Property Coefficient4() As Double
    Get
      Return Term4
    End Get
    Set(ByVal value As Double)
      Term4 = value
    End Set
  End Property
  Public Property Coefficient5() As Double
    Get
      Return Term5
    End Get
    Set(ByVal value As Double)
      Term5 = value
    End Set
  End Property
  Public Property Coefficient6() As Double
    Get
      Return Term6
    End Get
    Set(ByVal value As Double)
      Term6 = value
    End Set
  End Property
End Class
End Namespace
