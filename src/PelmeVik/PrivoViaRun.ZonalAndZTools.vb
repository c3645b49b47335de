' Wraps zonal raster and Z-value operations on vector layers as command entry points. Each one
' returns an integer status: 0 on success, 1 when validation, licensing or writing fails, and
' 1000098 when an exception is caught. Every method follows the same order: open the input with
' OgrLayerInfo.Open, reject empty inputs and existing output names, call
' LicenseManager.SetLicFlags and test the licence, then hand the open layer to RasterOperations or
' DensityRasterBuilder, which create the output layer. The returned layer is disposed here, a
' successful run is logged with WriteToPrivoViaLogFile, and progress is reported through
' Win32Helper.DispMsg. The _allowOverwrite field and the LookupTables._secondaryIndexes entries
' are state shared with the rest of the partial class.
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    '==================================================================================
    Public Function ZonalStatistics(ByVal sLayerIn As String,
                                    ByVal sLayerOut As String,
                                    ByVal sRasterIn As String,
                                    Optional ByVal sPrefix As String = "") As Integer
        ' Hands the input layer and raster to RasterOperations.ZonalStatistics, which writes the
        ' new layer sLayerOut; sPrefix defaults to an empty string and is passed through
        ' unchanged. sFuncName labels the validation messages, while sFuncArgs (the three paths
        ' joined by '|') labels progress and exception messages.
        Dim sFuncName As String = "ZonalStatistics"
        Dim sFuncArgs As String = sLayerIn & "|" & sLayerOut & "|" & sRasterIn

        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        ' The Stopwatch covers validation, licensing and the write; its reading is printed only
        ' from the Finally block.
        Dim sw As New Stopwatch

        Dim layerInInfo As OgrLayerInfo = Nothing
        Dim importRaster As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            ' A Nothing result is the only missing-input signal checked here; returning 1 at this
            ' point leaves layerInInfo as Nothing, so Finally has nothing to release.
            layerInInfo = OgrLayerInfo.Open(sLayerIn, String.Empty, False)
            If layerInInfo Is Nothing Then
                Win32Helper.DispMsg("Input layer could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If
            ' GetFeatureCount(1) asks OGR for an exact count even if that means scanning the
            ' layer; a layer with zero features stops the run before the raster is opened.
            Dim iFeatureCount As Long = layerInInfo.Layer.GetFeatureCount(1)
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' The raster is opened before the output-name and licence checks, so every later early
            ' return relies on Finally to close it.
            importRaster = New RasterFile(sRasterIn)
            If importRaster Is Nothing Then
                Win32Helper.DispMsg("Raster data could not be read. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' Refusing an existing output name means no layer is ever overwritten; this check runs
            ' before licensing, so a name clash is reported even without a licence.
            If OgrLayerInfo.LayerExists(sLayerOut) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Tool:
            LicenseManager.SetLicFlags()
            ' SetLicFlags must run just before this test because it fills the
            ' LookupTables._secondaryIndexes entries read here. Entry 5 counts twice and entries 2
            ' and 9 once, so changing entry 5 by one moves the total by two. Any total other than
            ' 10 calls PriorLicenseCheck with the product name and refuses the run, with sErrInfo
            ' naming the required mode.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                If _allowOverwrite = True Then
                    ' The limit counts raster cells, not features: a 400 x 300 raster gives 120000
                    ' cells. The run is refused only when that count is strictly greater than
                    ' AppConstants._maxFeatures.
                    Dim iCellCount As Integer = importRaster.Width * importRaster.Height
                    If iCellCount > AppConstants._maxFeatures Then
                        sErrInfo = "This input is limited to " & AppConstants._maxFeatures.ToString & " cells.  For larger datasets, please obtain SurfaceAnalysis In *Advanced* Mode."
                        bSafeToRun = False
                    Else
                        bSafeToRun = True
                    End If
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            ' Every path that leaves bSafeToRun False also sets sErrInfo, so the refusal message
            ' in the Else below always carries a reason.
            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' A Nothing return is the only failure signal this wrapper receives from the zonal
                ' step.
                Dim layerOut As OgrLayerInfo = RasterOperations.ZonalStatistics(layerInInfo, sLayerOut, importRaster, sPrefix)

                ' The raster is closed as soon as the zonal step returns, before its result is
                ' tested, so it is released on both the success and failure branches.
                importRaster.Close()

                If layerOut Is Nothing Then
                    ' sErrInfo is still empty on this path, because only the refused licence
                    ' branches set it, so the message shows just the header. The empty DispMsg
                    ' call that follows ends every completed or failed write.
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1
                Else
                    ' The layer is released before the data source that owns it; the caller
                    ' receives only the status code, so nothing else keeps the new layer open.
                    layerOut.Layer.Dispose()
                    layerOut.DataSource.Dispose()
                    ' Logged only after a successful write: function name, both layer names, an
                    ' omitted optional argument, the prefix and the raster path.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sLayerIn, sLayerOut, , sPrefix, sRasterIn)
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            ' Any exception, including one thrown by the licence helpers or the zonal step,
            ' returns 1000098 rather than 1, so callers can tell an exception from a refused or
            ' failed run.
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncArgs, False)
            Return 1000098

        Finally
            ' Finally runs after every Return above, including the early validation exits, and the
            ' IsNot Nothing guards skip any handle that was never opened.
            If layerInInfo IsNot Nothing Then layerInInfo.DataSource.Dispose()
            If importRaster IsNot Nothing Then importRaster.Close()
            sw.Stop()
            ' GC.Collect runs after the native handles are disposed, and the elapsed time goes
            ' only to debug output.
            GC.Collect()
            Debug.Print("ZonalStatistics: " & sw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same validation and licensing sequence as ZonalStatistics, including the
    ''' raster-cell limit. The open layer and raster go to RasterOperations.ZonalMinMaxPoints
    ''' together with sOption, which is passed through unchanged and logged in the slot
    ''' ZonalStatistics uses for its prefix.
    ''' </summary>
    Public Function ZonalMinMaxPoints(ByVal sLayerIn As String,
                                    ByVal sLayerOut As String,
                                    ByVal sRasterIn As String,
                                    Optional ByVal sOption As String = "") As Integer
        Dim sFuncName As String = "ZonalMinMaxPoints"
        Dim sFuncArgs As String = sLayerIn & "|" & sLayerOut & "|" & sRasterIn
        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        Dim sw As New Stopwatch

        Dim layerInInfo As OgrLayerInfo = Nothing
        Dim importRaster As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            layerInInfo = OgrLayerInfo.Open(sLayerIn, String.Empty, False)
            If layerInInfo Is Nothing Then
                Win32Helper.DispMsg("Input layer could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If
            Dim iFeatureCount As Long = layerInInfo.Layer.GetFeatureCount(1)
            ' An exact count of zero returns 1 before any raster is opened.
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            importRaster = New RasterFile(sRasterIn)
            If importRaster Is Nothing Then
                Win32Helper.DispMsg("Raster data could not be read. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' Rejecting an existing name prevents overwriting and happens before licensing.
            If OgrLayerInfo.LayerExists(sLayerOut) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Tool:
            LicenseManager.SetLicFlags()
            ' SetLicFlags, called just above, refreshes the entries before every check, so a
            ' change in licence state between two calls is seen by the second call.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                If _allowOverwrite = True Then
                    ' The cell count is the raster's Width times Height; for example, 1000 x 1000
                    ' gives 1000000, which is compared with AppConstants._maxFeatures.
                    Dim iCellCount As Integer = importRaster.Width * importRaster.Height
                    If iCellCount > AppConstants._maxFeatures Then
                        sErrInfo = "This input is limited to " & AppConstants._maxFeatures.ToString & " cells.  For larger datasets, please obtain SurfaceAnalysis In *Advanced* Mode."
                        bSafeToRun = False
                    Else
                        bSafeToRun = True
                    End If
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' The new layer comes back open, or as Nothing when nothing was written.
                Dim layerOut As OgrLayerInfo = RasterOperations.ZonalMinMaxPoints(layerInInfo, sLayerOut, importRaster, sOption)

                ' The raster is released here whether or not the output was created.
                importRaster.Close()

                If layerOut Is Nothing Then
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1

                Else
                    layerOut.Layer.Dispose()
                    layerOut.DataSource.Dispose()
                    ' sOption fills the log slot that ZonalStatistics uses for sPrefix, and the
                    ' raster path is logged last.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sLayerIn, sLayerOut, , sOption, sRasterIn)
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Debug.Print("ZonalMinMaxPoints: " & sw.ElapsedMilliseconds)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncArgs, False)
            ' Exceptions return 1000098, the same code every method in this class uses.
            Return 1000098

        Finally
            ' Both the input data source and the raster are released on every exit that happens
            ' after they were opened.
            If layerInInfo IsNot Nothing Then layerInInfo.DataSource.Dispose()
            If importRaster IsNot Nothing Then importRaster.Close()
            sw.Stop()
            GC.Collect()
            Debug.Print("ZonalMinMaxPoints: " & sw.ElapsedMilliseconds)
        End Try

    End Function

    'Encompassing routine because you can add or subtract using same function just by handling
    '  offset value (positive or negative)
    Public Function OffsetFeatureZs(ByVal sInFeatureName As String,
                                    ByVal sOutFeatureName As String,
                                    ByVal offsetValue As Double) As Integer
        ' Moves Z values by offsetValue through DensityRasterBuilder.OffsetFeatureZs. sFuncArgs
        ' appends the Double with &, which converts it using the current culture, so 2.5 may
        ' appear as "2.5" or "2,5".
        Dim sFuncName As String = "OffsetFeatureZs"
        Dim sFuncArgs As String = sInFeatureName & "|" & sOutFeatureName & "|" & offsetValue

        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        Dim sw As New Stopwatch

        Dim layerInfo As OgrLayerInfo = Nothing
        Try
            sw.Reset()
            sw.Start()

            ' No raster is involved, so layerInfo is the only handle Finally needs to release.
            layerInfo = OgrLayerInfo.Open(sInFeatureName, "", False)
            If layerInfo Is Nothing Then
                Win32Helper.DispMsg("Input dataset could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If
            ' OutputValidator.HasZValues is checked before the feature count, so a 2D layer is
            ' rejected even when it has features.
            Dim bHasZ As Boolean = OutputValidator.HasZValues(layerInfo)
            If Not (bHasZ) Then
                Win32Helper.DispMsg("Input layer must have a Z value. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If
            ' GetFeatureCount(1) requests an exact count; zero features return 1.
            Dim iFeatureCount As Long = layerInfo.Layer.GetFeatureCount(1)
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If
            ' An existing output name returns 1 before licensing is evaluated.
            If OgrLayerInfo.LayerExists(sOutFeatureName) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Method:
            LicenseManager.SetLicFlags()
            ' Uses the same weighted sum of lookup entries as the zonal methods; any total other
            ' than 10 refuses the run.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                ' Unlike the zonal methods, there is no size limit here: when the licence file
                ' fails, _allowOverwrite alone decides, so a layer of any feature count may run.
                If _allowOverwrite = True Then
                    bSafeToRun = True
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' The builder receives the already-open input layer and returns the new layer, or
                ' Nothing on failure.
                Dim layerWriteOut As OgrLayerInfo = DensityRasterBuilder.OffsetFeatureZs(layerInfo, sOutFeatureName, offsetValue)

                If layerWriteOut Is Nothing Then
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1

                Else
                    layerWriteOut.Layer.Dispose()
                    layerWriteOut.DataSource.Dispose()
                    ' The offset is logged with ToString(), and the last argument is empty because
                    ' no raster is used.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sInFeatureName, sOutFeatureName, , offsetValue.ToString(), "")
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncArgs, False)
            ' Any exception returns 1000098 and shows the message labelled with sFuncArgs.
            Return 1000098

        Finally
            ' Only the data source is disposed; the layer object obtained from it is not disposed
            ' separately here.
            If layerInfo IsNot Nothing Then layerInfo.DataSource.Dispose()
            sw.Stop()
            GC.Collect()
            Debug.Print("OffsetFeatureZs: " & sw.ElapsedMilliseconds)
        End Try

    End Function

    '==================================================================================
    'Encompassing routine because you can scale or flip using same function just by handling
    '  multiplication value (positive or negative)
    Public Function MultiplyFeatureZs(ByVal sInFeatureName As String,
                                      ByVal sOutFeatureName As String,
                                      ByVal multiplyValue As Double) As Integer
        ' Scales Z values through DensityRasterBuilder.MultiplyFeatureZs, applying the same checks
        ' in the same order as OffsetFeatureZs: Z values required, at least one feature, no
        ' existing output, then the licence test with no size limit.
        Dim sFuncName As String = "MultiplyFeatureZs"
        Dim sFuncArgs As String = sInFeatureName & "|" & sOutFeatureName & "|" & multiplyValue

        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        Dim sw As New Stopwatch

        Dim layerInfo As OgrLayerInfo = Nothing
        Try
            sw.Reset()
            sw.Start()

            ' Nothing from Open returns 1 with layerInfo still Nothing.
            layerInfo = OgrLayerInfo.Open(sInFeatureName, String.Empty, False)
            If layerInfo Is Nothing Then
                Win32Helper.DispMsg("Input dataset could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' A layer without Z values is refused before its features are counted, so the multiply
            ' step only ever receives Z-enabled input.
            Dim bHasZ As Boolean = OutputValidator.HasZValues(layerInfo)
            If Not (bHasZ) Then
                Win32Helper.DispMsg("Input layer must have a Z value. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            Dim iFeatureCount As Long = layerInfo.Layer.GetFeatureCount(1)
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' A name clash returns 1 before licensing.
            If OgrLayerInfo.LayerExists(sOutFeatureName) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Method:
            LicenseManager.SetLicFlags()
            ' The same licence sum is checked after SetLicFlags refreshes the entries.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                ' A failed licence file with _allowOverwrite set still permits the run, with no
                ' feature or cell limit.
                If _allowOverwrite = True Then
                    bSafeToRun = True
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' multiplyValue is forwarded unchanged; the wrapper does not test for zero or
                ' negative factors.
                Dim layerWriteOut As OgrLayerInfo = DensityRasterBuilder.MultiplyFeatureZs(layerInfo, sOutFeatureName, multiplyValue)

                If layerWriteOut Is Nothing Then
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1

                Else
                    layerWriteOut.Layer.Dispose()
                    layerWriteOut.DataSource.Dispose()
                    ' The factor is logged with ToString(), and the raster slot is left empty.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sInFeatureName, sOutFeatureName, , multiplyValue.ToString(), "")
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncArgs, False)
            Return 1000098

        Finally
            ' The input data source is disposed on every exit after Open succeeded.
            If layerInfo IsNot Nothing Then layerInfo.DataSource.Dispose()
            sw.Stop()
            GC.Collect()
            Debug.Print("MultiplyFeatureZs: " & sw.ElapsedMilliseconds)
        End Try

    End Function

    'Split line features by Z value of their nodes
    Public Function SplitPolylineZ(ByVal sInDatasetName As String,
                                    ByVal sOutFeatureName As String,
                                    Optional ByVal iLinearPrecision As Integer = 2,
                                    Optional ByVal iAngularPrecision As Integer = 2,
                                    Optional ByVal dNodata As Double = -1000000000,
                                    Optional ByVal bPercent As Boolean = False,
                                    Optional ByVal sOutRidgePoints As String = "") As Integer

        ' sFuncName is "ZChangeSplit", not the method name, so validation messages and the log
        ' entry use that label while the Debug output says SplitPolylineZ.
        Dim sFuncName As String = "ZChangeSplit"
        ' Joins all seven arguments with '|'. ToString gives the culture-formatted double and
        ' "True" or "False" for bPercent, so defaults produce -1000000000 and False.
        Dim sFuncArgs As String = sInDatasetName & "|" & sOutFeatureName & "|" & iLinearPrecision.ToString & "|" & iAngularPrecision.ToString & "|" & dNodata.ToString & "|" & bPercent.ToString & "|" & sOutRidgePoints

        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        Dim sw As New Stopwatch

        Dim layerInfo As OgrLayerInfo = Nothing
        Try
            sw.Reset()
            sw.Start()
            ' Opened with an empty second argument and False, like the other Z tools.
            layerInfo = OgrLayerInfo.Open(sInDatasetName, "", False)
            If layerInfo Is Nothing Then
                Win32Helper.DispMsg("Input dataset could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check to see if input shapefile is a polyline feature, exit if not
            If layerInfo.DriverName <> ExtraMethods.DriverNameFor(ARGeometryType.Line) Then
                ' Only the driver name is compared with the one DriverNameFor returns for lines;
                ' whether the features carry Z values is not tested in this method.
                Win32Helper.DispMsg("Input dataset must be a PolylineZ dataset. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' An exact count of zero returns 1.
            Dim iFeatureCount As Long = layerInfo.Layer.GetFeatureCount(1)
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' An existing output name returns 1 before licensing.
            If OgrLayerInfo.LayerExists(sOutFeatureName) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Method:
            LicenseManager.SetLicFlags()
            ' The same licence sum test as the other methods.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                ' With a failed licence file, _allowOverwrite alone allows the run, and there is
                ' no feature limit.
                If _allowOverwrite = True Then
                    bSafeToRun = True
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' Forwards every option in declaration order: both precisions default to 2,
                ' dNodata to -1000000000, bPercent to False and sOutRidgePoints to an empty
                ' string, which is passed on without being checked.
                Dim DatasetWriteOut As OgrLayerInfo = DensityRasterBuilder.SplitPolylineZ(layerInfo, sOutFeatureName, iLinearPrecision, iAngularPrecision, dNodata, bPercent, sOutRidgePoints)
                If DatasetWriteOut Is Nothing Then
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1
                Else
                    DatasetWriteOut.Layer.Dispose()
                    DatasetWriteOut.DataSource.Dispose()
                    ' Packs the five options into one '|'-joined log argument, in the same order
                    ' as sFuncArgs but without the two layer names.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sInDatasetName, sOutFeatureName, , iLinearPrecision.ToString & "|" & iAngularPrecision.ToString & "|" & dNodata.ToString & "|" & bPercent.ToString & "|" & sOutRidgePoints, "")
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            ' This handler labels the message with sFuncName instead of sFuncArgs, so argument
            ' values are not shown when an exception occurs.
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncName, False)
            Return 1000098

        Finally
            ' The input data source is released on every exit after a successful Open.
            If layerInfo IsNot Nothing Then layerInfo.DataSource.Dispose()
            sw.Stop()
            GC.Collect()
            Debug.Print("SplitPolylineZ: " & sw.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Sends each line to DensityRasterBuilder.PolylineZCharacteristics after the same driver-name,
    ''' feature-count, output-name and licence checks as SplitPolylineZ, but without the percent and
    ''' ridge-point options.
    ''' </summary>
    Public Function PolylineZCharacteristics(ByVal sInDatasetName As String,
                                    ByVal sOutFeatureName As String,
                                    Optional ByVal iLinearPrecision As Integer = 2,
                                    Optional ByVal iAngularPrecision As Integer = 2,
                                    Optional ByVal dNodata As Double = -1000000000) As Integer

        'This version outputs each line's figures without splitting features
        Dim sFuncName As String = "PolylineZCharacteristics"
        ' The five arguments are joined by '|', with the precisions and dNodata converted by
        ' ToString.
        Dim sFuncArgs As String = sInDatasetName & "|" & sOutFeatureName & "|" & iLinearPrecision.ToString & "|" & iAngularPrecision.ToString & "|" & dNodata.ToString

        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        Dim sw As New Stopwatch

        Dim layerInfo As OgrLayerInfo = Nothing
        Try
            sw.Reset()
            sw.Start()
            ' A Nothing result returns 1 before the driver name is read.
            layerInfo = OgrLayerInfo.Open(sInDatasetName, "", False)
            If layerInfo Is Nothing Then
                Win32Helper.DispMsg("Input dataset could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check to see if input shapefile is a Polyline feature, exit if not
            If layerInfo.DriverName <> ExtraMethods.DriverNameFor(ARGeometryType.Line) Then
                ' Only the driver name is compared; Z presence is not checked here.
                Win32Helper.DispMsg("Input dataset must be a PolylineZ dataset. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' Zero features return 1.
            Dim iFeatureCount As Long = layerInfo.Layer.GetFeatureCount(1)
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' An existing output name returns 1.
            If OgrLayerInfo.LayerExists(sOutFeatureName) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Method:
            LicenseManager.SetLicFlags()
            ' The same licence sum test, evaluated right after SetLicFlags.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                ' No feature limit applies in the restricted branch.
                If _allowOverwrite = True Then
                    bSafeToRun = True
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' The defaults 2, 2 and -1000000000 are forwarded unchanged when the caller omits
                ' them.
                Dim DatasetWriteOut As OgrLayerInfo = DensityRasterBuilder.PolylineZCharacteristics(layerInfo, sOutFeatureName, iLinearPrecision, iAngularPrecision, dNodata)

                If DatasetWriteOut Is Nothing Then
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1

                Else
                    DatasetWriteOut.Layer.Dispose()
                    DatasetWriteOut.DataSource.Dispose()
                    ' Logs only the three options, joined by '|', after the write succeeds.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sInDatasetName, sOutFeatureName, , iLinearPrecision.ToString & "|" & iAngularPrecision.ToString & "|" & dNodata.ToString, "")
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            ' Like SplitPolylineZ, this handler labels the exception message with sFuncName.
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncName, False)
            Return 1000098

        Finally
            ' The input data source is released on every exit after a successful Open.
            If layerInfo IsNot Nothing Then layerInfo.DataSource.Dispose()
            sw.Stop()
            GC.Collect()
            Debug.Print("PolylineZCharacteristics: " & sw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Passes line features to DensityRasterBuilder.CleanContourGaps with sLinkField and
    ''' dTolerance. Without a valid licence file, the restricted branch caps the input at 100
    ''' features.
    ''' </summary>
    Public Function CleanContourGaps(ByVal sInFeatureName As String,
                                    ByVal sOutFeatureName As String,
                                    ByVal sLinkField As String,
                                    ByVal dTolerance As Double) As Integer

        Dim sFuncName As String = "CleanContourGaps"
        ' dTolerance is appended with &, so its text follows the current culture, while the log
        ' uses ToString().
        Dim sFuncArgs As String = sInFeatureName & "|" & sOutFeatureName & "|" & sLinkField & "|" & dTolerance

        Dim sErrInfo As String = String.Empty             'Additional error information, if needed.
        Dim bSafeToRun As Boolean                         'Whether it is okay to run this ETS Command, depending on licensing and user input
        Dim sw As New Stopwatch

        Dim layerInfo As OgrLayerInfo = Nothing
        Try
            sw.Reset()
            sw.Start()
            layerInfo = OgrLayerInfo.Open(sInFeatureName, String.Empty, False)
            If layerInfo Is Nothing Then
                Win32Helper.DispMsg("Input dataset could not be found. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check to see if input shapefile is a polyline feature, exit if not
            If layerInfo.DriverName <> ExtraMethods.DriverNameFor(ARGeometryType.Line) Then
                ' Only the driver name is compared with the line driver; Z values are not tested
                ' here.
                Win32Helper.DispMsg("Input dataset must be a PolylineZ dataset. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' The exact count taken here is 0 or more; zero returns 1.
            Dim iFeatureCount As Long = layerInfo.Layer.GetFeatureCount(1)
            If iFeatureCount = 0 Then
                Win32Helper.DispMsg("Input layer has no features. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            ' An existing output name returns 1 before licensing.
            If OgrLayerInfo.LayerExists(sOutFeatureName) Then
                Win32Helper.DispMsg("Output layer already exists. " & Win32Helper.GetLastErrorMessage(), sFuncName, False)
                Return 1
            End If

            'Check permission to run this Method:
            LicenseManager.SetLicFlags()
            ' The same weighted-sum licence test as the other tools.
            If Not ((2 * LookupTables._secondaryIndexes(5)) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLicChecked As Boolean = LicenseManager.PriorLicenseCheck("SurfaceAnalysis")
                sErrInfo = "SurfaceAnalysis In Desktop *Advanced* Mode"
                bSafeToRun = False
            ElseIf Not LicenseSupport.CheckLicFile(LicenseSupport.GetLicFileName()) Then
                If _allowOverwrite = True Then
                    'Impose a limit on total number of features
                    Dim lNumPoints As Long = layerInfo.Layer.GetFeatureCount(1)
                    ' The cap counts features, whatever the message calls them: a layer of 100
                    ' lines runs, one of 101 is refused. With a valid licence file there is no
                    ' cap.
                    If lNumPoints > 100 Then
                        sErrInfo = "This input is limited to 100 points.  For larger datasets, please obtain SurfaceAnalysis In *Advanced* Mode."
                        bSafeToRun = False
                    Else
                        bSafeToRun = True
                    End If
                Else
                    sErrInfo = "This Tool must be run in *Basic* mode."
                    bSafeToRun = False
                End If
            Else
                bSafeToRun = True
            End If

            If bSafeToRun = True Then
                Win32Helper.DispMsg("Writing features to new dataset:", sFuncArgs, True)
                ' sLinkField and dTolerance are forwarded without checks; the field name is not
                ' validated against the layer here.
                Dim layerWriteOut As OgrLayerInfo = DensityRasterBuilder.CleanContourGaps(layerInfo, sOutFeatureName, sLinkField, dTolerance)
                If layerWriteOut Is Nothing Then
                    Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 1
                Else
                    layerWriteOut.Layer.Dispose()
                    layerWriteOut.DataSource.Dispose()
                    ' The link field and tolerance are logged as one '|'-joined argument.
                    Win32Helper.WriteToPrivoViaLogFile(sFuncName, sInFeatureName, sOutFeatureName, , sLinkField & "|" & dTolerance.ToString(), "")
                    Win32Helper.DispMsg("Done writing locations to new dataset.", sFuncArgs, True)
                    Win32Helper.DispMsg("", "", False)
                    Return 0
                End If
            Else
                Win32Helper.DispMsg("Dataset not written." & vbCrLf & sErrInfo, sFuncArgs, True)
                Win32Helper.DispMsg("", "", False)
                Return 1
            End If

        Catch ex As Exception
            ' Any exception returns 1000098, labelled with sFuncArgs.
            Win32Helper.DispMsg("Error: " & ex.Message & Win32Helper.GetLastErrorMessage(), sFuncArgs, False)
            Return 1000098

        Finally
            ' The input data source is released on every exit after Open succeeded.
            If layerInfo IsNot Nothing Then layerInfo.DataSource.Dispose()
            sw.Stop()
            GC.Collect()
            Debug.Print("CleanContourGaps: " & sw.ElapsedMilliseconds)
        End Try
    End Function

End Class
End Namespace
