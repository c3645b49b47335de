Namespace GeoData
    ''' <summary>
    ''' Compares spatial references and makes the transformation between them.
    ''' </summary>
    Friend Module CoordinateMatcher
        ''' <summary>
        ''' True when the two references are the same (or both missing). Otherwise False, with ct
        ''' set to the transformation from srFrom to srTo, or Nothing when none can be made.
        ''' </summary>
        Friend Function IsSameReference(ByVal srFrom As OSGeo.OSR.SpatialReference, ByVal srTo As OSGeo.OSR.SpatialReference,
                                        ByRef ct As OSGeo.OSR.CoordinateTransformation) As Boolean
            ct = Nothing
            If srFrom Is Nothing AndAlso srTo Is Nothing Then Return True
            If srFrom IsNot Nothing AndAlso srTo IsNot Nothing Then
                If srFrom.IsSame(srTo) <> 0 Then Return True
                Try
                    ct = New OSGeo.OSR.CoordinateTransformation(srFrom, srTo)
                Catch ex As Exception
                    ct = Nothing
                End Try
            End If
            Return False
        End Function

        Friend Function IsSameSpatialReference(ByVal srFrom As OSGeo.OSR.SpatialReference, ByVal srTo As OSGeo.OSR.SpatialReference,
                                               ByRef ct As OSGeo.OSR.CoordinateTransformation) As Boolean
            Return IsSameReference(srFrom, srTo, ct)
        End Function

        ''' <summary>
        ''' True when data in srFrom can be brought into srTo: the same reference, or one a
        ''' transformation reaches (then in ct).
        ''' </summary>
        Friend Function CheckCoorTransform(ByVal srFrom As OSGeo.OSR.SpatialReference, ByVal srTo As OSGeo.OSR.SpatialReference,
                                           ByRef ct As OSGeo.OSR.CoordinateTransformation) As Boolean
            Return IsSameReference(srFrom, srTo, ct) OrElse ct IsNot Nothing
        End Function
    End Module
End Namespace
