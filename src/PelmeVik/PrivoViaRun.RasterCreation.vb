' Runs six raster jobs for PrivoViaRun: a density raster from a polygon layer, constant, random
' and plane rasters over a chosen extent, and clips of an existing raster to a rectangle or to
' polygons. Each function shares the same steps: open and check its inputs, refuse an output that
' already exists, pass the license gate, check the output path, call one worker in
' DensityRasterBuilder or RasterOperations, then close the result and log the transformation. The
' gate can set the shared AppConstants._isLimited flag, which the density and clip jobs read to
' decide whether to call Materializer.Materialize on their output. Every function returns 0 on
' success, 1 on a refused or failed run and 1000098 when an exception is caught. Its Finally block
' then releases what it opened, forces a garbage collection and prints the elapsed milliseconds.
Imports GeoData
Imports OSGeo.OSR

Namespace PelmeVik
    Partial Public Class PrivoViaRun

        ''' <summary>
        ''' Creates a density raster from all of the polygons in the input polygon feature.
        ''' </summary>
        Public Function DensityRaster(sInFeatureName As String, sOutRasterName As String, dCellSize As Double, sValueField As String, dRadius As Double, Optional areaUnits As String = "") As Integer
            ' Builds a raster through DensityRasterBuilder.Build from the polygon layer
            ' sInFeatureName, opened with sValueField, using cell size dCellSize, radius dRadius
            ' and the area factor worked out below. Returns 0 once the raster is built and closed,
            ' and 1 when an input check, the license gate, the output path check or the builder
            ' fails.
            Dim sProcName As String = "DensityRaster"
            ' Progress and failure messages after the gate go to this group name, while the early
            ' input errors below are logged under sProcName instead.
            Dim sGroupName As String = ResourceLoader.GetString(52153)
            Dim sErrorEntry As String = String.Empty
            ' True means the job may go on to build its output. The license gate sets it first,
            ' and the output path check can only turn it from True to False, never the other way.
            Dim bolDegrade As Boolean
            Dim sInError As String
            Dim oStopWatch As New Stopwatch
            ' Declared outside the Try so that the Finally block can dispose the layer's data
            ' source on every exit, including the early Returns.
            Dim oInPoly As OgrLayerInfo = Nothing
            Try
                oStopWatch.Reset()
                oStopWatch.Start()

                Dim lFeatCount As Long

                ' sValueField is handed to Open together with the layer name. A Nothing result, or
                ' a layer with no features, ends the job with 1 before any license or output work
                ' is done.
                oInPoly = OgrLayerInfo.Open(sInFeatureName, sValueField, False)
                If oInPoly Is Nothing Then
                    sInError = ResourceLoader.GetString(46949) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                Else
                    ' The argument 1 is OGR's force flag, so a count is computed even when the
                    ' driver can't report one cheaply.
                    lFeatCount = oInPoly.Layer.GetFeatureCount(1)
                    If lFeatCount = 0 Then
                        sInError = ResourceLoader.GetString(47018) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    End If
                End If

                ' An existing output is refused rather than overwritten. Because this test comes
                ' before the gate, such a call never reaches LicenseManager.
                If RasterFile.Exists(sOutRasterName) Then
                    sInError = ResourceLoader.GetString(47091) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                ' CheckLicense runs before the table test below, in the same order in every job in
                ' this file.
                Call LicenseManager.CheckLicense()

                ' License gate, repeated in each job. When the sum of twice entry 5 and entries 2
                ' and 9 of LookupTables._secondaryIndexes is not 10, a limit notice is shown and
                ' the job is refused. Otherwise an activated key lets the job run. An unactivated
                ' key lets it run only when _allowOverwrite is set.
                If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                    Call LicenseManager.ShowLimitNotice(ResourceLoader.GetString(11074))
                    ' Any text set into sErrorEntry becomes the tail of the failure message logged
                    ' at the end. The density and clip jobs use ids 47749 and 47179 here, while
                    ' the create jobs use 47138 and 49116.
                    sErrorEntry = ResourceLoader.GetString(47749)
                    bolDegrade = False
                Else
                    If Not LicenseSupport.IsActivated(LicenseSupport.GetLicenseKey()) Then
                        ' When this unactivated path runs the job, AppConstants._isLimited is set
                        ' to True. Nothing in this file sets it back to False, so it stays set for
                        ' later calls.
                        If _allowOverwrite Then
                            AppConstants._isLimited = True
                            bolDegrade = True
                        Else
                            sErrorEntry = ResourceLoader.GetString(47179)
                            bolDegrade = False
                        End If
                    Else
                        ' An activated key runs the job and leaves AppConstants._isLimited as it
                        ' already was.
                        bolDegrade = True
                    End If
                End If

                ' dAreaFactor is the reciprocal of the unit factor for areaUnits. For example, a
                ' factor of 10000 gives 0.0001. With no units it stays 1.0. A factor of 0 would
                ' give infinity, so it falls back to 1.0.
                Dim dAreaFactor As Double = 1.0#
                If areaUnits <> String.Empty Then
                    ' The factor is looked up against the input layer's own spatial reference, so
                    ' the same areaUnits can give different factors for layers in different
                    ' coordinate systems.
                    Dim sExtentSpatialRef As SpatialReference = oInPoly.SpatialReference
                    dAreaFactor = OutputValidator.GetAreaUnitFactor(sExtentSpatialRef, areaUnits)
                    If dAreaFactor <> 0.0# Then
                        dAreaFactor = 1.0# / dAreaFactor
                    Else
                        dAreaFactor = 1.0#
                    End If
                End If

                'Now, check the availability of the target dataset.
                If bolDegrade Then
                    ' Only a job that passed the gate has its output path checked, and sErrorEntry
                    ' is passed along with the path. A False result sends the job to the refusal
                    ' branch below.
                    If OutputValidator.CheckOutputPath(sOutRasterName, sErrorEntry) Then
                        bolDegrade = True
                    Else
                        bolDegrade = False
                    End If
                End If

                If bolDegrade Then
                    ' The start message and the closing success message go to sGroupName with True
                    ' as the last argument. The final message with id 47241 is logged with an
                    ' empty group and False.
                    sInError = ResourceLoader.GetString(47202)
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)

                    ' Build receives the still-open input layer and the reciprocal area factor,
                    ' not the raw unit factor. A Nothing result is treated as a failed build.
                    Dim oRasterOut As RasterFile = DensityRasterBuilder.Build(oInPoly, sOutRasterName, dCellSize, dRadius, dAreaFactor)

                    If oRasterOut IsNot Nothing Then
                        ' Materialize runs only when AppConstants._isLimited is set, and it runs
                        ' before Close, so it works on the open output raster.
                        If AppConstants._isLimited Then Call Materializer.Materialize(oRasterOut)
                        Call oRasterOut.Close()

                        ' The parameter text joins cell size, value field, radius and area units
                        ' with the separator from resource 10584. For example, 30, POP, 500 and no
                        ' units give 30, sep, POP, sep, 500, sep, followed by nothing, where sep
                        ' stands for that separator.
                        Call Win32Helper.LogTransformation(sProcName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString() & ResourceLoader.GetString(10584) & sValueField & ResourceLoader.GetString(10584) & dRadius.ToString() & ResourceLoader.GetString(10584) & areaUnits, "")
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sGroupName, True)

                        ' Message 47241 closes both the success and the failure paths, so a log
                        ' reader sees it whether or not the job worked.
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    Else
                        ' A failed build logs the same two messages as a refused job, and both
                        ' return 1. When the gate let the job run, sErrorEntry is empty here
                        ' unless CheckOutputPath set it.
                        sInError = ResourceLoader.GetString(47332) & sErrorEntry
                        Call Win32Helper.LogMessage(sInError, sGroupName, True)
                        sInError = ResourceLoader.GetString(47241)
                        Call Win32Helper.LogMessage(sInError, "", False)
                        Return 1
                    End If
                Else
                    sInError = ResourceLoader.GetString(47332) & sErrorEntry
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)
                    sInError = ResourceLoader.GetString(47241)
                    Call Win32Helper.LogMessage(sInError, "", False)
                    Return 1
                End If
            Catch ex As Exception
                ' Any exception, including one thrown by Open, the license calls or Build, is
                ' logged with its message and error detail. It returns 1000098 so that callers can
                ' tell it apart from the ordinary failure code 1.
                sInError = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetErrorDetail()
                Call Win32Helper.LogMessage(sInError, sGroupName, False)
                Return 1000098
            Finally
                ' Runs after every Return in the Try as well. Debug.Print is compiled only into
                ' debug builds, so release builds skip the timing line.
                If oInPoly IsNot Nothing Then oInPoly.DataSource.Dispose()
                oStopWatch.Stop()
                GC.Collect()
                Debug.Print("Elapsed time for density grid creation:  " & oStopWatch.ElapsedMilliseconds)
            End Try
        End Function

        ''' <summary>
        ''' Creates a constant raster.
        ''' </summary>
        Public Function CreateConstantRaster(sRasterOut As String, sDataType As String, outValue As Double, outCellSize As Double, bExtentsFromReference As Boolean, Optional sExtentDataset As String = "", Optional envXmin As Double = 0, Optional envXmax As Double = 0, Optional envYmin As Double = 0, Optional envYmax As Double = 0) As Integer
            ' Passes outValue, sDataType, outCellSize and the resolved extent to
            ' RasterOperations.CreateConstantRaster. Unlike the density and clip jobs, this job
            ' never calls Materializer.Materialize, even when AppConstants._isLimited is set.
            Dim sProcName As String = "CreateConstantRaster"
            Dim sGroupName As String = ResourceLoader.GetString(52260)
            Dim sErrorEntry As String = String.Empty
            Dim bolDegrade As Boolean
            Dim sInError As String
            Dim oStopWatch As New Stopwatch
            Try
                oStopWatch.Reset()
                oStopWatch.Start()

                ' oExtent holds the rectangle to cover, and sExtentPath holds the reference
                ' dataset's file path. Both are filled by the extent rules below before the gate
                ' runs.
                Dim oExtent As BoundingBox = Nothing
                Dim sExtentPath As String = String.Empty
                Dim oExtentLayer As LayerInfo = Nothing

                ' In the create jobs the existing-output test comes first, before any dataset is
                ' opened.
                If RasterFile.Exists(sRasterOut) Then
                    sInError = ResourceLoader.GetString(47091) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                ' In reference mode a dataset name is required, and its bounds become the extent.
                ' An empty name ends the job with 1 before the gate runs.
                If bExtentsFromReference Then
                    If sExtentDataset <> String.Empty Then
                        oExtentLayer = LayerInfo.Open(sExtentDataset)
                        sExtentPath = oExtentLayer.FilePath
                        oExtent = oExtentLayer.Bounds
                    Else
                        sInError = ResourceLoader.GetString(52305) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    End If
                Else
                    ' All four values at their default of 0 means no rectangle was given. A
                    ' rectangle with zero or negative width or height is rejected next. For
                    ' example, xmin 0, xmax 50, ymin 0 and ymax 0 passes this first test but fails
                    ' the second, because ymax is not greater than ymin.
                    If envXmin = 0 And envXmax = 0 And envYmin = 0 And envYmax = 0 Then
                        sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    Else
                        If envXmax <= envXmin Or envYmax <= envYmin Then
                            sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                            Call Win32Helper.LogMessage(sInError, sProcName, False)
                            Return 1
                        Else
                            ' The values are passed in the order xmin, xmax, ymin, ymax.
                            oExtent = New BoundingBox(envXmin, envXmax, envYmin, envYmax)
                            ' In rectangle mode a named reference dataset is still opened, but
                            ' only its FilePath is used. Its bounds don't replace the rectangle.
                            If sExtentDataset <> String.Empty Then
                                oExtentLayer = LayerInfo.Open(sExtentDataset)
                                sExtentPath = oExtentLayer.FilePath
                            End If
                        End If
                    End If
                End If

                Call LicenseManager.CheckLicense()

                ' Same gate as in DensityRaster, but with the create-job error ids.
                If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                    Call LicenseManager.ShowLimitNotice(ResourceLoader.GetString(11074))
                    sErrorEntry = ResourceLoader.GetString(47138)
                    bolDegrade = False
                Else
                    If Not LicenseSupport.IsActivated(LicenseSupport.GetLicenseKey()) Then
                        If _allowOverwrite Then
                            AppConstants._isLimited = True
                            bolDegrade = True
                        Else
                            sErrorEntry = ResourceLoader.GetString(49116)
                            bolDegrade = False
                        End If
                    Else
                        bolDegrade = True
                    End If
                End If

                'Now, check the availability of the target dataset.
                If bolDegrade Then
                    ' The output path is checked only after the gate passed. A False result routes
                    ' the job to the refusal branch.
                    If OutputValidator.CheckOutputPath(sRasterOut, sErrorEntry) Then
                        bolDegrade = True
                    Else
                        bolDegrade = False
                    End If
                End If

                If bolDegrade Then
                    sInError = ResourceLoader.GetString(47202)
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)

                    ' oExtent carries the rectangle and sExtentPath the reference path. sExtentPath
                    ' stays empty when no reference dataset was named.
                    Dim oRasterOut As RasterFile = RasterOperations.CreateConstantRaster(sRasterOut, outCellSize, outValue, sDataType, oExtent, sExtentPath)

                    ' The output is closed straight away, with no Materialize step, whatever
                    ' AppConstants._isLimited holds.
                    If oRasterOut IsNot Nothing Then
                        Call oRasterOut.Close()

                        ' The parameter text is outValue, outCellSize and the reference flag,
                        ' joined by the 10584 separator. For example, 1.5, 10 and True give 1.5,
                        ' sep, 10, sep, True. sExtentDataset is logged as the extra dataset, even
                        ' when it is empty.
                        Call Win32Helper.LogTransformation(sProcName, "", sRasterOut, ResourceLoader.GetString(47213), outValue.ToString() & ResourceLoader.GetString(10584) & outCellSize.ToString() & ResourceLoader.GetString(10584) & bExtentsFromReference.ToString(), sExtentDataset)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sGroupName, True)

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    Else
                        sInError = ResourceLoader.GetString(47332) & sErrorEntry
                        Call Win32Helper.LogMessage(sInError, sGroupName, True)
                        sInError = ResourceLoader.GetString(47241)
                        Call Win32Helper.LogMessage(sInError, "", False)
                        Return 1
                    End If
                Else
                    sInError = ResourceLoader.GetString(47332) & sErrorEntry
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)
                    sInError = ResourceLoader.GetString(47241)
                    Call Win32Helper.LogMessage(sInError, "", False)
                    Return 1
                End If
            Catch ex As Exception
                ' Exceptions from LayerInfo.Open, the gate or the worker all end here with
                ' 1000098.
                sInError = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetErrorDetail()
                Call Win32Helper.LogMessage(sInError, sGroupName, False)
                Return 1000098
            Finally
                ' This Finally block only stops the timer, collects and prints, because no input
                ' is held in a variable declared outside the Try.
                oStopWatch.Stop()
                GC.Collect()
                Debug.Print("Elapsed time for constant grid creation:  " & oStopWatch.ElapsedMilliseconds)
            End Try
        End Function

        ''' <summary>
        ''' Creates a random raster.
        ''' </summary>
        Public Function CreateRandomRaster(sRasterOut As String, minValue As Integer, maxValue As Integer, outCellSize As Double, bExtentsFromReference As Boolean, Optional sExtentDataset As String = "", Optional envXmin As Double = 0, Optional envXmax As Double = 0, Optional envYmin As Double = 0, Optional envYmax As Double = 0) As Integer
            ' Passes outCellSize, minValue, maxValue and the resolved extent to
            ' RasterOperations.CreateRandomRaster. This function does not compare minValue with
            ' maxValue before the call.
            Dim sProcName As String = "CreateRandomRaster"
            Dim sGroupName As String = ResourceLoader.GetString(52517)
            Dim sErrorEntry As String = String.Empty
            Dim bolDegrade As Boolean
            Dim sInError As String
            Dim oStopWatch As New Stopwatch
            Try
                oStopWatch.Reset()
                oStopWatch.Start()

                ' Filled by the same extent rules as CreateConstantRaster, before the gate.
                Dim oExtent As BoundingBox = Nothing
                Dim sExtentPath As String = String.Empty
                Dim oExtentLayer As LayerInfo = Nothing

                ' Refuses an existing output before any extent work.
                If RasterFile.Exists(sRasterOut) Then
                    sInError = ResourceLoader.GetString(47091) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                ' Reference mode needs a dataset name. Its bounds and path feed the worker.
                If bExtentsFromReference Then
                    If sExtentDataset <> String.Empty Then
                        oExtentLayer = LayerInfo.Open(sExtentDataset)
                        sExtentPath = oExtentLayer.FilePath
                        oExtent = oExtentLayer.Bounds
                    Else
                        sInError = ResourceLoader.GetString(52305) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    End If
                Else
                    ' The defaults of 0 mean no rectangle was given. For example, xmin 10 with
                    ' xmax 10 is then rejected as having zero width.
                    If envXmin = 0 And envXmax = 0 And envYmin = 0 And envYmax = 0 Then
                        sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    Else
                        If envXmax <= envXmin Or envYmax <= envYmin Then
                            sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                            Call Win32Helper.LogMessage(sInError, sProcName, False)
                            Return 1
                        Else
                            ' If a reference dataset is also named here, only its path is kept.
                            ' The rectangle stays as given.
                            oExtent = New BoundingBox(envXmin, envXmax, envYmin, envYmax)
                            If sExtentDataset <> String.Empty Then
                                oExtentLayer = LayerInfo.Open(sExtentDataset)
                                sExtentPath = oExtentLayer.FilePath
                            End If
                        End If
                    End If
                End If

                Call LicenseManager.CheckLicense()

                ' Gate identical to CreateConstantRaster's, with the same error ids.
                If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                    Call LicenseManager.ShowLimitNotice(ResourceLoader.GetString(11074))
                    sErrorEntry = ResourceLoader.GetString(47138)
                    bolDegrade = False
                Else
                    If Not LicenseSupport.IsActivated(LicenseSupport.GetLicenseKey()) Then
                        If _allowOverwrite Then
                            AppConstants._isLimited = True
                            bolDegrade = True
                        Else
                            sErrorEntry = ResourceLoader.GetString(49116)
                            bolDegrade = False
                        End If

                    Else
                        bolDegrade = True
                    End If
                End If

                'Now, check the availability of the target dataset.
                If bolDegrade Then
                    ' Output path check for a job that passed the gate.
                    If OutputValidator.CheckOutputPath(sRasterOut, sErrorEntry) Then
                        bolDegrade = True
                    Else
                        bolDegrade = False
                    End If
                End If

                If bolDegrade Then
                    sInError = ResourceLoader.GetString(47202)
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)

                    ' The worker takes the cell size before the value range. Argument order
                    ' matters, because the values are passed by position.
                    Dim oRasterOut As RasterFile = RasterOperations.CreateRandomRaster(sRasterOut, outCellSize, minValue, maxValue, oExtent, sExtentPath)

                    ' No Materialize call in this job either, so only Close runs on success.
                    If oRasterOut IsNot Nothing Then
                        Call oRasterOut.Close()

                        ' Parameter text example: min 1, max 6, cell 25 and False give 1, sep, 6,
                        ' sep, 25, sep, False, where sep is resource 10584.
                        Call Win32Helper.LogTransformation(sProcName, "", sRasterOut, ResourceLoader.GetString(47213), minValue.ToString() & ResourceLoader.GetString(10584) & maxValue.ToString() & ResourceLoader.GetString(10584) & outCellSize.ToString() & ResourceLoader.GetString(10584) & bExtentsFromReference.ToString(), sExtentDataset)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sGroupName, True)

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    Else
                        sInError = ResourceLoader.GetString(47332) & sErrorEntry
                        Call Win32Helper.LogMessage(sInError, sGroupName, True)
                        sInError = ResourceLoader.GetString(47241)
                        Call Win32Helper.LogMessage(sInError, "", False)
                        Return 1
                    End If
                Else
                    sInError = ResourceLoader.GetString(47332) & sErrorEntry
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)
                    sInError = ResourceLoader.GetString(47241)
                    Call Win32Helper.LogMessage(sInError, "", False)
                    Return 1
                End If
            Catch ex As Exception
                ' Caught exceptions return 1000098, like the other jobs.
                sInError = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetErrorDetail()
                Call Win32Helper.LogMessage(sInError, sGroupName, False)
                Return 1000098
            Finally
                oStopWatch.Stop()
                GC.Collect()
                Debug.Print("Elapsed time for random grid creation:  " & oStopWatch.ElapsedMilliseconds)
            End Try
        End Function

        ''' <summary>
        ''' Creates a raster plane.
        ''' </summary>
        Public Function CreateRasterPlane(sRasterOut As String, outCellSize As Double, xCoor As Double, yCoor As Double, zValue As Double, dSlope As Double, dAzimuth As Double, bExtentsFromReference As Boolean, Optional sExtentDataset As String = "", Optional envXmin As Double = 0, Optional envXmax As Double = 0, Optional envYmin As Double = 0, Optional envYmax As Double = 0) As Integer
            ' Passes the anchor point xCoor and yCoor, zValue, dSlope, dAzimuth, the cell size and
            ' the resolved extent to RasterOperations.CreatePlaneRaster. None of these plane
            ' values is range-checked in this function.
            Dim sProcName As String = "CreateRasterPlane"
            Dim sGroupName As String = ResourceLoader.GetString(52640)
            Dim sErrorEntry As String = String.Empty
            Dim bolDegrade As Boolean
            Dim sInError As String
            Dim oStopWatch As New Stopwatch
            Try
                oStopWatch.Reset()
                oStopWatch.Start()

                ' Extent state, filled by the shared rectangle and reference rules before the
                ' gate.
                Dim oExtent As BoundingBox = Nothing
                Dim sExtentPath As String = String.Empty
                Dim oExtentLayer As LayerInfo = Nothing

                ' Refuses an existing output first.
                If RasterFile.Exists(sRasterOut) Then
                    sInError = ResourceLoader.GetString(47091) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                ' Reference mode: the bounds of sExtentDataset define the plane's extent, and an
                ' empty name returns 1.
                If bExtentsFromReference Then
                    If sExtentDataset <> String.Empty Then
                        oExtentLayer = LayerInfo.Open(sExtentDataset)
                        sExtentPath = oExtentLayer.FilePath
                        oExtent = oExtentLayer.Bounds
                    Else
                        sInError = ResourceLoader.GetString(52305) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    End If
                Else
                    ' The all-zero default and the inverted-rectangle check each return 1 with the
                    ' same message id, 52378.
                    If envXmin = 0 And envXmax = 0 And envYmin = 0 And envYmax = 0 Then
                        sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    Else
                        If envXmax <= envXmin Or envYmax <= envYmin Then
                            sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                            Call Win32Helper.LogMessage(sInError, sProcName, False)
                            Return 1
                        Else
                            ' The rectangle wins over any named dataset, which contributes only
                            ' its path.
                            oExtent = New BoundingBox(envXmin, envXmax, envYmin, envYmax)
                            If sExtentDataset <> String.Empty Then
                                oExtentLayer = LayerInfo.Open(sExtentDataset)
                                sExtentPath = oExtentLayer.FilePath
                            End If
                        End If
                    End If
                End If

                Call LicenseManager.CheckLicense()

                ' Same gate and error ids as the other create jobs.
                If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                    Call LicenseManager.ShowLimitNotice(ResourceLoader.GetString(11074))
                    sErrorEntry = ResourceLoader.GetString(47138)
                    bolDegrade = False
                Else
                    If Not LicenseSupport.IsActivated(LicenseSupport.GetLicenseKey()) Then
                        If _allowOverwrite Then
                            AppConstants._isLimited = True
                            bolDegrade = True
                        Else
                            sErrorEntry = ResourceLoader.GetString(49116)
                            bolDegrade = False
                        End If
                    Else
                        bolDegrade = True
                    End If
                End If

                'Now, check the availability of the target dataset.
                If bolDegrade Then
                    ' Output path check, skipped when the gate already refused the job.
                    If OutputValidator.CheckOutputPath(sRasterOut, sErrorEntry) Then
                        bolDegrade = True
                    Else
                        bolDegrade = False
                    End If
                End If

                If bolDegrade Then
                    sInError = ResourceLoader.GetString(47202)
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)

                    ' Seven values go to the worker by position, followed by the extent and the
                    ' path.
                    Dim oRasterOut As RasterFile = RasterOperations.CreatePlaneRaster(sRasterOut, outCellSize, xCoor, yCoor, zValue, dSlope, dAzimuth, oExtent, sExtentPath)

                    If oRasterOut IsNot Nothing Then
                        ' Closed without Materialize, as in the other create jobs.
                        Call oRasterOut.Close()

                        ' The logged text lists cell size, x, y, z, slope, azimuth and the
                        ' reference flag in that order, joined by the 10584 separator.
                        Call Win32Helper.LogTransformation(sProcName, "", sRasterOut, ResourceLoader.GetString(47213), outCellSize.ToString() & ResourceLoader.GetString(10584) & xCoor.ToString() & ResourceLoader.GetString(10584) & yCoor.ToString() & ResourceLoader.GetString(10584) & zValue.ToString() & ResourceLoader.GetString(10584) & dSlope.ToString() & ResourceLoader.GetString(10584) & dAzimuth.ToString() & ResourceLoader.GetString(10584) & bExtentsFromReference.ToString(), sExtentDataset)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sGroupName, True)

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    Else
                        sInError = ResourceLoader.GetString(47332) & sErrorEntry
                        Call Win32Helper.LogMessage(sInError, sGroupName, True)
                        sInError = ResourceLoader.GetString(47241)
                        Call Win32Helper.LogMessage(sInError, "", False)
                        Return 1
                    End If
                Else
                    sInError = ResourceLoader.GetString(47332) & sErrorEntry
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)
                    sInError = ResourceLoader.GetString(47241)
                    Call Win32Helper.LogMessage(sInError, "", False)
                    Return 1
                End If
            Catch ex As Exception
                ' Caught exceptions return 1000098.
                sInError = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetErrorDetail()
                Call Win32Helper.LogMessage(sInError, sGroupName, False)
                Return 1000098
            Finally
                oStopWatch.Stop()
                GC.Collect()
                Debug.Print("Elapsed time for plane grid creation:  " & oStopWatch.ElapsedMilliseconds)
            End Try
        End Function

        ''' <summary>
        ''' Clip a raster to a rectangle.
        ''' </summary>
        Public Function ClipRasterWithEnvelope(sRasterIn As String, sRasterOut As String, bExtentsFromReference As Boolean, Optional sExtentDataset As String = "", Optional envXmin As Double = 0, Optional envXmax As Double = 0, Optional envYmin As Double = 0, Optional envYmax As Double = 0) As Integer
            ' Clips sRasterIn to a rectangle through RasterOperations.ClipToEnvelope. The clip
            ' region is what Intersect gives for the raster's own bounds and the requested extent,
            ' which comes either from a reference layer, reprojected into the raster's spatial
            ' reference when needed, or from the env values.
            Dim sProcName As String = "ClipRasterWithEnvelope"
            Dim sGroupName As String = ResourceLoader.GetString(52769)
            Dim sErrorEntry As String = String.Empty
            Dim bolDegrade As Boolean
            Dim oStopWatch As New Stopwatch
            ' Declared outside the Try so that the Finally block can close it on every exit.
            Dim oInRaster As RasterFile = Nothing
            Try
                oStopWatch.Reset()
                oStopWatch.Start()

                ' The input is opened first, because the extent steps below need its spatial
                ' reference and bounds.
                oInRaster = New RasterFile(sRasterIn)
                If oInRaster Is Nothing Then
                    Dim sInError As String
                    sInError = "Unable to open input raster:  " & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                ' Existing outputs are refused before the gate.
                If RasterFile.Exists(sRasterOut) Then
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47091) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                Call LicenseManager.CheckLicense()

                ' Gate with the same error ids as DensityRaster.
                If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                    Call LicenseManager.ShowLimitNotice(ResourceLoader.GetString(11074))
                    sErrorEntry = ResourceLoader.GetString(47749)
                    bolDegrade = False
                Else
                    If Not LicenseSupport.IsActivated(LicenseSupport.GetLicenseKey()) Then
                        If _allowOverwrite Then
                            AppConstants._isLimited = True
                            bolDegrade = True
                        Else
                            sErrorEntry = ResourceLoader.GetString(47179)
                            bolDegrade = False
                        End If
                    Else
                        bolDegrade = True
                    End If
                End If

                'Now, check the availability of the target dataset.
                If bolDegrade Then
                    ' Unlike the create jobs, this job checks the gate and the output path before
                    ' resolving the extent. An invalid rectangle or a failed transformation
                    ' therefore still returns 1 after the gate has run and possibly set
                    ' AppConstants._isLimited.
                    If OutputValidator.CheckOutputPath(sRasterOut, sErrorEntry) Then
                        bolDegrade = True
                    Else
                        bolDegrade = False
                    End If
                End If

                Dim oExtent As BoundingBox = Nothing
                ' In reference mode the layer's bounds are brought into the raster's spatial
                ' reference before the intersection, so both boxes are compared in the same
                ' coordinates.
                If bExtentsFromReference Then
                    Dim oExtentLayer As LayerInfo = LayerInfo.Open(sExtentDataset)
                    If oExtentLayer IsNot Nothing Then
                        Dim sRefSpatRef As SpatialReference = oExtentLayer.SpatialReference
                        Dim oTransform As CoordinateTransformation = Nothing
                        ' oTransform is passed in as Nothing. When the references differ and it is
                        ' still Nothing afterwards, the job ends with 1.
                        Dim bIsSame As Boolean = CoordinateMatcher.IsSameSpatialReference(sRefSpatRef, oInRaster.SpatialReference, oTransform)
                        Dim oEnv As BoundingBox = oExtentLayer.Bounds
                        If bIsSame = False Then
                            If oTransform Is Nothing Then
                                Dim sInError As String
                                sInError = "Unable to create transformation for clip layer extent - will exit." & Win32Helper.GetErrorDetail()
                                Call Win32Helper.LogMessage(sInError, sProcName, False)
                                Return 1
                            Else
                                ' Reprojects the reference bounds with the transform that
                                ' IsSameSpatialReference returned.
                                oExtent = oEnv.Reproject(oTransform)
                            End If
                        Else
                            oExtent = oEnv
                        End If
                    End If
                Else
                    ' The rectangle rules match the create jobs: a missing or inverted rectangle
                    ' ends the job with 1.
                    If envXmin = 0 And envXmax = 0 And envYmin = 0 And envYmax = 0 Then
                        Dim sInError As String
                        sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    Else
                        If envXmax <= envXmin Or envYmax <= envYmin Then
                            Dim sInError As String
                            sInError = ResourceLoader.GetString(52378) & Win32Helper.GetErrorDetail()
                            Call Win32Helper.LogMessage(sInError, sProcName, False)
                            Return 1
                        Else
                            ' Same xmin, xmax, ymin, ymax order as in the create jobs.
                            oExtent = New BoundingBox(envXmin, envXmax, envYmin, envYmax)
                        End If
                    End If
                End If

                ' The clip envelope comes from intersecting the raster's bounds with oExtent. A
                ' Nothing result ends the job with 1 before any output is made.
                Dim oRasterEnv As BoundingBox = oInRaster.GetBounds()
                Dim oClipEnvelope As BoundingBox = oRasterEnv.Intersect(oExtent)
                If oClipEnvelope Is Nothing Then
                    Dim sInError As String
                    sInError = "Environmental limits are not established.  Unable to create extent polygon." & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                If bolDegrade Then
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47202)
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)

                    ' ClipToEnvelope works on the open input raster, which is closed right after
                    ' the call, before the output is materialized or closed.
                    Dim oOutRaster As RasterFile = RasterOperations.ClipToEnvelope(oInRaster, sRasterOut, oClipEnvelope)
                    oInRaster.Close()

                    If oOutRaster IsNot Nothing Then
                        ' Materialize runs only when AppConstants._isLimited is set, before the
                        ' output is closed.
                        If AppConstants._isLimited Then Call Materializer.Materialize(oOutRaster)
                        Call oOutRaster.Close()

                        ' The env values are logged even in reference mode, where they are usually
                        ' the defaults. For example, True with all zeros gives True, sep, 0, sep,
                        ' 0, sep, 0, sep, 0.
                        Call Win32Helper.LogTransformation(sProcName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), bExtentsFromReference.ToString() & ResourceLoader.GetString(10584) & envXmin.ToString() & ResourceLoader.GetString(10584) & envXmax.ToString() & ResourceLoader.GetString(10584) & envYmin.ToString() & ResourceLoader.GetString(10584) & envYmax.ToString(), sExtentDataset)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sGroupName, True)

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    Else
                        sInError = ResourceLoader.GetString(47332) & sErrorEntry
                        Call Win32Helper.LogMessage(sInError, sGroupName, True)
                        sInError = ResourceLoader.GetString(47241)
                        Call Win32Helper.LogMessage(sInError, "", False)
                        Return 1
                    End If
                Else
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47332) & sErrorEntry
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)
                    sInError = ResourceLoader.GetString(47241)
                    Call Win32Helper.LogMessage(sInError, "", False)
                    Return 1
                End If
            Catch ex As Exception
                Dim sInError As String
                sInError = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetErrorDetail()
                Call Win32Helper.LogMessage(sInError, sGroupName, False)
                Return 1000098
            Finally
                ' Closes the input on every exit path, including the early Returns and exceptions.
                If oInRaster IsNot Nothing Then oInRaster.Close()
                oStopWatch.Stop()
                GC.Collect()
                Debug.Print("Elapsed time for envelope clip:  " & oStopWatch.ElapsedMilliseconds)
            End Try
        End Function

        ''' <summary>
        ''' Clip a raster to one or more polygons.
        ''' </summary>
        Public Function ClipRasterWithPolygons(sRasterIn As String, sRasterOut As String, clipLayerName As String) As Integer
            ' Clips sRasterIn with the polygons of clipLayerName through
            ' RasterOperations.ClipToPolygons. The clip layer must open and must report the driver
            ' name stored in resource 2041.
            Dim sProcName As String = "ClipRasterWithPolygons"
            Dim sGroupName As String = ResourceLoader.GetString(53094)
            Dim sErrorEntry As String = String.Empty
            Dim bolDegrade As Boolean
            Dim oStopWatch As New Stopwatch
            Dim oInRaster As RasterFile = Nothing
            ' Both inputs are held outside the Try so that the Finally block can release them
            ' whichever way the function exits.
            Dim oClipLayer As OgrLayerInfo = Nothing
            Try
                oStopWatch.Reset()
                oStopWatch.Start()

                oInRaster = New RasterFile(sRasterIn)
                If oInRaster Is Nothing Then
                    Dim sInError As String
                    sInError = "Unable to open input raster:  " & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                'Now that a dataset has been established, get the clip layer.
                oClipLayer = OgrLayerInfo.Open(clipLayerName, "", False)
                ' The clip layer is opened with an empty value field. A Nothing result returns 1,
                ' as does a driver name other than the one read from resource 2041.
                If oClipLayer Is Nothing Then
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47623) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                Else
                    If oClipLayer.DriverName <> ResourceLoader.GetString(2041) Then
                        Dim sInError As String
                        sInError = ResourceLoader.GetString(47688) & Win32Helper.GetErrorDetail()
                        Call Win32Helper.LogMessage(sInError, sProcName, False)
                        Return 1
                    End If
                End If

                ' Here the existing-output test comes after both inputs are open. The Finally
                ' block still releases them when this returns 1.
                If RasterFile.Exists(sRasterOut) Then
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47091) & Win32Helper.GetErrorDetail()
                    Call Win32Helper.LogMessage(sInError, sProcName, False)
                    Return 1
                End If

                Call LicenseManager.CheckLicense()

                ' Gate with the same error ids as the density and envelope jobs.
                If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                    Call LicenseManager.ShowLimitNotice(ResourceLoader.GetString(11074))
                    sErrorEntry = ResourceLoader.GetString(47749)
                    bolDegrade = False
                Else
                    If Not LicenseSupport.IsActivated(LicenseSupport.GetLicenseKey()) Then
                        If _allowOverwrite Then
                            AppConstants._isLimited = True
                            bolDegrade = True
                        Else
                            sErrorEntry = ResourceLoader.GetString(47179)
                            bolDegrade = False
                        End If

                    Else
                        bolDegrade = True
                    End If
                End If

                'Now, check the availability of the target dataset.
                If bolDegrade Then
                    ' Output path check, only for a job that passed the gate.
                    If OutputValidator.CheckOutputPath(sRasterOut, sErrorEntry) Then
                        bolDegrade = True
                    Else
                        bolDegrade = False
                    End If
                End If

                If bolDegrade Then
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47202)
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)

                    ' The open clip layer is passed as it is. The input raster is closed right
                    ' after the call, before the output is handled.
                    Dim oOutRaster As RasterFile = RasterOperations.ClipToPolygons(oInRaster, sRasterOut, oClipLayer)
                    oInRaster.Close()

                    If oOutRaster IsNot Nothing Then
                        ' Limited runs materialize the output before closing it, as in the
                        ' envelope clip.
                        If AppConstants._isLimited Then Call Materializer.Materialize(oOutRaster)
                        Call oOutRaster.Close()

                        ' No parameter text is logged for this job. The clip layer name goes in as
                        ' the extra dataset.
                        Call Win32Helper.LogTransformation(sProcName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", clipLayerName)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sGroupName, True)

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    Else
                        sInError = ResourceLoader.GetString(47332) & sErrorEntry
                        Call Win32Helper.LogMessage(sInError, sGroupName, True)
                        sInError = ResourceLoader.GetString(47241)
                        Call Win32Helper.LogMessage(sInError, "", False)
                        Return 1
                    End If
                Else
                    Dim sInError As String
                    sInError = ResourceLoader.GetString(47332) & sErrorEntry
                    Call Win32Helper.LogMessage(sInError, sGroupName, True)
                    sInError = ResourceLoader.GetString(47241)
                    Call Win32Helper.LogMessage(sInError, "", False)
                    Return 1
                End If
            Catch ex As Exception
                Dim sInError As String
                sInError = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetErrorDetail()
                Call Win32Helper.LogMessage(sInError, sGroupName, False)
                ' Caught exceptions return 1000098.
                Return 1000098
            Finally
                ' Closes the input raster and disposes the clip layer's data source, each only if
                ' it was opened.
                If oInRaster IsNot Nothing Then oInRaster.Close()
                If oClipLayer IsNot Nothing Then oClipLayer.DataSource.Dispose()
                oStopWatch.Stop()
                GC.Collect()
                Debug.Print("Elapsed time for polygon clip:  " & oStopWatch.ElapsedMilliseconds)
            End Try
        End Function

    End Class
End Namespace
