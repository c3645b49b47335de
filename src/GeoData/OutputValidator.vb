Namespace GeoData
    ''' <summary>
    ''' Checks an output location before a job writes to it.
    ''' </summary>
    Friend Module OutputValidator
        ''' <summary>
        ''' True when an output can be written at sPath: nothing stands there yet and its folder
        ''' exists. Otherwise False, with the reason in sErr.
        ''' </summary>
        Friend Function Validate(ByVal sPath As String, ByRef sErr As String) As Boolean
            If String.IsNullOrEmpty(sPath) Then
                sErr = "No output name."
                Return False
            End If
            If IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath) Then
                sErr = "The output already exists: " & sPath
                Return False
            End If
            Dim sDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(sPath))
            If Not IO.Directory.Exists(sDir) Then
                sErr = "The output folder does not exist: " & sDir
                Return False
            End If
            Return True
        End Function

        Friend Function CanWrite(ByVal sPath As String, ByRef sErr As String) As Boolean
            Return Validate(sPath, sErr)
        End Function

        Friend Function CheckOutputPath(ByVal sPath As String, ByRef sErr As String) As Boolean
            Return Validate(sPath, sErr)
        End Function

        Friend Function ValidateOutput(ByVal sPath As String, ByRef sErr As String) As Boolean
            Return Validate(sPath, sErr)
        End Function

        Friend Function ValidateOutputPath(ByVal sPath As String, ByRef sErr As String) As Boolean
            Return Validate(sPath, sErr)
        End Function

        ''' <summary>
        ''' True when the layer's geometries carry Z values.
        ''' </summary>
        Friend Function HasZValues(ByVal layer As OgrLayerInfo) As Boolean
            If (CInt(layer.Layer.GetGeomType()) And &H80000000) <> 0 Then Return True
            layer.Layer.ResetReading()
            Dim f As OSGeo.OGR.Feature = layer.Layer.GetNextFeature()
            layer.Layer.ResetReading()
            If f Is Nothing OrElse f.GetGeometryRef() Is Nothing Then Return False
            Return f.GetGeometryRef().GetCoordinateDimension() = 3
        End Function

        ''' <summary>
        ''' How many square map units of the spatial reference (metres when it is Nothing) one area
        ''' unit holds: SquareMeters, SquareKilometers, Hectares, Acres, SquareFeet or SquareMiles
        ''' (case and spaces ignored). 0 for any other name.
        ''' </summary>
        Friend Function GetAreaUnitFactor(ByVal sr As OSGeo.OSR.SpatialReference, ByVal sUnits As String) As Double
            Dim dSquareMeters As Double
            Select Case sUnits.Replace(" ", "").ToLowerInvariant()
                Case "squaremeters" : dSquareMeters = 1
                Case "squarekilometers" : dSquareMeters = 1000000
                Case "hectares" : dSquareMeters = 10000
                Case "acres" : dSquareMeters = 4046.8564224
                Case "squarefeet" : dSquareMeters = 0.09290304
                Case "squaremiles" : dSquareMeters = 2589988.110336
                Case Else : Return 0
            End Select
            Dim dMeters As Double = If(sr Is Nothing, 1, sr.GetLinearUnits())
            Return dSquareMeters / (dMeters * dMeters)
        End Function
    End Module
End Namespace
