' Runs a family of raster editing operations. Each operation is a public function that opens an
' input raster, hands it to a matching RasterOperations routine that writes a new raster at the
' output path, and returns an integer status: 0 for success, 1 for a reported failure and 1000098
' for a caught exception. Each function works through the same steps in order: open the input,
' validate its arguments, refuse an output path that RasterFile.CheckExists reports, run
' LicenseManager.Verify with the lookup-table and memory checks, and call
' OutputValidator.Validate. Only then does it call the operation. The shared flag
' AppConstants._isLimited is set when memory is short and _allowOverwrite is True; while it is
' set, each result goes through Materializer.BufferToOutput before it is closed. Each Finally
' block releases the source, stops the stopwatch, forces a garbage collection and prints the
' elapsed time.
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    ''' <summary>
    ''' Returns 0 when rasterErase produces a destination and 1 when any check fails or the
    ''' destination is Nothing. Unlike the other functions here, it also opens a vector layer by
    ''' name through OgrLayerInfo and accepts it only when its DriverName equals resource string
    ''' 2041. That check comes before the output-exists test and before any licence work.
    ''' </summary>
    Public Function EraseRasterWithPolygons(sRasterIn As String, sRasterOut As String, eraseLayerName As String) As Integer

        Dim sFunctionName As String = "Function EraseRasterWithPolygons: "
        Dim sErrFuncName As String = "Function EraseRasterWithPolygons (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean

        Dim timer As New System.Diagnostics.Stopwatch

        ' Both handles are declared outside the Try so the Finally block can release whichever of
        ' them was opened before an early Return or an exception.
        Dim ioBandSource As RasterFile = Nothing
        Dim eraseLayer As OgrLayerInfo = Nothing
        Try
            timer.Reset()
            timer.Start()

            ' The input is opened before the output-exists check, so a refused output path still
            ' costs one open of the input, which the Finally block then closes.
            ioBandSource = New RasterFile(sRasterIn)

            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            ' The layer is opened with an empty second argument and False. In Finally, its
            ' DataSource is disposed rather than the layer object itself.
            eraseLayer = OgrLayerInfo.Open(eraseLayerName, "", False)

            If eraseLayer Is Nothing Then
                sReport = ResourceLoader.GetString(53300) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            ' Only a layer whose driver name equals resource 2041 is accepted. Any other driver
            ' ends the call with status 1 before LicenseManager.Verify runs.
            If eraseLayer.DriverName <> ResourceLoader.GetString(2041) Then
                sReport = ResourceLoader.GetString(53367) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If


            'Check if already exists
            If RasterFile.CheckExists(sRasterOut) Then

                ' An output that already exists is reported and refused. Nothing in this function
                ' deletes or replaces it, whatever the value of _allowOverwrite.
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1


            End If

            ' Verify's result is not inspected here. The decision to continue rests on the
            ' three-entry sum tested next.
            LicenseManager.Verify()

            ' The run continues only when 2 * entry 5 + entry 2 + entry 9 equals 10. For example,
            ' entries of 3, 2 and 2 give 6 + 2 + 2 = 10 and pass, while 3, 2 and 3 give 11 and
            ' stop the run with message 47749.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47749)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' bigRamOK rejected the size from getBufferDimension, so _allowOverwrite now
                ' decides between continuing in limited mode and stopping with message 47179.
                If _allowOverwrite = True Then
                    ' This shared flag is read after the operation to route the result through
                    ' Materializer.BufferToOutput. No function in this file sets it back to False,
                    ' so it stays True for later calls in the same process.
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(47179)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' Validate is reached only after the licence and memory checks pass, so
                ' sErrorMessage is still empty when it is passed in here.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                ' The start message is reported with the (getErrMessage) function name and the
                ' True flag, like the success and failure messages that follow.
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' rasterErase receives the still-open source dataset and the opened polygon layer.
                ' A Nothing result is handled below as a failure with status 1.
                ioBandDest = RasterOperations.rasterErase(ioBandSource, sRasterOut, eraseLayer)

                ' The source dataset is closed right after the operation, whatever its result. The
                ' Finally block later calls Close on the same object.
                ioBandSource.CloseDataset()
                If Not (ioBandDest Is Nothing) Then
                    If AppConstants._isLimited = True Then
                        ' BufferToOutput runs before CloseDataset, so it acts on a destination
                        ' that is still open.
                        Materializer.BufferToOutput(ioBandDest)
                    End If
                    ioBandDest.CloseDataset()

                    ' The log records the erase layer name in the last argument and leaves the
                    ' parameter argument empty.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", eraseLayerName)
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    ' Message 47241, with an empty function name, ends the report on both the
                    ' success and the failure paths.
                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' All earlier checks passed on this path, so sErrorMessage holds only what
                    ' OutputValidator.Validate left in it. It may be empty.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Reached when the licence, memory or output-validation step cleared
                ' keepOnRunning. sErrorMessage then carries whatever text the step that stopped
                ' the run left in it.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If


        Catch ex As Exception

            ' Any exception, including one from the RasterFile constructor or the layer open, ends
            ' here. It returns 1000098, which callers can tell apart from the 1 used for checked
            ' failures.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Runs on every exit, including the early Return 1 branches, so the source and the
            ' layer's data source are released even when a later check fails.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()
            If eraseLayer IsNot Nothing Then eraseLayer.DataSource.Dispose()

            ' The stopwatch stops before GC.Collect, so the forced collection is not part of the
            ' printed milliseconds.
            timer.Stop()
            GC.Collect()
            ' Debug.Print output appears only in builds that define DEBUG.
            Debug.Print("EraseRasterWithPolygons " & timer.ElapsedMilliseconds)

        End Try

    End Function


    ''' <summary>
    ''' Follows the same steps as EraseRasterWithPolygons but takes no vector layer. filterSize must
    ''' be 3 or 5, is checked after the output-exists test, is passed to rasterSmooth and is logged
    ''' as text. Licence and memory failures use messages 47138 and 49116.
    ''' </summary>
    Public Function SmoothRaster(sRasterIn As String, sRasterOut As String, filterSize As Integer) As Integer

        Dim sFunctionName As String = "Function SmoothRaster: "
        Dim sErrFuncName As String = "Function SmoothRaster (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean


        Dim timer As New System.Diagnostics.Stopwatch

        Dim ioBandSource As RasterFile = Nothing
        Try
            timer.Reset()
            timer.Start()

            ' The input is opened first. Every later Return passes through Finally, which closes
            ' it.
            ioBandSource = New RasterFile(sRasterIn)

            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            'Check if already exists
            If RasterFile.CheckExists(sRasterOut) Then
                ' Refused before filterSize is examined, so an existing output is reported even
                ' when the filter size is also invalid.
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1

            End If

            ' And here evaluates both comparisons, which gives the same result as AndAlso for
            ' plain tests. For example, 4 fails both tests and is rejected, while 5 fails only the
            ' first and passes.
            If (filterSize <> 3) And (filterSize <> 5) Then                    'error size filter
                sReport = ResourceLoader.GetString(53539) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            LicenseManager.Verify()

            ' Same three-entry sum as in the other functions. The message chosen on failure is
            ' 47138.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47138)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' When memory is short, the function continues only if _allowOverwrite is True,
                ' and then in limited mode. Otherwise it stops with message 49116.
                If _allowOverwrite = True Then
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(49116)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' sErrorMessage is still empty on entry here, because the earlier branches that
                ' fill it also clear keepOnRunning.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' By this point filterSize can only be 3 or 5.
                ioBandDest = RasterOperations.rasterSmooth(ioBandSource, sRasterOut, filterSize)

                ' The source is closed whether or not rasterSmooth returned a destination.
                ioBandSource.CloseDataset()
                If Not (ioBandDest Is Nothing) Then
                    If AppConstants._isLimited = True Then
                        ' Limited mode sends the result through BufferToOutput before the
                        ' destination is closed.
                        Materializer.BufferToOutput(ioBandDest)
                    End If
                    ioBandDest.CloseDataset()

                    ' filterSize goes in the parameter argument as text, and the last argument is
                    ' left empty.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), filterSize.ToString, "")
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' A Nothing destination is reported with the same prefix as a failed check,
                    ' followed by whatever text sErrorMessage holds.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Failure path for the licence, memory and output-validation checks.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If

        Catch ex As Exception

            ' Exceptions return 1000098 rather than 1.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Only the source needs releasing here. The destination is either closed in the
            ' success branch or was never created.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()

            timer.Stop()
            ' Timing and collection happen on every exit, including the early returns.
            GC.Collect()
            Debug.Print("SmoothRaster " & timer.ElapsedMilliseconds)

        End Try

    End Function


    ''' <summary>
    ''' Takes only input and output paths. After the shared checks it calls rasterInvert with no
    ''' extra parameters, and it logs both parameter arguments empty.
    ''' </summary>
    Public Function InvertRaster(sRasterIn As String, sRasterOut As String) As Integer

        Dim sFunctionName As String = "Function InvertRaster: "
        Dim sErrFuncName As String = "Function InvertRaster (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean

        Dim timer As New System.Diagnostics.Stopwatch

        Dim ioBandSource As RasterFile = Nothing
        Try
            timer.Reset()
            timer.Start()

            ' As in the other functions, a failed open surfaces as an exception caught below.
            ioBandSource = New RasterFile(sRasterIn)

            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            'Check if already exists
            If RasterFile.CheckExists(sRasterOut) Then
                ' An existing output is refused before any licence check runs.
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1

            End If

            LicenseManager.Verify()

            ' The run continues only when 2 * entry 5 + entry 2 + entry 9 equals 10. Otherwise it
            ' stops with message 47138.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47138)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' Limited mode needs _allowOverwrite to be True. Without it, the memory shortfall
                ' stops the run with message 49116.
                If _allowOverwrite = True Then
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(49116)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' Validate decides the last go or stop before the operation, and any text it
                ' leaves in sErrorMessage appears in the failure report.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' rasterInvert gets the open source and the output path only.
                ioBandDest = RasterOperations.rasterInvert(ioBandSource, sRasterOut)

                ' Closing the source here comes before the destination check, so it happens on
                ' both outcomes.
                ioBandSource.CloseDataset()
                If Not (ioBandDest Is Nothing) Then
                    ' The shared limited-mode flag may have been set by an earlier call, not only
                    ' by this one.
                    If AppConstants._isLimited = True Then
                        Materializer.BufferToOutput(ioBandDest)
                    End If
                    ioBandDest.CloseDataset()

                    ' Both parameter arguments are empty because this operation takes no options.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", "")
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' Status 1 for a Nothing destination, with the same closing message as a
                    ' failed check.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Reached when the licence, memory or output-validation step cleared
                ' keepOnRunning.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If

        Catch ex As Exception

            ' Caught exceptions are reported with message 13527 and the exception text.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Releases the source on every path out of the Try.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()

            timer.Stop()
            GC.Collect()
            Debug.Print("InvertRaster " & timer.ElapsedMilliseconds)

        End Try

    End Function

    ''' <summary>
    ''' Matches InvertRaster except for one extra gate. The input's GDAL DataType must be listed in
    ''' AppConstants._supportedDataTypes, and this is checked before the output-exists test and
    ''' before any licence work.
    ''' </summary>
    Public Function CleanRasterBoundaries(sRasterIn As String, sRasterOut As String) As Integer

        Dim sFunctionName As String = "Function CleanRasterBoundaries: "
        Dim sErrFuncName As String = "Function CleanRasterBoundaries (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean

        Dim timer As New System.Diagnostics.Stopwatch

        Dim ioBandSource As RasterFile = Nothing
        Try
            timer.Reset()
            timer.Start()

            ioBandSource = New RasterFile(sRasterIn)


            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            Dim bandType As OSGeo.GDAL.DataType
            ' The type is read from the opened source, so this check needs a successful open.
            bandType = ioBandSource.DataType

            ' An unsupported type ends the call with message 53848 and status 1. The Finally block
            ' still closes the source.
            If Not AppConstants._supportedDataTypes.Contains(bandType) Then
                sReport = ResourceLoader.GetString(53848) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            'Check if already exists
            If RasterFile.CheckExists(sRasterOut) Then
                ' An existing output is refused only after the data-type gate has passed.
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            LicenseManager.Verify()

            ' Same three-entry sum test, with message 47138 on failure.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47138)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' Limited mode is entered only when _allowOverwrite is True.
                If _allowOverwrite = True Then
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(49116)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' Output validation runs only when the licence and memory checks passed.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' rasterCleanBoundaries receives the open source and the output path, with no
                ' other options.
                ioBandDest = RasterOperations.rasterCleanBoundaries(ioBandSource, sRasterOut)

                ' The source is released right after the operation, before the result is examined.
                ioBandSource.CloseDataset()

                If Not (ioBandDest Is Nothing) Then
                    If AppConstants._isLimited = True Then
                        ' In limited mode, the result goes through BufferToOutput before
                        ' CloseDataset.
                        Materializer.BufferToOutput(ioBandDest)

                    End If
                    ioBandDest.CloseDataset()

                    ' Both parameter arguments are logged empty.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", "")
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' A Nothing destination is reported as a failure with status 1.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Failure path for the licence, memory and output-validation checks.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If

        Catch ex As Exception

            ' Exceptions are mapped to status 1000098.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Closes the source on every exit path.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()

            timer.Stop()
            GC.Collect()
            Debug.Print("CleanRasterBoundaries " & timer.ElapsedMilliseconds)

        End Try


    End Function

    ''' <summary>
    ''' Follows the same steps as InvertRaster but adds sType. This function does not inspect sType;
    ''' it passes it to rasterChangeType and logs it in the parameter argument. Licence and memory
    ''' failures use messages 47749 and 47179.
    ''' </summary>
    Public Function ChangeRasterType(sRasterIn As String, sRasterOut As String, sType As String) As Integer

        Dim sFunctionName As String = "Function ChangeRasterType: "
        Dim sErrFuncName As String = "Function ChangeRasterType (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean

        Dim timer As New System.Diagnostics.Stopwatch

        Dim ioBandSource As RasterFile = Nothing
        Try
            timer.Reset()
            timer.Start()

            ' The input is opened before any argument checks. An open failure becomes an exception
            ' returning 1000098.
            ioBandSource = New RasterFile(sRasterIn)

            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            'Check if already exists
            If RasterFile.CheckExists(sRasterOut) Then
                ' An existing output ends the call before sType or the licence is considered.
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1

            End If

            LicenseManager.Verify()

            ' The run continues only when 2 * entry 5 + entry 2 + entry 9 equals 10. Otherwise it
            ' stops with message 47749.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47749)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' A memory shortfall is tolerated only in limited mode, which needs
                ' _allowOverwrite to be True. Otherwise the run stops with message 47179.
                If _allowOverwrite = True Then
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(47179)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' Validate gives the final go or stop before the type change.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' sType reaches rasterChangeType exactly as the caller passed it.
                ioBandDest = RasterOperations.rasterChangeType(ioBandSource, sRasterOut, sType)

                ' The source is closed on both outcomes before the destination is tested.
                ioBandSource.CloseDataset()
                If Not (ioBandDest Is Nothing) Then
                    If AppConstants._isLimited = True Then
                        ' BufferToOutput runs while the destination is still open.
                        Materializer.BufferToOutput(ioBandDest)
                    End If
                    ioBandDest.CloseDataset()

                    ' sType is recorded in the parameter argument of the log.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), sType, "")
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' A Nothing destination returns 1 and is reported with whatever text
                    ' sErrorMessage holds.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Failure path for the licence, memory and output-validation checks.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If

        Catch ex As Exception

            ' Exceptions return 1000098.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Releases the source on every exit path.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()

            timer.Stop()
            GC.Collect()
            Debug.Print("ChangeRasterType " & timer.ElapsedMilliseconds)

        End Try


    End Function

    ''' <summary>
    ''' Reprojects the input using a reference layer opened with LayerInfo.Open. It reads the
    ''' layer's SpatialReference and FilePath and passes both to rasterProject. The output-exists
    ''' check comes before the reference layer is opened, so a refused output never touches the
    ''' reference.
    ''' </summary>
    Public Function ProjectRaster(sRasterIn As String, sRasterOut As String, sRefLayerName As String) As Integer

        Dim sFunctionName As String = "Function ProjectRaster: "
        Dim sErrFuncName As String = "Function ProjectRaster (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean

        Dim timer As New System.Diagnostics.Stopwatch

        Dim ioBandSource As RasterFile = Nothing
        Try
            timer.Reset()
            timer.Start()

            ' The input is opened first, and the Finally block closes it on every exit.
            ioBandSource = New RasterFile(sRasterIn)

            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            ' An existing output is refused before the reference layer is opened.
            If RasterFile.CheckExists(sRasterOut) Then
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            Dim refLayer As LayerInfo = LayerInfo.Open(sRefLayerName)

            Dim theExtent As BoundingBox = Nothing
            ' A Nothing layer leaves theExtent as Nothing, which the next check turns into status
            ' 1. That is why refLayer can be used below without a null test.
            If refLayer IsNot Nothing Then theExtent = refLayer.Bounds

            ' A reference layer that is not found, or has no bounds, stops the run. The extent is
            ' used only for this check and is not passed on.
            If theExtent Is Nothing Then
                sReport = ResourceLoader.GetString(54153) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            ' Both values are read before the licence checks. They are used only if the run
            ' reaches rasterProject.
            Dim spatRef As OSGeo.OSR.SpatialReference = refLayer.SpatialReference
            Dim sRefPath As String = refLayer.FilePath

            LicenseManager.Verify()

            ' Same three-entry sum test, with message 47749 on failure.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47749)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' A memory shortfall continues only in limited mode, when _allowOverwrite is True.
                If _allowOverwrite = True Then
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(47179)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' Validate gives the final go or stop before the projection.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' rasterProject receives the reference layer's spatial reference and its file
                ' path, not its bounds.
                ioBandDest = RasterOperations.rasterProject(ioBandSource, sRasterOut, spatRef, sRefPath)

                ' The source is closed before the destination is tested, on both outcomes.
                ioBandSource.CloseDataset()

                If Not (ioBandDest Is Nothing) Then

                    If AppConstants._isLimited = True Then
                        ' In limited mode, the result is buffered out before CloseDataset.
                        Materializer.BufferToOutput(ioBandDest)
                    End If
                    ioBandDest.CloseDataset()

                    ' The reference layer name is logged in the last argument.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", sRefLayerName)
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' A Nothing destination returns 1.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Failure path for the licence, memory and output-validation checks.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If

        Catch ex As Exception

            ' Exceptions return 1000098.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Only the source is closed here.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()

            timer.Stop()
            GC.Collect()
            Debug.Print("ProjectRaster " & timer.ElapsedMilliseconds)

        End Try

    End Function

    ''' <summary>
    ''' Optional arguments choose the output extent and the sampling method. The first letter of
    ''' parExtentFrom, upper-cased, is compared with resource strings 10553, 54343 and 10568. These
    ''' select, in turn, the input raster's own bounds, the bounds of the dataset named by
    ''' sExtentDataset, or the four env coordinates. outCellSize is passed on without any check
    ''' here.
    ''' </summary>
    Public Function ResampleRaster(sRasterIn As String, sRasterOut As String, outCellSize As Double,
                                   Optional parExtentFrom As String = "",
                        Optional sExtentDataset As String = "", Optional envXmin As Double = 0, Optional envXmax As Double = 0,
                   Optional envYmin As Double = 0, Optional envYmax As Double = 0, Optional sMethod As String = "NEAREST") As Integer


        Dim sFunctionName As String = "Function ResampleRaster: "
        Dim sErrFuncName As String = "Function ResampleRaster (getErrMessage): "
        Dim sReport As String
        Dim sErrorMessage As String = String.Empty
        Dim keepOnRunning As Boolean
        Dim bLicense As Boolean


        Dim timer As New System.Diagnostics.Stopwatch

        Dim ioBandSource As RasterFile = Nothing
        Try
            timer.Reset()
            timer.Start()

            Dim resampleAlg As RasterResampleFunction

            ' Matching ignores case, so "bilinear" selects Bilinear in the same way as "BILINEAR".
            Select Case UCase(sMethod)
                Case "NEAREST"
                    resampleAlg = RasterResampleFunction.NearestNeighbor
                Case "BILINEAR"
                    resampleAlg = RasterResampleFunction.Bilinear
            End Select

            ' The source is opened after the method is chosen. Its bounds and spatial reference
            ' are used later for the extent.
            ioBandSource = New RasterFile(sRasterIn)

            If ioBandSource Is Nothing Then
                sReport = ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            'Check if already exists
            If RasterFile.CheckExists(sRasterOut) Then
                ' An existing output is refused before the licence and extent work.
                sReport = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                Return 1
            End If

            LicenseManager.Verify()

            ' Same three-entry sum test, with message 47138 on failure.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bLicense = LicenseManager.CheckFeature(ResourceLoader.GetString(11074))
                sErrorMessage = ResourceLoader.GetString(47138)
                keepOnRunning = False
            ElseIf LicenseSupport.bigRamOK(LicenseSupport.getBufferDimension()) = False Then
                ' Limited mode is entered only when _allowOverwrite is True. Otherwise the run
                ' stops with message 49116.
                If _allowOverwrite = True Then
                    AppConstants._isLimited = True
                    keepOnRunning = True
                Else
                    sErrorMessage = ResourceLoader.GetString(49116)
                    keepOnRunning = False
                End If
            Else
                keepOnRunning = True
            End If

            ' Configura gli output
            If (keepOnRunning) Then

                ' Validate runs only if the licence and memory checks passed.
                If OutputValidator.Validate(sRasterOut, sErrorMessage) Then
                    keepOnRunning = True
                Else
                    keepOnRunning = False
                End If

            End If

            ' The extent is worked out only after the licence, memory and output setup checks, and
            ' it runs even when keepOnRunning is already False. A Return 1 from the branches below
            ' therefore comes after those checks, and it skips the failure report.
            Dim extentOut As BoundingBox = ioBandSource.GetBounds()

            Dim envExtent As BoundingBox
            ' envExtent is still Nothing if sExtentFrom matches none of the three cases, and it
            ' then reaches rasterResample as Nothing.
            envExtent = Nothing

            ' Only the first character counts. For example, "abc" gives "A", and the If below
            ' assigns the same value again when parExtentFrom is not empty.
            Dim sExtentFrom As String = Left(parExtentFrom, 1).ToUpper()

            If Not parExtentFrom = String.Empty Then
                sExtentFrom = Left(parExtentFrom, 1).ToUpper()
            Else
                ' An empty parExtentFrom falls back to resource 10553, which selects the input
                ' raster's own bounds in the Select below.
                sExtentFrom = ResourceLoader.GetString(10553)
            End If
            ' Each case compares against a resource string, so the letters accepted depend on the
            ' loaded resources. The first matching case wins.
            Select Case sExtentFrom
                Case ResourceLoader.GetString(10553)
                    envExtent = extentOut
                Case ResourceLoader.GetString(54343)
                    ' A dataset that fails to open leaves envExtent as Nothing, and the run
                    ' continues.
                    Dim refLayer As LayerInfo = LayerInfo.Open(sExtentDataset)

                    If refLayer IsNot Nothing Then
                        envExtent = refLayer.Bounds
                        Dim spatRef As OSGeo.OSR.SpatialReference
                        spatRef = refLayer.SpatialReference

                        Dim transf As OSGeo.OSR.CoordinateTransformation = Nothing

                        ' When IsSameReference returns False, the reference bounds are projected
                        ' with transf into the raster's reference. False with no transform stops
                        ' the run. True leaves the bounds as they are.
                        Dim bSameReference As Boolean = CoordinateMatcher.IsSameReference(spatRef, ioBandSource.SpatialReference, transf)

                        If Not bSameReference Then

                            If transf Is Nothing Then
                                sReport = ResourceLoader.GetString(20380) & Win32Helper.GetLineBreak()
                                Win32Helper.ReportMessage(sReport, sFunctionName, False)
                                Return 1
                            Else
                                ' The projected box replaces the bounds read from refLayer, so the
                                ' extent is expressed in the raster's reference.
                                envExtent = envExtent.ProjectExtent(transf)
                            End If

                        End If

                    End If

                Case ResourceLoader.GetString(10568)
                    ' All four coordinates at zero, which are the defaults of the optional
                    ' arguments, count as no extent supplied. For example, omitting every env
                    ' argument stops the run here with message 52378.
                    If envXmin = 0 And envXmax = 0 And envYmin = 0 And envYmax = 0 Then
                        sReport = ResourceLoader.GetString(52378) & Win32Helper.GetLineBreak()
                        Win32Helper.ReportMessage(sReport, sFunctionName, False)
                        Return 1
                    End If

                    ' Or evaluates both sides. A box with envXmin 10 and envXmax 10 has zero width
                    ' and is rejected, as is one with envYmax 5 below envYmin 8.
                    If envXmax <= envXmin Or envYmax <= envYmin Then
                        sReport = ResourceLoader.GetString(52378) & Win32Helper.GetLineBreak()
                        Win32Helper.ReportMessage(sReport, sFunctionName, False)
                        Return 1
                    End If

                    ' The coordinates are passed in the order xmin, xmax, ymin, ymax.
                    envExtent = New BoundingBox(envXmin, envXmax, envYmin, envYmax)

            End Select

            Dim ioBandDest As RasterFile

            If keepOnRunning Then
                sReport = ResourceLoader.GetString(47202)
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                ' rasterResample receives the cell size, the chosen extent (which may be Nothing)
                ' and the algorithm selected from sMethod.
                ioBandDest = RasterOperations.rasterResample(ioBandSource, sRasterOut, outCellSize, envExtent, resampleAlg)

                ' The source is closed before the destination is tested, on both outcomes.
                ioBandSource.CloseDataset()
                If Not (ioBandDest Is Nothing) Then
                    If AppConstants._isLimited = True Then
                        ' In limited mode, the result is buffered out before CloseDataset.
                        Materializer.BufferToOutput(ioBandDest)
                    End If
                    ioBandDest.CloseDataset()

                    ' The parameter argument joins outCellSize, resource 10584 and the raw
                    ' parExtentFrom, in that order. For example, 30 and "abc" give "30", then that
                    ' resource string, then "abc". sExtentDataset goes in the last argument.
                    Win32Helper.LogCommand(sFunctionName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), outCellSize.ToString & ResourceLoader.GetString(10584) & parExtentFrom, sExtentDataset)
                    sReport = ResourceLoader.GetString(47222)
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 0
                Else
                    ' A Nothing destination returns 1, with whatever text sErrorMessage holds.
                    sReport = ResourceLoader.GetString(47332) & sErrorMessage
                    Win32Helper.ReportMessage(sReport, sErrFuncName, True)

                    sReport = ResourceLoader.GetString(47241)
                    Win32Helper.ReportMessage(sReport, "", False)

                    Return 1
                End If

            Else
                ' Reached when the licence, memory or output-validation step cleared keepOnRunning
                ' and the extent branches did not return first.
                sReport = ResourceLoader.GetString(47332) & sErrorMessage
                Win32Helper.ReportMessage(sReport, sErrFuncName, True)
                sReport = ResourceLoader.GetString(47241)
                Win32Helper.ReportMessage(sReport, "", False)

                Return 1
            End If

        Catch ex As Exception

            ' Exceptions, including any thrown while the extent is projected, return 1000098.
            sReport = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ReportMessage(sReport, sErrFuncName, False)
            Return 1000098


        Finally
            ' Closes the source on every exit, including the Return 1 branches inside the extent
            ' selection.
            If ioBandSource IsNot Nothing Then ioBandSource.Close()

            timer.Stop()
            ' The collection runs after the stopwatch has stopped, so the printed time leaves it
            ' out.
            GC.Collect()
            Debug.Print("ResampleRaster " & timer.ElapsedMilliseconds)

        End Try

    End Function


End Class
End Namespace
