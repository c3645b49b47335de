' Runs five interpolation and surface operations as checked, user-facing steps, each turning
' feature layers or a loaded surface into new feature layers or rasters. The public functions
' share one sequence. They open and check the inputs, refuse to overwrite an existing output, and
' pass a licence gate. They then call a worker in TinOperations or DensityRasterBuilder, dispose
' what it returns and write an audit log entry. Each returns 0 on success, 1 on a checked failure
' and 1000098 when an exception escapes. They share the class field _allowOverwrite and the static
' AppConstants._isLimited, which the raster functions set and later read.
Imports Microsoft.VisualBasic.Strings
Imports PRIVALINCommonApp
Imports System.Runtime.InteropServices
Imports OSGeo.OGR
Imports OSGeo.OSR
Imports ETParser64
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    '* Grid Option***************************
    '* Grid Option***************************

    Public Function FeaturesTo3DTin(ByVal sInFeatureName As String, ByVal sOutFeatureName As String, ByVal sInTINName As String, Optional ByVal bVertex As Boolean = False) As Integer
        ' Builds a 3D output feature layer from an input feature layer and a surface file. Checks
        ' run in a fixed order: input opens, input has features, surface loads, surface is not
        ' geographic, output does not exist, licence passes. The first check that fails shows its
        ' message and returns 1, so later inputs are never touched.
        Dim sRunName As String = ResourceLoader.LoadText(51204)
        Dim sMsgTitle As String = ResourceLoader.LoadText(51235)
        Dim sMsg As String = String.Empty

        ' The stopwatch covers the whole run, including early returns, because it is stopped and
        ' printed in Finally.
        Dim swProc As New Stopwatch
        Dim oFC As OgrLayerInfo = Nothing
        Try
            swProc.Reset()
            swProc.Start()

            ' oFC is declared outside the Try so that Finally can dispose its data source on every
            ' exit path. An empty field name is passed because this operation reads no attribute
            ' field.
            oFC = OgrLayerInfo.Open(sInFeatureName, String.Empty, False)
            If oFC Is Nothing Then
                sMsg = ResourceLoader.LoadText(46949) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' The argument 1 asks OGR to count features even when the count is costly, so a layer
            ' that reports no count still gets a real number. A layer with zero features is
            ' rejected before the surface is loaded.
            Dim lCount As Long = oFC.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                sMsg = ResourceLoader.LoadText(47018) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' Load returns False rather than throwing when the surface cannot be read. That case
            ' is reported with the shared load-failure text.
            Dim oTIN As New GridSettings
            If oTIN.Load(sInTINName) = False Then
                sMsg = ResourceLoader.LoadText(45638) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' The geographic test only runs when the surface carries a spatial reference. A
            ' surface with no reference passes through unchecked. Any non-zero IsGeographic result
            ' rejects the run.
            Dim oSR As OSGeo.OSR.SpatialReference = oTIN.SpatialReference
            If oSR IsNot Nothing Then
                Dim iIsGeographic As Integer = oSR.IsGeographic()
                If iIsGeographic <> 0 Then
                    sMsg = ResourceLoader.LoadText(50013) & Win32Helper.GetErrorDetails()
                    Win32Helper.ShowMessage(sMsg, sRunName, False)
                    Return 1
                End If
            End If

            ' The output must not exist yet, so an existing layer is never overwritten. The second
            ' argument is a resource text handed to Exists alongside the output name.
            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.LoadText(2077)) Then
                sMsg = ResourceLoader.LoadText(47091) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' bSizeOK starts False and is set True only on the passing branches below. Every other
            ' branch leaves it False and puts its reason in sErr.
            Dim bSizeOK As Boolean
            Dim bKeyValid As Boolean
            Dim sErr As String = String.Empty
            LicenseManager.Initialize()
            ' When the weighted sum of the three table entries is not 10, the key is validated
            ' again and the run is refused with text 47749. For example, entries 3, 2 and 2 give
            ' 2*3+2+2 = 10 and continue to the key test. The result in bKeyValid does not change
            ' the outcome.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bKeyValid = LicenseManager.Validate(ResourceLoader.LoadText(11074))
                sErr = ResourceLoader.LoadText(47749)
                bSizeOK = False
            Else
                ' Without a full-version key, the run needs _allowOverwrite to be True and the
                ' surface's sample count to be at most _limitCount. With a limit of 500, 500
                ' samples pass and 501 samples fail, and the limit value is put into the error
                ' text.
                If LicenseSupport.IsFullVersion(LicenseSupport.GetLicenseKey()) = False Then
                    If _allowOverwrite = True Then
                        If oTIN.Samples.Count > AppConstants._limitCount Then
                            sErr = ResourceLoader.LoadText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.LoadText(47506)
                        Else
                            bSizeOK = True
                        End If
                    Else

                        ' Reached when the key is not full and _allowOverwrite is False. The run
                        ' is refused regardless of the sample count.
                        sErr = ResourceLoader.LoadText(47179)
                    End If
                Else
                    bSizeOK = True
                End If
            End If

            ' The start message appears only once every check has passed. Refusals skip straight
            ' to the final block with sErr.
            If bSizeOK = True Then
                sMsg = ResourceLoader.LoadText(47202)
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                ' bVertex is passed through unchanged. The worker reads the open input layer and
                ' the loaded surface and returns Nothing when it fails.
                Dim oOutLayer As OgrLayerInfo = TinOperations.FeaturesTo3D(oFC, sOutFeatureName, oTIN, bVertex)

                If Not oOutLayer Is Nothing Then
                    'Cleanup
                    oOutLayer.Layer.Dispose()
                    ' The returned layer is disposed before its data source. That ensures the
                    ' output is released before the audit entry and the success messages.
                    oOutLayer.DataSource.Dispose()
                    '*** Audit Trail Logging
                    Win32Helper.WriteAuditLog(sRunName, sInFeatureName, sOutFeatureName, ResourceLoader.LoadText(47213), bVertex.ToString(), sInTINName)
                    '*** Audit Trail Logging
                    sMsg = ResourceLoader.LoadText(47222)
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)
                    ' The closing message is shown with an empty title and False, after the titled
                    ' completion message.
                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 0
                Else
                    ' A Nothing result reuses the failure text. sErr is normally still empty here
                    ' because the licence checks passed.
                    sMsg = ResourceLoader.LoadText(47332) & sErr
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusals end here, with the failure text followed by the reason
                ' collected in sErr.
                sMsg = ResourceLoader.LoadText(47332) & sErr
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                sMsg = ResourceLoader.LoadText(47241)
                Win32Helper.ShowMessage(sMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Any exception, including one from the worker, is shown with its message and returns
            ' 1000098. Callers can tell this code apart from the checked failures, which return 1.
            sMsg = ResourceLoader.LoadText(13527) & ex.Message & Win32Helper.GetErrorDetails()
            Win32Helper.ShowMessage(sMsg, sMsgTitle, False)
            Return 1000098
        Finally
            ' This runs after every Return above as well as after exceptions. An input that failed
            ' to open is skipped because oFC is still Nothing.
            If oFC IsNot Nothing Then oFC.DataSource.Dispose()
            swProc.Stop()
            ' A collection is forced at the end of each run, after the data source has been
            ' disposed.
            GC.Collect()
            ' The elapsed time goes to the debug output only and never to the user.
            Debug.Print(ResourceLoader.LoadText(51282) & swProc.ElapsedMilliseconds)
        End Try
    End Function
    ''' <summary>
    ''' Creates contour features from a loaded surface, using dBaseValue and dInterval. There is no
    ''' input feature layer, so there is no feature-count check and nothing to dispose in Finally.
    ''' The licence refusal text is 47138 instead of the 47749 used by the other functions.
    ''' </summary>
    Public Function InterplolateContoursTin(ByVal sInTINName As String, ByVal sOutFeatureName As String, ByVal dBaseValue As Double, ByVal dInterval As Double, Optional ByVal bZ As Boolean = False, Optional ByVal iSmooth As Integer = 0) As Integer
        Dim sRunName As String = ResourceLoader.LoadText(51323)
        Dim sMsgTitle As String = ResourceLoader.LoadText(51370)
        Dim sMsg As String = String.Empty

        Dim swProc As New Stopwatch
        Try
            swProc.Reset()
            swProc.Start()

            Dim oTIN As New GridSettings
            ' The surface is the only input, so a failed load is the first possible refusal.
            If oTIN.Load(sInTINName) = False Then
                sMsg = ResourceLoader.LoadText(45638) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim oSR As OSGeo.OSR.SpatialReference = oTIN.SpatialReference
            ' As in the other functions, a surface without a spatial reference skips the
            ' geographic test.
            If oSR IsNot Nothing Then
                Dim iIsGeographic As Integer = oSR.IsGeographic()
                If iIsGeographic <> 0 Then
                    sMsg = ResourceLoader.LoadText(50013) & Win32Helper.GetErrorDetails()
                    Win32Helper.ShowMessage(sMsg, sRunName, False)
                    Return 1
                End If
            End If

            ' The existing-output check uses the same resource text as the feature-layer outputs,
            ' because this function also writes a feature layer.
            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.LoadText(2077)) Then
                sMsg = ResourceLoader.LoadText(47091) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim bSizeOK As Boolean
            Dim bKeyValid As Boolean
            Dim sErr As String = String.Empty
            LicenseManager.Initialize()
            ' The licence gate matches FeaturesTo3DTin except for the refusal text in sErr.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bKeyValid = LicenseManager.Validate(ResourceLoader.LoadText(11074))
                sErr = ResourceLoader.LoadText(47138)
                bSizeOK = False
            Else
                If LicenseSupport.IsFullVersion(LicenseSupport.GetLicenseKey()) = False Then
                    If _allowOverwrite = True Then
                        ' The sample limit is checked against the loaded surface, so a limited key
                        ' fails on a surface with more than _limitCount samples.
                        If oTIN.Samples.Count > AppConstants._limitCount Then
                            sErr = ResourceLoader.LoadText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.LoadText(47506)
                        Else
                            bSizeOK = True
                        End If
                    Else
                        sErr = ResourceLoader.LoadText(47179)
                    End If
                Else
                    bSizeOK = True
                End If
            End If

            If bSizeOK = True Then
                sMsg = ResourceLoader.LoadText(47202)
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                ' dBaseValue, dInterval, bZ and iSmooth go to CreateContours unchecked. A zero or
                ' negative interval reaches the worker as given.
                Dim oOutLayer As OgrLayerInfo = TinOperations.CreateContours(oTIN, sOutFeatureName, dBaseValue, dInterval, bZ, iSmooth)

                If Not oOutLayer Is Nothing Then
                    'Cleanup
                    oOutLayer.Layer.Dispose()
                    ' The layer is disposed before its data source, as in the other feature
                    ' outputs.
                    oOutLayer.DataSource.Dispose()
                    '*** Audit Trail Logging
                    Win32Helper.WriteAuditLog(sRunName, sInTINName, sOutFeatureName, ResourceLoader.LoadText(47213), dBaseValue.ToString() & ResourceLoader.LoadText(10584) & dInterval.ToString() & ResourceLoader.LoadText(10584) & bZ.ToString() & ResourceLoader.LoadText(10584) & iSmooth.ToString(), "")
                    '*** Audit Trail Logging
                    sMsg = ResourceLoader.LoadText(47222)
                    ' The audit parameters are the four settings joined with the separator text
                    ' 10584. For base 0, interval 10, bZ False and smoothing 2, that is 0, 10,
                    ' False and 2 with the separator between each.
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)
                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 0
                Else
                    sMsg = ResourceLoader.LoadText(47332) & sErr
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 1
                End If
            Else
                ' The licence refusal path leaves oOutLayer unassigned and shows only the
                ' collected reason.
                sMsg = ResourceLoader.LoadText(47332) & sErr
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                sMsg = ResourceLoader.LoadText(47241)
                Win32Helper.ShowMessage(sMsg, "", False)
                Return 1

            End If
        Catch ex As Exception
            sMsg = ResourceLoader.LoadText(13527) & ex.Message & Win32Helper.GetErrorDetails()
            Win32Helper.ShowMessage(sMsg, sMsgTitle, False)
            ' There is no input layer to release here, so Finally only stops the timer and
            ' collects.
            Return 1000098
        Finally
            swProc.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.LoadText(51431) & swProc.ElapsedMilliseconds)
        End Try
    End Function
    ''' <summary>
    ''' Writes an output feature layer from input polygons and a loaded surface. It follows the same
    ''' check order and licence gate as FeaturesTo3DTin. The worker takes no options, so the audit
    ''' entry has an empty parameter text.
    ''' </summary>
    Public Function Polygon3DCharacteristics(ByVal sInFeatureName As String, ByVal sOutFeatureName As String, ByVal sInTINName As String) As Integer
        Dim sRunName As String = ResourceLoader.LoadText(51488)
        Dim sMsgTitle As String = ResourceLoader.LoadText(51537)
        Dim sMsg As String = String.Empty

        Dim swProc As New Stopwatch
        Dim oFC As OgrLayerInfo = Nothing
        Try
            swProc.Reset()
            swProc.Start()

            ' No attribute field is requested, as with FeaturesTo3DTin.
            oFC = OgrLayerInfo.Open(sInFeatureName, String.Empty, False)
            If oFC Is Nothing Then
                sMsg = ResourceLoader.LoadText(46949) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' The feature count is checked before the surface is loaded, so an empty input never
            ' triggers the surface read.
            Dim lCount As Long = oFC.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                sMsg = ResourceLoader.LoadText(47018) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim oTIN As New GridSettings
            If oTIN.Load(sInTINName) = False Then
                sMsg = ResourceLoader.LoadText(45638) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' The geographic refusal uses the same text as the other surface-based functions.
            Dim oSR As OSGeo.OSR.SpatialReference = oTIN.SpatialReference
            If oSR IsNot Nothing Then
                Dim iIsGeographic As Integer = oSR.IsGeographic()
                If iIsGeographic <> 0 Then
                    sMsg = ResourceLoader.LoadText(50013) & Win32Helper.GetErrorDetails()
                    Win32Helper.ShowMessage(sMsg, sRunName, False)
                    Return 1
                End If
            End If

            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.LoadText(2077)) Then
                sMsg = ResourceLoader.LoadText(47091) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim bSizeOK As Boolean
            Dim bKeyValid As Boolean
            Dim sErr As String = String.Empty
            LicenseManager.Initialize()
            ' Same licence arithmetic and refusal text as FeaturesTo3DTin.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bKeyValid = LicenseManager.Validate(ResourceLoader.LoadText(11074))
                sErr = ResourceLoader.LoadText(47749)
                bSizeOK = False
            Else
                If LicenseSupport.IsFullVersion(LicenseSupport.GetLicenseKey()) = False Then
                    If _allowOverwrite = True Then
                        ' The sample limit applies to the surface, not to the polygon count.
                        If oTIN.Samples.Count > AppConstants._limitCount Then
                            sErr = ResourceLoader.LoadText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.LoadText(47506)
                        Else
                            bSizeOK = True
                        End If
                    Else

                        sErr = ResourceLoader.LoadText(47179)
                    End If
                Else
                    bSizeOK = True
                End If
            End If

            If bSizeOK = True Then
                sMsg = ResourceLoader.LoadText(47202)
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                ' The open input layer and the loaded surface are the only inputs to the worker.
                Dim oOutLayer As OgrLayerInfo = TinOperations.PolygonCharacteristics(oFC, sOutFeatureName, oTIN)

                If Not oOutLayer Is Nothing Then
                    'Cleanup
                    oOutLayer.Layer.Dispose()
                    ' The output's data source is released before the audit entry is written.
                    oOutLayer.DataSource.Dispose()
                    '*** Audit Trail Logging
                    Win32Helper.WriteAuditLog(sRunName, sInFeatureName, sOutFeatureName, ResourceLoader.LoadText(47213), "", sInTINName)
                    '*** Audit Trail Logging

                    sMsg = ResourceLoader.LoadText(47222)
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)
                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 0
                Else
                    sMsg = ResourceLoader.LoadText(47332) & sErr
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 1
                End If
            Else
                sMsg = ResourceLoader.LoadText(47332) & sErr
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                sMsg = ResourceLoader.LoadText(47241)
                Win32Helper.ShowMessage(sMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            sMsg = ResourceLoader.LoadText(13527) & ex.Message & Win32Helper.GetErrorDetails()
            Win32Helper.ShowMessage(sMsg, sMsgTitle, False)
            Return 1000098
        Finally
            ' Releases the input polygons on every path once they were opened.
            If oFC IsNot Nothing Then oFC.DataSource.Dispose()
            swProc.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.LoadText(51590) & swProc.ElapsedMilliseconds)
        End Try
    End Function
    ''' <summary>
    ''' Rasterizes an input feature layer at dCellSize into a new raster. The output extent comes
    ''' from the input, or from sReferenceDataset when one is named. This is the one function here
    ''' with a reference-extent step, and that step comes after the licence gate, so its errors can
    ''' return 1 even for a run the gate has already refused.
    ''' </summary>
    Public Function FeaturesToRaster(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sValueField As String, Optional ByVal sPriorityField As String = "", Optional ByVal bThick As Boolean = False, Optional sReferenceDataset As String = "") As Integer
        Dim sRunName As String = ResourceLoader.LoadText(51649)
        Dim sMsgTitle As String = ResourceLoader.LoadText(51682)
        Dim sMsg As String = String.Empty

        Dim swProc As New Stopwatch
        Dim oFC As OgrLayerInfo = Nothing
        Try
            swProc.Reset()
            swProc.Start()

            ' sValueField is handed to Open here. It is not passed to RasterizeFeatures, so this
            ' call is the only place the field reaches the work.
            oFC = OgrLayerInfo.Open(sInFeatureName, sValueField, False)
            If oFC Is Nothing Then
                sMsg = ResourceLoader.LoadText(46949) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' Empty inputs are refused before any output or licence check.
            Dim lCount As Long = oFC.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                sMsg = ResourceLoader.LoadText(47018) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' Raster outputs are tested with RasterFile.Exists rather than the feature-layer test.
            If RasterFile.Exists(sOutRasterName) Then
                sMsg = ResourceLoader.LoadText(47091) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim bSizeOK As Boolean
            Dim bKeyValid As Boolean
            Dim sErr As String = String.Empty
            LicenseManager.Initialize()
            ' Same licence arithmetic and refusal text as the feature functions.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bKeyValid = LicenseManager.Validate(ResourceLoader.LoadText(11074))
                sErr = ResourceLoader.LoadText(47749)
                bSizeOK = False
            Else
                ' For a non-full key with _allowOverwrite True, there is no size limit. Instead
                ' the static _isLimited flag is set and the run continues. This code only ever
                ' sets the flag to True, so it stays True for later calls in the same process.
                If LicenseSupport.IsFullVersion(LicenseSupport.GetLicenseKey()) = False Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bSizeOK = True
                    Else
                        ' A non-full key without _allowOverwrite is refused, as in the feature
                        ' functions.
                        sErr = ResourceLoader.LoadText(47179)
                    End If
                Else
                    bSizeOK = True
                End If
            End If

            ' oOutExtent becomes the extent of the output raster. It is the input extent when no
            ' reference dataset is named, otherwise the reference bounds in the input's
            ' coordinates. oInExtent, the input extent, serves only the overlap test.
            Dim oOutExtent As BoundingBox = Nothing
            ' The input extent is read even when no reference is named, but it is only used in the
            ' overlap test.
            Dim oInExtent As BoundingBox = oFC.GetExtent()
            If sReferenceDataset = String.Empty Then
                oOutExtent = oFC.GetExtent()
            Else
                ' When the reference dataset cannot be opened, the run stops with text 51719.
                Dim oRefLayer As LayerInfo = LayerInfo.Open(sReferenceDataset)
                If oRefLayer IsNot Nothing Then
                    Dim oSR As SpatialReference = oRefLayer.SpatialReference
                    Dim oCT As CoordinateTransformation = Nothing
                    ' IsSameReference fills oCT when the two references differ and a
                    ' transformation can be built. Different references with no oCT cannot be
                    ' reconciled, so the run stops.
                    Dim bSame As Boolean = CoordinateMatcher.IsSameReference(oSR, oFC.SpatialReference, oCT)
                    If bSame = False Then
                        If oCT Is Nothing Then
                            'Error message
                            sMsg = ResourceLoader.LoadText(20380) & Win32Helper.GetErrorDetails()
                            Win32Helper.ShowMessage(sMsg, sRunName, False)
                            Return 1
                        Else
                            'Project
                            oOutExtent = oRefLayer.Bounds.Transform(oCT)
                        End If
                    Else
                        ' Matching references let the reference bounds be used directly, with no
                        ' transformation.
                        oOutExtent = oRefLayer.Bounds
                    End If
                Else
                    'Error message
                    sMsg = ResourceLoader.LoadText(51719) & Win32Helper.GetErrorDetails()
                    Win32Helper.ShowMessage(sMsg, sRunName, False)
                    Return 1
                End If
                ' An output extent that does not overlap the input is refused. For example, an
                ' input spanning x 0 to 100 and a reference spanning x 200 to 300 intersect to
                ' Nothing, so the run returns 1.
                Dim oOverlap As BoundingBox = oInExtent.Intersect(oOutExtent)
                If oOverlap Is Nothing Then
                    sMsg = ResourceLoader.LoadText(51804) & Win32Helper.GetErrorDetails()
                    Win32Helper.ShowMessage(sMsg, sRunName, False)
                    Return 1
                End If
            End If

            If bSizeOK = True Then
                ' Only runs that passed the licence gate reach the write check. sErr is handed to
                ' CanWrite, and the refusal message below appends whatever sErr holds afterwards.
                If OutputValidator.CanWrite(sOutRasterName, sErr) Then
                    bSizeOK = True
                Else
                    bSizeOK = False
                End If
            End If

            If bSizeOK = True Then
                sMsg = ResourceLoader.LoadText(47202)
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                ' oOutExtent holds either the input extent or the possibly transformed reference
                ' bounds. sPriorityField and bThick are passed through unchanged.
                Dim oOutRaster As RasterFile = DensityRasterBuilder.RasterizeFeatures(oFC, sOutRasterName, dCellSize, oOutExtent, sPriorityField, bThick)

                If Not oOutRaster Is Nothing Then
                    'Cleanup
                    oOutRaster.Close()
                    '*** Audit Trail Logging
                    Win32Helper.WriteAuditLog(sRunName, sInFeatureName, sOutRasterName, ResourceLoader.LoadText(47213), dCellSize.ToString() & ResourceLoader.LoadText(10584) & sValueField & ResourceLoader.LoadText(10584) & sPriorityField & ResourceLoader.LoadText(10584) & bThick.ToString(), sReferenceDataset)
                    '*** Audit Trail Logging

                    sMsg = ResourceLoader.LoadText(47222)
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)
                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    ' Unlike ContoursToRaster and IDW, this success path closes the raster without
                    ' reading _isLimited.
                    Return 0
                Else
                    sMsg = ResourceLoader.LoadText(47332) & sErr
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence and write-check refusals both end here with sErr.
                sMsg = ResourceLoader.LoadText(47332) & sErr
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                sMsg = ResourceLoader.LoadText(47241)
                Win32Helper.ShowMessage(sMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            sMsg = ResourceLoader.LoadText(13527) & ex.Message & Win32Helper.GetErrorDetails()
            Win32Helper.ShowMessage(sMsg, sMsgTitle, False)
            Return 1000098
        Finally
            ' Input disposal runs on every exit, including the reference-dataset errors above.
            If oFC IsNot Nothing Then oFC.DataSource.Dispose()
            swProc.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.LoadText(51946) & swProc.ElapsedMilliseconds)
        End Try
    End Function
    ''' <summary>
    ''' Rasterizes contour features at dCellSize, with the value field chosen when the input is
    ''' opened. It uses the same licence handling as FeaturesToRaster but has no reference extent.
    ''' It also adds a step that runs only under _isLimited.
    ''' </summary>
    Public Function ContoursToRaster(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sValueField As String) As Integer
        Dim sRunName As String = ResourceLoader.LoadText(51989)
        Dim sMsgTitle As String = ResourceLoader.LoadText(52022)
        Dim sMsg As String = String.Empty

        Dim swProc As New Stopwatch
        Dim oFC As OgrLayerInfo = Nothing
        Try
            swProc.Reset()
            swProc.Start()

            ' As in FeaturesToRaster, sValueField reaches the work only through Open.
            oFC = OgrLayerInfo.Open(sInFeatureName, sValueField, False)
            If oFC Is Nothing Then
                sMsg = ResourceLoader.LoadText(46949) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim lCount As Long = oFC.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                sMsg = ResourceLoader.LoadText(47018) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' The output raster must not exist yet.
            If RasterFile.Exists(sOutRasterName) Then
                sMsg = ResourceLoader.LoadText(47091) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim bSizeOK As Boolean
            Dim bKeyValid As Boolean
            Dim sErr As String = String.Empty
            LicenseManager.Initialize()
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bKeyValid = LicenseManager.Validate(ResourceLoader.LoadText(11074))
                sErr = ResourceLoader.LoadText(47749)
                bSizeOK = False
            Else
                If LicenseSupport.IsFullVersion(LicenseSupport.GetLicenseKey()) = False Then
                    ' Sets the shared _isLimited flag, which the success path reads after the
                    ' raster is built.
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bSizeOK = True
                    Else
                        sErr = ResourceLoader.LoadText(47179)
                    End If
                Else
                    bSizeOK = True
                End If
            End If

            If bSizeOK = True Then
                ' The write check runs only after the licence gate passed, and it can still turn
                ' the run into a refusal.
                If OutputValidator.CanWrite(sOutRasterName, sErr) Then
                    bSizeOK = True
                Else
                    bSizeOK = False
                End If
            End If

            If bSizeOK = True Then
                sMsg = ResourceLoader.LoadText(47202)
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                ' The worker gets the opened layer, the output name and the cell size. No extent
                ' is passed.
                Dim oOutRaster As RasterFile = DensityRasterBuilder.RasterizeContours(oFC, sOutRasterName, dCellSize)

                If Not oOutRaster Is Nothing Then
                    'Cleanup
                    If AppConstants._isLimited = True Then
                        ' Materialize runs only when _isLimited is True. The flag is static, so a
                        ' True value left by an earlier call in the process also triggers this
                        ' step.
                        Materializer.Materialize(oOutRaster)
                    End If
                    ' The raster is closed after any materialization, so that step works on the
                    ' still-open raster.
                    oOutRaster.Close()
                    '*** Audit Trail Logging
                    Win32Helper.WriteAuditLog(sRunName, sInFeatureName, sOutRasterName, ResourceLoader.LoadText(47213), dCellSize.ToString() & ResourceLoader.LoadText(10584) & sValueField, "")
                    '*** Audit Trail Logging
                    sMsg = ResourceLoader.LoadText(47222)
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)
                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 0
                Else
                    sMsg = ResourceLoader.LoadText(47332) & sErr
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 1
                End If
            Else
                ' Refusals report the licence or write-check reason from sErr.
                sMsg = ResourceLoader.LoadText(47332) & sErr
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                sMsg = ResourceLoader.LoadText(47241)
                Win32Helper.ShowMessage(sMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            sMsg = ResourceLoader.LoadText(13527) & ex.Message & Win32Helper.GetErrorDetails()
            Win32Helper.ShowMessage(sMsg, sMsgTitle, False)
            Return 1000098
        Finally
            ' The input is disposed on every exit after a successful open.
            If oFC IsNot Nothing Then oFC.DataSource.Dispose()
            swProc.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.LoadText(52059) & swProc.ElapsedMilliseconds)
        End Try
    End Function
    ''' <summary>
    ''' Interpolates the points of the input layer into a raster at dCellSize, using dPower,
    ''' iNumPoints and dCutoff, with the value field chosen at open time. The run name and the
    ''' message title come from the same resource text.
    ''' </summary>
    Public Function IDW(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sValueField As String, ByVal dPower As Double, ByVal iNumPoints As Integer, Optional ByVal dCutoff As Double = 0) As Integer
        Dim sRunName As String = ResourceLoader.LoadText(52102)
        Dim sMsgTitle As String = ResourceLoader.LoadText(52102)
        Dim sMsg As String = String.Empty

        Dim swProc As New Stopwatch
        Dim oFC As OgrLayerInfo = Nothing
        Try
            swProc.Reset()
            swProc.Start()

            ' The value field is given to Open, the only way sValueField reaches the
            ' interpolation.
            oFC = OgrLayerInfo.Open(sInFeatureName, sValueField, False)
            If oFC Is Nothing Then
                sMsg = ResourceLoader.LoadText(46949) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            ' Zero features are refused before the licence and output checks.
            Dim lCount As Long = oFC.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                sMsg = ResourceLoader.LoadText(47018) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            If RasterFile.Exists(sOutRasterName) Then
                sMsg = ResourceLoader.LoadText(47091) & Win32Helper.GetErrorDetails()
                Win32Helper.ShowMessage(sMsg, sRunName, False)
                Return 1
            End If

            Dim bSizeOK As Boolean
            Dim bKeyValid As Boolean
            Dim sErr As String = String.Empty
            LicenseManager.Initialize()
            ' Same licence arithmetic and refusal text as the other raster functions.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bKeyValid = LicenseManager.Validate(ResourceLoader.LoadText(11074))
                sErr = ResourceLoader.LoadText(47749)
                bSizeOK = False
            Else
                If LicenseSupport.IsFullVersion(LicenseSupport.GetLicenseKey()) = False Then
                    ' As in the other raster functions, a non-full key with overwrite allowed sets
                    ' _isLimited instead of checking a size.
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bSizeOK = True
                    Else
                        sErr = ResourceLoader.LoadText(47179)
                    End If
                Else
                    bSizeOK = True
                End If
            End If

            If bSizeOK = True Then
                ' Only a run that passed the licence gate reaches the write check.
                If OutputValidator.CanWrite(sOutRasterName, sErr) Then
                    bSizeOK = True
                Else
                    bSizeOK = False
                End If
            End If

            If bSizeOK = True Then
                sMsg = ResourceLoader.LoadText(47202)
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                ' dPower, iNumPoints and dCutoff go to the worker unchecked. dCutoff defaults to 0
                ' when the caller omits it.
                Dim oOutRaster As RasterFile = DensityRasterBuilder.InterpolateIdw(oFC, sOutRasterName, dCellSize, dPower, iNumPoints, dCutoff)

                If Not oOutRaster Is Nothing Then
                    'Cleanup
                    If AppConstants._isLimited = True Then
                        ' Materialization runs before Close and depends on the static flag,
                        ' exactly as in ContoursToRaster.
                        Materializer.Materialize(oOutRaster)
                    End If
                    oOutRaster.Close()
                    '*** Audit Trail Logging
                    Win32Helper.WriteAuditLog(sRunName, sInFeatureName, sOutRasterName, ResourceLoader.LoadText(47213), dCellSize.ToString() & ResourceLoader.LoadText(10584) & sValueField & ResourceLoader.LoadText(10584) & dPower.ToString() & ResourceLoader.LoadText(10584) & iNumPoints.ToString() & ResourceLoader.LoadText(10584) & dCutoff.ToString(), "")
                    '*** Audit Trail Logging
                    sMsg = ResourceLoader.LoadText(47222)
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)
                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    ' The audit parameters join cell size, field, power, point count and cutoff
                    ' with the separator text 10584.
                    Return 0
                Else
                    sMsg = ResourceLoader.LoadText(47332) & sErr
                    Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                    sMsg = ResourceLoader.LoadText(47241)
                    Win32Helper.ShowMessage(sMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence and write-check refusals share this message and return 1.
                sMsg = ResourceLoader.LoadText(47332) & sErr
                Win32Helper.ShowMessage(sMsg, sMsgTitle, True)

                sMsg = ResourceLoader.LoadText(47241)
                Win32Helper.ShowMessage(sMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            sMsg = ResourceLoader.LoadText(13527) & ex.Message & Win32Helper.GetErrorDetails()
            Win32Helper.ShowMessage(sMsg, sMsgTitle, False)
            ' An exception returns 1000098, after Finally has released the input and printed the
            ' time.
            Return 1000098
        Finally
            If oFC IsNot Nothing Then oFC.DataSource.Dispose()
            swProc.Stop()
            GC.Collect()
            ' The elapsed time is printed after the input data source has been disposed and a
            ' collection has been forced.
            Debug.Print(ResourceLoader.LoadText(52109) & swProc.ElapsedMilliseconds)
        End Try
    End Function
End Class
End Namespace
