' Runs seven raster and vector analysis tools (watersheds, flow traces, streams, a raster
' expression calculator, no-data replacement, focal and point statistics), each behind the same
' licence gate. Every method opens its inputs, refuses if the output already exists, calls
' LicenseManager.Initialize, and then decides through a table check and a key check whether the
' tool may run. Shared state flows through AppConstants._isLimited, which the gate sets and the
' success path reads to decide whether to call Materializer.Materialize. Results are 0 on success,
' 1 on refusal or an empty result, and 1000098 on any exception. A Finally block in every method
' closes the inputs, stops the timer and forces a garbage collection.
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    ''' <summary>
    ''' Builds a basin raster from sRasterIn into sRasterOut through FlowLookup.CreateWatershed.
    ''' When sOutletFeature is given, that layer, opened with sOutletFieldName, supplies the
    ''' outlets. Returns 0 on success, 1 on refusal or an empty result, and 1000098 if anything
    ''' throws.
    ''' </summary>
    Public Function Watershed(ByVal sRasterIn As String, ByVal sRasterOut As String, Optional ByVal sOutletFeature As String = "", Optional ByVal sOutletFieldName As String = "") As Integer
        Dim sModule As String = ResourceLoader.GetString(60958)
        Dim sModuleInterface As String = ResourceLoader.GetString(60958)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch
        Dim objRasterIn As RasterFile = Nothing
        Dim objOutletLayer As OgrLayerInfo = Nothing
        ' Every Return inside this Try, the early refusals included, still runs the Finally block,
        ' so whatever was opened before the return gets released.
        Try
            watch.Reset()
            watch.Start()
            objRasterIn = New RasterFile(sRasterIn)
            If objRasterIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            ' The outlet layer is optional. With an empty path, objOutletLayer stays Nothing and
            ' is passed to CreateWatershed as Nothing.
            If sOutletFeature <> String.Empty Then
                objOutletLayer = OgrLayerInfo.Open(sOutletFeature, sOutletFieldName, False)
                If objOutletLayer Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(60977) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
                Dim lOutletCount As Long = objOutletLayer.Layer.GetFeatureCount(1)
                ' An outlet layer with zero features is refused before any licence work, just as a
                ' missing layer is.
                If lOutletCount = 0 Then Win32Helper.ShowMessage(ResourceLoader.GetString(61048) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            End If
            ' An existing output aborts the run before any licence work, so it is never
            ' overwritten.
            If RasterFile.Exists(sRasterOut) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            ' Initialize must run before the table check and the key check below, because both of
            ' them read licence state.
            LicenseManager.Initialize()
            ' The gate needs twice entry 5 plus entries 2 and 9 of _secondaryIndexes to equal
            ' exactly 10. For example, 3, 2 and 2 give 6+2+2=10 and pass, while 3, 3 and 2 give 11
            ' and fail. A failure calls Notify and refuses with a fixed reason.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47138) : bHasCustomOutput = False
            Else
                ' With an invalid key, _allowOverwrite decides the outcome. If it is set, the run
                ' continues in limited mode through the shared AppConstants._isLimited flag. If
                ' not, the run is refused with its own reason in sLayerType.
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True : bHasCustomOutput = True
                    Else
                        sLayerType = ResourceLoader.GetString(49116) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            ' The output validator is consulted only when the gate has already allowed the run. A
            ' False result from it turns the run into a refusal.
            If bHasCustomOutput Then
                If OutputValidator.Validate(sRasterOut, sLayerType) Then
                    bHasCustomOutput = True
                Else
                    bHasCustomOutput = False
                End If
            End If

            If bHasCustomOutput Then
                Dim sMessage2 As String = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                Dim objRasterBasins As RasterFile = FlowLookup.CreateWatershed(objRasterIn, sRasterOut, objOutletLayer)
                ' The input raster is closed as soon as the tool returns, whether or not a result
                ' came back. The Finally block covers the paths that leave before this point.
                objRasterIn.Close()
                If objRasterBasins IsNot Nothing Then
                    ' In limited mode the result is materialized while it is still open, and only
                    ' then closed.
                    If AppConstants._isLimited Then Materializer.Materialize(objRasterBasins)
                    objRasterBasins.Close()
                    ' The log entry records the outlet field name and the outlet layer path as the
                    ' two trailing arguments. Both are empty strings when no outlet was given.
                    Win32Helper.LogOperation(sModule, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), sOutletFieldName, sOutletFeature)
                    sMessage2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    ' The closing message is shown with an empty title, and it is the same message
                    ' on the success and refusal paths.
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 0
                Else
                    ' A Nothing result from the tool is reported like a refusal, with sLayerType
                    ' appended. On this path sLayerType holds whatever the gate left in it.
                    sMessage2 = ResourceLoader.GetString(47332) + sLayerType
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 1
                End If
            Else
                Dim sMessage2 As String = ResourceLoader.GetString(47332) + sLayerType
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                Return 1
            End If
        Catch ex As Exception
            ' Any exception is shown with its message plus the last system error. It returns
            ' 1000098, so callers can tell a crash apart from an ordinary refusal (1).
            Win32Helper.ShowMessage(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sModuleInterface, False)
            Return 1000098
        Finally
            ' The outlet layer is released by disposing its DataSource. Its Layer object is not
            ' disposed separately here.
            If objRasterIn IsNot Nothing Then objRasterIn.Close()
            If objOutletLayer IsNot Nothing Then objOutletLayer.DataSource.Dispose()
            watch.Stop()
            GC.Collect()
            ' Debug.Print is compiled only into debug builds. The elapsed time covers the whole
            ' call, early refusals included.
            Debug.Print(ResourceLoader.GetString(61123) + CStr(watch.ElapsedMilliseconds))
        End Try
    End Function

    ''' <summary>
    ''' Traces the flow path from the point (xCoor, yCoor) across sRasterIn into the new raster
    ''' sRasterOut. It uses the same existence check, licence gate and output validation as
    ''' Watershed, and returns 0, 1 or 1000098 on the same terms.
    ''' </summary>
    Public Function FlowTrace(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal xCoor As Double, ByVal yCoor As Double) As Integer
        Dim sModule As String = ResourceLoader.GetString(61152)
        Dim sModuleInterface As String = ResourceLoader.GetString(61152)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch
        Dim objRasterIn As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()
            objRasterIn = New RasterFile(sRasterIn)
            If objRasterIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            If RasterFile.Exists(sRasterOut) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            LicenseManager.Initialize()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47138) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True : bHasCustomOutput = True
                    Else
                        sLayerType = ResourceLoader.GetString(49116) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If

            If bHasCustomOutput Then
                If OutputValidator.Validate(sRasterOut, sLayerType) Then
                    bHasCustomOutput = True
                Else
                    bHasCustomOutput = False
                End If
            End If

            ' Unlike Watershed, this method shows no progress messages, writes no log entry and
            ' does not materialize the result in limited mode. Only the input checks and exceptions
            ' reach the user.
            If bHasCustomOutput Then
                ' The coordinates go to FlowLookup.TraceFlow unchanged. Nothing here checks that
                ' they fall inside the raster.
                Dim objRaster As RasterFile = FlowLookup.TraceFlow(objRasterIn, sRasterOut, xCoor, yCoor)
                objRasterIn.Close()
                If objRaster IsNot Nothing Then
                    objRaster.Close()
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.ShowMessage(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sModuleInterface, False)
            Return 1000098
        Finally
            ' The Finally block runs on every exit, including the early Return 1 taken when the
            ' output already exists.
            If objRasterIn IsNot Nothing Then objRasterIn.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61171) + CStr(watch.ElapsedMilliseconds))
        End Try

    End Function

    ''' <summary>
    ''' Delineates the watershed that drains to the point (xCoor, yCoor) and writes it to
    ''' sRasterOut. Its control flow matches FlowTrace: no progress messages, no log entry and no
    ''' materialization.
    ''' </summary>
    Public Function PointWatershed(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal xCoor As Double, ByVal yCoor As Double) As Integer
        Dim sModule As String = ResourceLoader.GetString(61200)
        Dim sModuleInterface As String = ResourceLoader.GetString(61200)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch

        Dim objRasterIn As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()
            objRasterIn = New RasterFile(sRasterIn)
            If objRasterIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            If RasterFile.Exists(sRasterOut) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            LicenseManager.Initialize()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47138) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True : bHasCustomOutput = True
                    Else
                        sLayerType = ResourceLoader.GetString(49116) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            If bHasCustomOutput Then
                If OutputValidator.Validate(sRasterOut, sLayerType) Then
                    bHasCustomOutput = True
                Else
                    bHasCustomOutput = False
                End If
            End If

            If bHasCustomOutput Then
                ' The point coordinates go to FlowLookup.CreatePointWatershed unchanged. A Nothing
                ' result becomes return code 1 without any message.
                Dim objRaster As RasterFile = FlowLookup.CreatePointWatershed(objRasterIn, sRasterOut, xCoor, yCoor)
                objRasterIn.Close()
                If objRaster IsNot Nothing Then
                    objRaster.Close()
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If

        Catch ex As Exception
            Win32Helper.ShowMessage(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sModuleInterface, False)
            Return 1000098
        Finally
            If objRasterIn IsNot Nothing Then objRasterIn.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61229) + CStr(watch.ElapsedMilliseconds))
        End Try
    End Function

    ''' <summary>
    ''' Extracts a stream network into the vector output sOutStream. It uses sOption and
    ''' dThreshhold, and can also write a node output and a watershed raster. This method has no
    ''' output-existence check and no output validation. In limited mode it enforces a cell-count
    ''' cap instead of setting AppConstants._isLimited.
    ''' </summary>
    Public Function StreamsAndWatershed(ByVal sRasterIn As String, ByVal sOutStream As String, ByVal sOption As String, ByVal dThreshhold As Double, Optional ByVal sOutNode As String = "", Optional ByVal sWatershedRaster As String = "") As Integer
        Dim sModule As String = ResourceLoader.GetString(61268)
        Dim sModuleInterface As String = ResourceLoader.GetString(61307)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch

        Dim objRasterIn As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()

            objRasterIn = New RasterFile(sRasterIn)
            If objRasterIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            LicenseManager.Initialize()
            ' This is the same table check as in the other tools. When the sum is not 10, the run
            ' is refused after Notify.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47138) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        ' Limited mode here admits only rasters with at most
                        ' AppConstants._maxFeatures cells. For example, a 2000 by 3000 grid has
                        ' 6,000,000 cells and is refused if the cap is lower. The refusal reason
                        ' embeds the cap value between two message strings.
                        Dim iCellCount As Integer = objRasterIn.Width * objRasterIn.Height
                        If iCellCount > AppConstants._maxFeatures Then
                            sLayerType = ResourceLoader.GetString(56773) + AppConstants._maxFeatures.ToString + ResourceLoader.GetString(56860) : bHasCustomOutput = False
                        Else
                            bHasCustomOutput = True
                        End If
                    Else
                        sLayerType = ResourceLoader.GetString(49116) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            If bHasCustomOutput Then
                Dim sMessage2 As String = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                ' CreateStreams returns a vector layer wrapper. sOutNode and sWatershedRaster are
                ' passed through even when they are empty.
                Dim objLayer As OgrLayerInfo = FlowLookup.CreateStreams(objRasterIn, sOutStream, sOption, dThreshhold, sOutNode, sWatershedRaster)
                objRasterIn.Close()
                If objLayer IsNot Nothing Then
                    ' The output layer is disposed before its data source, which releases the
                    ' output before the method logs success.
                    objLayer.Layer.Dispose()
                    objLayer.DataSource.Dispose()
                    ' All four options are joined into one parameter string with the separator
                    ' resource 10584. For example, an option, a threshold of 500, and empty node
                    ' and watershed names give the option, 500 and two empty fields, each
                    ' separated by that string.
                    Win32Helper.LogOperation(sModule, sRasterIn, sOutStream, ResourceLoader.GetString(47213), sOption + ResourceLoader.GetString(10584) + dThreshhold.ToString + ResourceLoader.GetString(10584) + sOutNode + ResourceLoader.GetString(10584) + sWatershedRaster, "")
                    Dim sMessage4 As String = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMessage4, sModuleInterface, True)
                    sMessage4 = ResourceLoader.GetString(47241) : sMessage2 = ""
                    Win32Helper.ShowMessage(sMessage4, sMessage2, False)
                    Return 0
                Else
                    sMessage2 = ResourceLoader.GetString(47332) + sLayerType
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 1
                End If
            Else
                Dim sMessage2 As String = ResourceLoader.GetString(47332) + sLayerType
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                Return 1
            End If
        Catch ex As Exception
            ' This exception path matches the other tools: message plus last system error, then
            ' return 1000098.
            Dim sMessage As String = ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage()
            Win32Helper.ShowMessage(sMessage, sModuleInterface, False)
            Return 1000098
        Finally
            If objRasterIn IsNot Nothing Then objRasterIn.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61350) + CStr(watch.ElapsedMilliseconds))
        End Try
    End Function

    ''' <summary>
    ''' Evaluates sExpression over up to four input rasters and writes the result to sOutRasterName
    ''' through RasterCalculatorFactory.Calculate. Any unused input name may be empty.
    ''' </summary>
    Public Function RasterCalculator(ByVal sRasNameA As String, ByVal sRasNameB As String, ByVal sRasNameC As String, ByVal sRasNameD As String, ByVal sOutRasterName As String, ByVal sExpression As String) As Integer
        Dim sModule As String = ResourceLoader.GetString(61399)
        Dim sModuleInterface As String = ResourceLoader.GetString(61432)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch

        Dim objRasterA As RasterFile = Nothing
        Dim objRasterB As RasterFile = Nothing
        Dim objRasterC As RasterFile = Nothing
        Dim objRasterD As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()
            ' Each input is opened only when its name is non-empty. An empty name passes Nothing
            ' for that slot to Calculate.
            If sRasNameA <> String.Empty Then objRasterA = New RasterFile(sRasNameA)
            If sRasNameB <> String.Empty Then objRasterB = New RasterFile(sRasNameB)
            If sRasNameC <> String.Empty Then objRasterC = New RasterFile(sRasNameC)
            If sRasNameD <> String.Empty Then objRasterD = New RasterFile(sRasNameD)
            ' The existence check runs after the inputs are opened, so a refusal here still closes
            ' them in Finally.
            If RasterFile.Exists(sOutRasterName) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            LicenseManager.Initialize()
            ' This is the same table check, but the refusal reasons (47749 and 47179) come from
            ' different resources than the watershed tools use.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47749) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True : bHasCustomOutput = True
                    Else
                        sLayerType = ResourceLoader.GetString(47179) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            If bHasCustomOutput Then
                If OutputValidator.Validate(sOutRasterName, sLayerType) Then
                    bHasCustomOutput = True
                Else
                    bHasCustomOutput = False
                End If
            End If

            If bHasCustomOutput Then
                Dim sMessage2 As String = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                ' The output name comes first in this call. The inputs stay open during the
                ' calculation and are closed only in Finally.
                Dim objRaster As RasterFile = RasterCalculatorFactory.Calculate(sOutRasterName, objRasterA, objRasterB, objRasterC, objRasterD, sExpression)
                If objRaster IsNot Nothing Then
                    If AppConstants._isLimited Then Materializer.Materialize(objRaster)
                    objRaster.Close()
                    ' Raster A is logged as the input and raster B as the trailing argument. C, D
                    ' and the expression go into the parameter slot, joined with separator 10584.
                    Win32Helper.LogOperation(sModule, sRasNameA, sOutRasterName, ResourceLoader.GetString(47213), sRasNameC + ResourceLoader.GetString(10584) + sRasNameD + ResourceLoader.GetString(10584) + sExpression, sRasNameB)
                    sMessage2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 0
                Else
                    sMessage2 = ResourceLoader.GetString(47332) + sLayerType
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = "" : Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 1
                End If
            Else
                Dim sMessage2 As String = ResourceLoader.GetString(47332) + sLayerType
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = "" : Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.ShowMessage(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sModuleInterface, False)
            Return 1000098
        Finally
            ' Each of the four optional inputs is closed only if it was opened, so slots left
            ' empty are skipped.
            If objRasterA IsNot Nothing Then objRasterA.Close()
            If objRasterB IsNot Nothing Then objRasterB.Close()
            If objRasterC IsNot Nothing Then objRasterC.Close()
            If objRasterD IsNot Nothing Then objRasterD.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61467) + CStr(watch.ElapsedMilliseconds))
        End Try
    End Function

    ''' <summary>
    ''' Writes a copy of sRasterIn to sOutRasterName with its no-data cells replaced. The
    ''' replacement is either the constant dValue or the matching cells of sReplaceRaster when a
    ''' replacement raster is named.
    ''' </summary>
    Public Function ReplaceNoData(ByVal sRasterIn As String, ByVal sOutRasterName As String, ByVal dValue As Double, Optional ByVal sReplaceRaster As String = "") As Integer
        Dim sModule As String = ResourceLoader.GetString(61510)
        Dim sModuleInterface As String = ResourceLoader.GetString(61537)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch

        Dim objRasterIn As RasterFile = Nothing
        Dim objRasterReplace As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()
            objRasterIn = New RasterFile(sRasterIn)
            If objRasterIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            If RasterFile.Exists(sOutRasterName) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            ' The replacement raster is opened only after the output-existence check has passed.
            If sReplaceRaster <> String.Empty Then
                objRasterReplace = New RasterFile(sReplaceRaster)
                If objRasterReplace Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(61580) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            End If
            LicenseManager.Initialize()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47749) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True : bHasCustomOutput = True
                    Else
                        sLayerType = ResourceLoader.GetString(47179) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            If bHasCustomOutput Then
                If OutputValidator.Validate(sOutRasterName, sLayerType) Then
                    bHasCustomOutput = True
                Else
                    bHasCustomOutput = False
                End If
            End If

            If bHasCustomOutput Then
                Dim sMessage2 As String = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                Dim objOutRaster As RasterFile = Nothing
                ' The choice of overload depends only on whether a replacement raster was opened.
                ' For example, with dValue 0 and a replacement raster named, the raster supplies
                ' the values and the 0 does nothing.
                If objRasterReplace Is Nothing Then
                    objOutRaster = RasterCalculatorFactory.ReplaceNoData(objRasterIn, sOutRasterName, dValue)
                Else
                    objOutRaster = RasterCalculatorFactory.ReplaceNoData(objRasterIn, sOutRasterName, objRasterReplace)
                End If
                If objOutRaster IsNot Nothing Then
                    If AppConstants._isLimited Then Materializer.Materialize(objOutRaster)
                    objOutRaster.Close()

                    ' The log records dValue even when a replacement raster was used, followed by
                    ' the separator and the raster path (empty when none was given).
                    Win32Helper.LogOperation(sModule, sRasterIn, sOutRasterName, ResourceLoader.GetString(47213), dValue.ToString + ResourceLoader.GetString(10584) + sReplaceRaster, "")
                    sMessage2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 0
                Else
                    sMessage2 = ResourceLoader.GetString(47332) + sLayerType
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 1
                End If
            Else
                Dim sMessage2 As String = ResourceLoader.GetString(47332) + sLayerType
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage3 As String = ""
                Win32Helper.ShowMessage(sMessage2, sMessage3, False)
                Return 1
            End If

        Catch ex As Exception
            Win32Helper.ShowMessage(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sModuleInterface, False)
            Return 1000098
        Finally
            ' The input and the optional replacement raster are closed only here, on every exit
            ' path, because the body never closes them.
            If objRasterIn IsNot Nothing Then objRasterIn.Close()
            If objRasterReplace IsNot Nothing Then objRasterReplace.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61665) + CStr(watch.ElapsedMilliseconds))
        End Try
    End Function

    ''' <summary>
    ''' Computes a focal statistic of type sStatsType over a neighbourhood of kind sNeighborhoodType
    ''' and size iSize, and writes it to sRasterOut. The strings and the size go to
    ''' RasterOperations.FocalStatistics without any check here.
    ''' </summary>
    Public Function FocalStatistics(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal sStatsType As String, ByVal sNeighborhoodType As String, ByVal iSize As Integer) As Integer
        Dim sModule As String = ResourceLoader.GetString(61702)
        Dim sModuleInterface As String = ResourceLoader.GetString(61733)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean
        Dim watch As New Stopwatch

        Dim objRasterIn As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()
            objRasterIn = New RasterFile(sRasterIn)
            If objRasterIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            If RasterFile.Exists(sRasterOut) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            LicenseManager.Initialize()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074))
                sLayerType = ResourceLoader.GetString(47749) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True : bHasCustomOutput = True
                    Else
                        sLayerType = ResourceLoader.GetString(47179) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            If bHasCustomOutput Then
                If OutputValidator.Validate(sRasterOut, sLayerType) Then
                    bHasCustomOutput = True
                Else
                    bHasCustomOutput = False
                End If
            End If

            If bHasCustomOutput Then
                Dim sMessage2 As String = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                ' The input is closed right after the call returns, and the result is checked for
                ' Nothing afterwards.
                Dim objRasterOut As RasterFile = RasterOperations.FocalStatistics(objRasterIn, sRasterOut, sStatsType, sNeighborhoodType, iSize)
                objRasterIn.Close()
                If objRasterOut IsNot Nothing Then
                    If AppConstants._isLimited Then Materializer.Materialize(objRasterOut)
                    objRasterOut.Close()
                    Win32Helper.LogOperation(sModule, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), sStatsType + ResourceLoader.GetString(10584) + sNeighborhoodType + ResourceLoader.GetString(10584) + iSize.ToString, "")
                    sMessage2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    ' The success path prints an extra timing line before returning. The Finally
                    ' block then prints the total under a different label.
                    Debug.Print(ResourceLoader.GetString(48263) + CStr(watch.ElapsedMilliseconds))
                    Return 0
                Else
                    sMessage2 = ResourceLoader.GetString(47332) + sLayerType
                    Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                    sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                    Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                    Return 1
                End If
            Else
                Dim sMessage2 As String = ResourceLoader.GetString(47332) + sLayerType
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                sMessage2 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = ""
                Win32Helper.ShowMessage(sMessage2, sMessage4, False)
                Return 1
            End If

        Catch ex As Exception
            Win32Helper.ShowMessage(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sModuleInterface, False)
            Return 1000098
        Finally
            If objRasterIn IsNot Nothing Then objRasterIn.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61766) + CStr(watch.ElapsedMilliseconds))
        End Try
    End Function

    ''' <summary>
    ''' Samples sRasterIn with a kernel of type sKernelType and size iSize around each point of
    ''' sLayerIn, and writes the results to the vector output sLayerOut. sPrefix is passed on to the
    ''' operation.
    ''' </summary>
    Public Function PointStatistics(ByVal sLayerIn As String, ByVal sLayerOut As String, ByVal sRasterIn As String, ByVal sKernelType As String, ByVal iSize As Integer, Optional ByVal sPrefix As String = "") As Integer
        Dim sModule As String = ResourceLoader.GetString(61807)
        Dim sModuleInterface As String = ResourceLoader.GetString(61838)
        Dim sLayerType As String = String.Empty
        Dim bHasCustomOutput As Boolean

        Dim watch As New Stopwatch
        Dim objLayerIn As OgrLayerInfo = Nothing
        Dim objRasterMask As RasterFile = Nothing
        Try
            watch.Reset()
            watch.Start()
            ' The input layer is opened with an empty field name, unlike the outlet layer in
            ' Watershed.
            objLayerIn = OgrLayerInfo.Open(sLayerIn, String.Empty, False)
            If objLayerIn Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(61871) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            Dim lPointCount As Long = objLayerIn.Layer.GetFeatureCount(1)
            ' A point layer with no features is refused before the raster is opened.
            If lPointCount = 0 Then Win32Helper.ShowMessage(ResourceLoader.GetString(47018) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            objRasterMask = New RasterFile(sRasterIn)
            If objRasterMask Is Nothing Then Win32Helper.ShowMessage(ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            ' The output is checked through OgrLayerInfo.Exists with a format string taken from
            ' resources, not through RasterFile.Exists, because the output is a vector layer.
            If OgrLayerInfo.Exists(sLayerOut, ResourceLoader.GetString(2077)) Then Win32Helper.ShowMessage(ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage(), sModule, False) : Return 1
            LicenseManager.Initialize()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) = 10 Then
                ' This is the same table check, written on one line. A failed sum notifies and
                ' refuses.
                Dim bSetEnv As Boolean = LicenseManager.Notify(ResourceLoader.GetString(11074)) : sLayerType = ResourceLoader.GetString(47749) : bHasCustomOutput = False
            Else
                If LicenseSupport.IsValid(LicenseSupport.GetKey()) = False Then
                    If _allowOverwrite Then
                        ' The limited-mode cap is based on the raster's width times height, not on
                        ' the number of points. For example, a 100 by 100 raster has 10,000 cells
                        ' whatever the point count.
                        Dim iCellCount As Integer = objRasterMask.Width * objRasterMask.Height
                        If iCellCount > AppConstants._maxFeatures Then
                            sLayerType = ResourceLoader.GetString(56773) + AppConstants._maxFeatures.ToString + ResourceLoader.GetString(56860) : bHasCustomOutput = False
                        Else
                            bHasCustomOutput = True
                        End If
                    Else
                        sLayerType = ResourceLoader.GetString(47179) : bHasCustomOutput = False
                    End If
                Else
                    bHasCustomOutput = True
                End If
            End If
            If bHasCustomOutput Then
                Dim sMessage2 As String = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMessage2, sModuleInterface, True)
                ' Only the raster is closed after the call. The input layer's data source stays
                ' open until Finally.
                Dim objLayerOut As OgrLayerInfo = RasterOperations.PointStatistics(objLayerIn, objRasterMask, sLayerOut, sKernelType, iSize, sPrefix)
                objRasterMask.Close()
                If objLayerOut IsNot Nothing Then
                    objLayerOut.Layer.Dispose()
                    objLayerOut.DataSource.Dispose()
                    ' The raster path is logged as the trailing argument. The kernel type, size
                    ' and prefix are joined into the parameter slot with separator 10584.
                    Win32Helper.LogOperation(sModule, sLayerIn, sLayerOut, ResourceLoader.GetString(47213), sKernelType + ResourceLoader.GetString(10584) + iSize.ToString + ResourceLoader.GetString(10584) + sPrefix, sRasterIn)
                    Dim sMessage3 As String = ResourceLoader.GetString(47222) : Win32Helper.ShowMessage(sMessage3, sModuleInterface, True) : sMessage3 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = "" : Win32Helper.ShowMessage(sMessage3, sMessage4, False)
                    Return 0
                Else
                    Dim sMessage3 As String = ResourceLoader.GetString(47332) + sLayerType
                    Win32Helper.ShowMessage(sMessage3, sModuleInterface, True) : sMessage3 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = "" : Win32Helper.ShowMessage(sMessage3, sMessage4, False)
                    Return 1
                End If
            Else
                Dim sMessage3 As String = ResourceLoader.GetString(47332) + sLayerType
                Win32Helper.ShowMessage(sMessage3, sModuleInterface, True) : sMessage3 = ResourceLoader.GetString(47241) : Dim sMessage4 As String = "" : Win32Helper.ShowMessage(sMessage3, sMessage4, False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMessage5 As String = ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage()
            Win32Helper.ShowMessage(sMessage5, sModuleInterface, False)
            Return 1000098
        Finally
            ' The input layer is released through its DataSource, and the raster only if it was
            ' opened. The order of the early returns guarantees neither is still open past this
            ' point.
            If objLayerIn IsNot Nothing Then objLayerIn.DataSource.Dispose()
            If objRasterMask IsNot Nothing Then objRasterMask.Close()
            watch.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(61938) + CStr(watch.ElapsedMilliseconds))
        End Try

    End Function

End Class
End Namespace
