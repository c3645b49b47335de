Imports OSGeo.OGR
Imports OSGeo.OSR
Imports OSGeo.GDAL
Imports System.IO
Imports GeoData


Namespace PelmeVik
Partial Public Class PrivoViaRun


    ''' <summary>
    ''' Returns 0 when the output raster is written, 1 when a check fails or no output is produced,
    ''' and 1000098 when an exception is caught. dThreshhold is passed to the work only when a D8
    ''' raster is given, but it is logged in both cases.
    ''' </summary>
    Public Function FlowAccumulationDinf(ByVal sRasterIn As String, ByVal sRasterOut As String,
                                Optional ByVal dThreshhold As Integer = 0, Optional ByVal sRasterD8 As String = "") As Integer
        ' sFunc captions the early check messages and is the first argument to LogOperation.
        ' sTitle captions the progress, result and exception messages. The checks run in a fixed
        ' order, and the first one that fails returns 1: input raster, output path, D8 raster
        ' (reference, then grid), licence, then output validation.
        Dim sFunc As String = "FlowAccumulationDinf"
        Dim sTitle As String = "Flow Accumulation Dinf"
        Dim sErrMsg As String = String.Empty
        ' bMemExceed starts False by VB default. Each branch of the licence checks below assigns
        ' it before it is first read, so no run carries a value over from an earlier call.
        Dim bMemExceed As Boolean
        ' The stopwatch covers the whole call, including the early validation returns, because it
        ' is only stopped and printed in Finally.
        Dim oStopWatch As New Stopwatch
        ' Both rasters are declared outside Try and start as Nothing, so Finally can tell which
        ' ones were actually opened before an exception or early return.
        Dim inRaster As RasterFile = Nothing
        Dim d8Raster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            ' If the RasterFile constructor throws, control goes to Catch and returns 1000098.
            ' inRaster is still Nothing then, so Finally skips its Close.
            inRaster = New RasterFile(sRasterIn)
            If (inRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(52820) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' An existing output path stops the tool before the D8 raster is opened or any licence
            ' check runs. Finally still closes inRaster.
            If (RasterFile.Exists(sRasterOut)) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            'Check spatial reference
            ' An empty path means no D8 raster, and the work goes through
            ' AngleTables.FlowAccumulationDinf without the threshold. Any other path is opened and
            ' compared with the input before AngleTables.FlowAccumulationDinfWithD8 is used.
            If (sRasterD8 = String.Empty) Then
                ' Keeping d8Raster Nothing is what later selects AngleTables.FlowAccumulationDinf
                ' over the D8 variant.
                d8Raster = Nothing
            Else
                ' d8Raster is assigned before it is compared, so every early Return below still
                ' reaches the Close in Finally.
                d8Raster = New RasterFile(sRasterD8)
                Dim sr1 As SpatialReference = inRaster.SpatialReference
                Dim sr2 As SpatialReference = d8Raster.SpatialReference
                Dim tx As CoordinateTransformation = Nothing
                ' Only the Boolean result decides the outcome here. The comparison uses the two
                ' rasters' own SpatialReference values, read just above.
                Dim bSameReference As Boolean = CoordinateMatcher.IsSameReference(sr1, sr2, tx)
                ' A False result from IsSameReference rejects the pair before any output is created.
                If Not bSameReference Then
                    Dim sRoutine As String
                    sRoutine = ResourceLoader.hu(59770) + Win32Helper.GetLineBreak()
                    Win32Helper.ShowMessage(sRoutine, sFunc, False)
                    Return 1
                End If
                ' The origin and pixel sizes are compared with plain =, without any tolerance. For
                ' example, OriginX 500000.0 against 500000.0000001 counts as a mismatch and
                ' returns 1 with the hu(59900) text.
                If Not (inRaster.OriginX = d8Raster.OriginX AndAlso inRaster.OriginY = d8Raster.OriginY AndAlso
                        inRaster.PixelWidth = d8Raster.PixelWidth AndAlso inRaster.PixelHeight = d8Raster.PixelHeight) Then
                    Dim sRoutine As String
                    sRoutine = ResourceLoader.hu(59900) + Win32Helper.GetLineBreak()
                    Win32Helper.ShowMessage(sRoutine, sFunc, False)
                    Return 1
                End If
            End If

            ' Called before the _secondaryIndexes sum below is tested. When the sum is not 10, xw
            ' is called and the run stops with message 47138.
            LicenseManager.xx()
            ' bMemExceed is the go-ahead flag: the tool runs only if it is still True after the
            ' licence checks and the output validation. Every branch sets sErrMsg when it sets the
            ' flag False, except the path through OutputValidator.Validate.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                ' This replaces the empty sErrMsg, so the final failure message built from
                ' hu(47332) + sErrMsg carries the hu(47138) text after it.
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                ' There are three outcomes. If aam returns True, the tool runs with no limit. If
                ' aam returns False and the class's _allowOverwrite is True, it runs in limited
                ' mode. If both are False, it stops with "Administrator Rights".
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        ' _isLimited is shared and this class only ever sets it True. Once one
                        ' tool sets it, later runs in the same process also take the
                        ' Materializer.Materialize path, whatever their own checks found.
                        AppConstants._isLimited = True
                        ' The limited path sets bMemExceed True exactly like the full path. The
                        ' difference only shows later, where _isLimited decides whether
                        ' Materializer.Materialize is called.
                        bMemExceed = True
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    ' The full path leaves _isLimited untouched. If an earlier run set it, it
                    ' stays True here.
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                ' Runs only after the licence checks pass. A False result stops the run, and the
                ' message logged is whatever sErrMsg holds at that point.
                Dim bret As Boolean = OutputValidator.Validate(sRasterOut, sErrMsg)
                ' The If/Else has the same effect as assigning bret to bMemExceed. When the
                ' licence checks already failed, this block is skipped and bMemExceed stays False.
                If (bret) Then
                    bMemExceed = True
                Else
                    bMemExceed = False
                End If
            End If
            If (bMemExceed) Then
                Dim sRoutine As String
                ' The hu(47202) text is shown with sTitle and True before the work starts. The
                ' completion texts use the same True flag, while the check failures and the
                ' trailing hu(47241) line pass False.
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outRaster As RasterFile
                ' d8Raster is Nothing exactly when sRasterD8 was empty, because a non-empty path
                ' either opens a raster or throws into Catch. So this branch follows the caller's
                ' argument.
                If (d8Raster Is Nothing) Then
                    outRaster = AngleTables.FlowAccumulationDinf(inRaster, sRasterOut)
                Else
                    ' dThreshhold is an Integer and is passed as given. It defaults to 0 when the
                    ' caller omits it, and no range check is made here.
                    outRaster = AngleTables.FlowAccumulationDinfWithD8(inRaster, sRasterOut, dThreshhold, d8Raster)
                End If

                ' The input is closed before the result is checked, so this happens whether or not
                ' an output was produced.
                inRaster.Close()
                If (outRaster IsNot Nothing) Then
                    ' In limited mode the output goes through Materializer.Materialize before
                    ' outRaster.Close, so that step sees the raster still open.
                    If (AppConstants._isLimited) Then
                        Materializer.Materialize(outRaster)
                    End If
                    ' outRaster is closed before LogOperation and the completion messages. The log
                    ' entry is therefore written only after the output file has been released.
                    outRaster.Close()
                    ' The log arguments are the function name, input path, output path, hu(47213),
                    ' the threshold as text and the D8 path. For a call with no threshold and no
                    ' D8 raster, the last two are "0" and "".
                    Win32Helper.LogOperation(sFunc, sRasterIn, sRasterOut, ResourceLoader.hu(47213), dThreshhold.ToString, sRasterD8)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    ' Returning from inside Try still runs Finally. There, inRaster is not
                    ' Nothing, so Close is called on it a second time after the explicit Close
                    ' above.
                    Return 0
                Else
                    ' sErrMsg can still be empty here, because the licence checks passed; the
                    ' logged message is then message 47332 alone.
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    ' This is the only failure message in this block that is shown with sTitle and
                    ' True, matching the successful run. The early check failures use sFunc and
                    ' False.
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                ' sErrMsg holds whichever reason stopped the run: the hu(47138) text,
                ' "Administrator Rights", or whatever OutputValidator.Validate left in it.
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            ' The exception text follows the hu(13527) text. It is shown under sTitle rather than
            ' sFunc, unlike the early check messages.
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            ' The distinct code 1000098 lets callers tell a caught exception apart from an
            ' ordinary failed check, which returns 1.
            Return 1000098
        Finally
            ' The input raster is closed first, then the D8 raster. Each is skipped when it is
            ' still Nothing, for example when sRasterD8 was empty or its constructor threw.
            If inRaster IsNot Nothing Then inRaster.Close()
            If d8Raster IsNot Nothing Then d8Raster.Close()
            ' The stopwatch is stopped before System.GC.Collect, so the forced collection is not
            ' part of the printed time.
            oStopWatch.Stop()
            ' The Finally block runs on every return above, including the early validation
            ' failures, so timing is printed and a collection is forced each time.
            System.GC.Collect()
            ' Debug.Print belongs to System.Diagnostics.Debug, whose calls are compiled only in
            ' DEBUG builds. Release builds print nothing here.
            Debug.Print("Flow Acc Dinf Time: " & oStopWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the outlet feature output is written, 1 on a failed check or empty result,
    ''' and 1000098 on a caught exception. Instead of setting _isLimited, the limited path caps the
    ''' raster size.
    ''' </summary>
    Public Function ExtractOutlets(ByVal sRasterIn As String, ByVal sOutFeatureName As String) As Integer
        ' The order of steps follows FlowAccumulationDinf: open the input, check the output name,
        ' then the licence checks, then the work. There is no OutputValidator.Validate step here,
        ' and the output is a feature layer checked with OgrLayerInfo.Exists rather than a raster.
        Dim sFunc As String = "ExtractOutlets"
        Dim sTitle As String = "Extract Outlets"
        Dim sErrMsg As String = String.Empty
        Dim bMemExceed As Boolean
        Dim oStopWatch As New Stopwatch
        Dim inRaster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            ' If the constructor throws, Catch returns 1000098 and Finally sees inRaster as
            ' Nothing.
            inRaster = New RasterFile(sRasterIn)
            If (inRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(52820) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' An existing output feature set named sOutFeatureName stops the tool before any
            ' licence check or work.
            If (OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.hu(2077))) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' The sum test and the aam test below match the other tools. Only the limited branch
            ' differs, and it measures the input raster instead of setting _isLimited.
            LicenseManager.xx()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                ' When aam returns True, no size limit applies, whatever the raster's dimensions.
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        ' With VB's default overflow checking, a product above 2,147,483,647
                        ' raises OverflowException. For example, 50000 x 50000 = 2,500,000,000
                        ' raises it, and the run returns 1000098 from the Catch block instead of
                        ' the memory message.
                        Dim iPixels As Integer = inRaster.Width * inRaster.Height
                        ' The limit applies only on the limited path. A raster of exactly
                        ' _maxFeatures pixels is still allowed.
                        If (iPixels > AppConstants._maxFeatures) Then
                            ' The message is the literal text, the limit as digits, then the
                            ' hu(56860) text. If _maxFeatures were 4,000,000, a 2500 x 2000 raster
                            ' (5,000,000 pixels) would stop here, while 2000 x 2000 (4,000,000)
                            ' would run.
                            sErrMsg = "Exceeded allowable memory usage of " + AppConstants._maxFeatures.ToString + ResourceLoader.hu(56860)
                            bMemExceed = False
                        Else
                            bMemExceed = True
                        End If
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    ' On this path _isLimited is not read or set anywhere in ExtractOutlets, so a
                    ' value left by another tool has no effect on this output.
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outFS As OgrLayerInfo
                ' FlowLookup.ExtractOutlets receives the still-open input raster and the output
                ' name. A Nothing result is the only failure signal this method checks.
                outFS = FlowLookup.ExtractOutlets(inRaster, sOutFeatureName)

                ' Released before outFS is checked, so this happens on both success and failure.
                inRaster.Close()
                ' Not (outFS Is Nothing) tests the same thing as outFS IsNot Nothing, which the
                ' raster tools use.
                If (Not (outFS Is Nothing)) Then
                    ' The layer belongs to its data source, so it is disposed first. Disposing the
                    ' OGR data source closes it and flushes the written features to the output.
                    outFS.Layer.Dispose()
                    outFS.DataSource.Dispose()
                    ' This tool has no parameter and no second input, so both trailing log
                    ' arguments are empty strings.
                    Win32Helper.LogOperation(sFunc, sRasterIn, sOutFeatureName, ResourceLoader.hu(47213), String.Empty, String.Empty)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 0
                Else
                    ' On this path sErrMsg is always String.Empty, because every branch that sets
                    ' bMemExceed True leaves it untouched. The message is therefore the hu(47332)
                    ' text alone.
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            Return 1000098
        Finally
            ' Only the input raster is released here. The output layer and data source are
            ' disposed only on the success path above.
            If inRaster IsNot Nothing Then inRaster.Close()
            oStopWatch.Stop()
            System.GC.Collect()
            ' Like the other tools, the time printed includes any early return, since the
            ' stopwatch is stopped only in Finally.
            Debug.Print("Extract Outlets Time: " & oStopWatch.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Returns 0, 1 or 1000098 like the other tools. iThreshhold goes to
    ''' FlowLookup.CreateStreamRaster unchanged and is logged as text.
    ''' </summary>
    Public Function CreateStreamRaster(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal iThreshhold As Integer) As Integer
        ' The sequence is the same as FlowAccumulationDinf without the D8 raster: input, output
        ' path, licence, OutputValidator.Validate, work, optional Materialize, log.
        Dim sFunc As String = "CreateStreamRaster"
        Dim sTitle As String = "Create Stream Raster"
        Dim sErrMsg As String = String.Empty
        Dim bMemExceed As Boolean
        Dim oStopWatch As New Stopwatch
        Dim inRaster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            ' The constructor either returns an object or throws, and a throw is reported through
            ' Catch with 1000098.
            inRaster = New RasterFile(sRasterIn)
            If (inRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(52820) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' The output path is checked before any licence test, so an existing output is
            ' reported even when the licence checks would fail.
            If (RasterFile.Exists(sRasterOut)) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            LicenseManager.xx()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        ' This sets the same shared _isLimited flag as FlowAccumulationDinf. After
                        ' it, every later raster tool that tests the flag in this process calls
                        ' Materializer.Materialize.
                        AppConstants._isLimited = True
                        bMemExceed = True
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                ' Validate runs only when the licence checks passed. Its result alone decides
                ' whether the work starts.
                Dim bret As Boolean = OutputValidator.Validate(sRasterOut, sErrMsg)
                If (bret) Then
                    bMemExceed = True
                Else
                    bMemExceed = False
                End If
            End If

            If (bMemExceed) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outRaster As RasterFile
                ' iThreshhold is passed without a range check. Zero or negative values reach
                ' FlowLookup.CreateStreamRaster unchanged.
                outRaster = FlowLookup.CreateStreamRaster(inRaster, sRasterOut, iThreshhold)
                inRaster.Close()
                If (outRaster IsNot Nothing) Then
                    If (AppConstants._isLimited) Then
                        ' Materialize is called with the output still open, and outRaster.Close
                        ' follows it. The order is the same as in the other raster tools.
                        Materializer.Materialize(outRaster)
                    End If
                    outRaster.Close()
                    ' The threshold is logged as its decimal text, so 100 becomes "100". The last
                    ' argument is empty because this tool has no second input.
                    Win32Helper.LogOperation(sFunc, sRasterIn, sRasterOut, ResourceLoader.hu(47213), iThreshhold.ToString, String.Empty)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 0
                Else
                    ' When the work returns Nothing, sErrMsg holds only what Validate may have
                    ' left in it, since the licence branches that allow the run set no text.
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            Return 1000098
        Finally
            ' inRaster was already closed on the paths that reached the work. Finally calls Close
            ' again whenever the variable is not Nothing.
            If inRaster IsNot Nothing Then inRaster.Close()
            oStopWatch.Stop()
            System.GC.Collect()
            Debug.Print("Create Stream Raster Time: " & oStopWatch.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Needs a stream raster and a direction raster. Both are opened and compared before the output
    ''' path is checked, so a mismatch is reported even when the output already exists.
    ''' </summary>
    Public Function StrahlerStreamOrder(ByVal streamRasterIn As String, ByVal dirRasterIn As String,
                                        ByVal sRasterOut As String) As Integer
        ' The checks run in this order: stream raster, direction raster, spatial reference, grid
        ' alignment, output existence, licence, then OutputValidator.Validate. Each failure
        ' returns 1 before the next check.
        Dim sFunc As String = "StrahlerStreamOrder"
        Dim sTitle As String = "Strahler Stream Order"
        Dim sErrMsg As String = String.Empty
        Dim bMemExceed As Boolean
        Dim oStopWatch As New Stopwatch
        Dim inStreamRaster As RasterFile = Nothing
        Dim inDirRaster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            inStreamRaster = New RasterFile(streamRasterIn)
            If (inStreamRaster Is Nothing) Then
                Dim sRoutine As String
                ' The stream raster's failure uses the hu(60370) text and the direction raster's
                ' uses hu(60465), so the message tells which input was refused.
                sRoutine = ResourceLoader.hu(60370) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' Opened only after the stream raster passes its check, so a bad stream path is
            ' reported first.
            inDirRaster = New RasterFile(dirRasterIn)
            If (inDirRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(60465) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            'Check spatial reference
            Dim sr1 As SpatialReference = inStreamRaster.SpatialReference
            Dim sr2 As SpatialReference = inDirRaster.SpatialReference
            Dim tx As CoordinateTransformation = Nothing
            ' The stream raster's reference is the first argument and the direction raster's the
            ' second. Only the Boolean result is used.
            Dim bSameReference As Boolean = CoordinateMatcher.IsSameReference(sr1, sr2, tx)
            If Not bSameReference Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(59770) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' The grid test needs the same origin and pixel size in both rasters, compared
            ' exactly. A half-pixel shift in either origin stops the tool with the hu(59900) text.
            If Not (inStreamRaster.OriginX = inDirRaster.OriginX AndAlso inStreamRaster.OriginY = inDirRaster.OriginY AndAlso
                    inStreamRaster.PixelWidth = inDirRaster.PixelWidth AndAlso inStreamRaster.PixelHeight = inDirRaster.PixelHeight) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(59900) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' The output raster must not exist yet. This check comes after the input comparison
            ' and before the licence checks.
            If (RasterFile.Exists(sRasterOut)) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' The licence sequence and its three outcomes are the same as in FlowAccumulationDinf.
            LicenseManager.xx()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        ' Setting the shared flag here also affects later runs of any tool in this
                        ' class that tests _isLimited.
                        AppConstants._isLimited = True
                        bMemExceed = True
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                ' A False result leaves sErrMsg as the detail appended to the hu(47332) text at
                ' the final failure message.
                Dim bret As Boolean = OutputValidator.Validate(sRasterOut, sErrMsg)
                If (bret) Then
                    bMemExceed = True
                Else
                    bMemExceed = False
                End If
            End If

            If (bMemExceed) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outRaster As RasterFile
                ' The stream raster is passed before the direction raster, matching
                ' FlowLookup.StrahlerStreamOrder's parameter order. Swapping them would hand the
                ' stream values to the direction parameter.
                outRaster = FlowLookup.StrahlerStreamOrder(inStreamRaster, inDirRaster, sRasterOut)
                ' Both inputs are closed before the result is checked, so this happens on both
                ' success and failure.
                inStreamRaster.Close()
                inDirRaster.Close()
                If (outRaster IsNot Nothing) Then
                    If (AppConstants._isLimited) Then
                        ' The output is materialized only when _isLimited is True, whether this
                        ' run or an earlier one set it.
                        Materializer.Materialize(outRaster)
                    End If
                    outRaster.Close()
                    ' The direction raster path goes in the last argument, and the parameter
                    ' argument is empty because this tool takes no threshold.
                    Win32Helper.LogOperation(sFunc, streamRasterIn, sRasterOut, ResourceLoader.hu(47213), String.Empty, dirRasterIn)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    ' Finally still runs after this Return and calls Close again on both inputs.
                    Return 0
                Else
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            Return 1000098
        Finally
            ' Both inputs are closed independently, so a direction raster that failed to open does
            ' not stop the stream raster from being closed.
            If inStreamRaster IsNot Nothing Then inStreamRaster.Close()
            If inDirRaster IsNot Nothing Then inDirRaster.Close()
            oStopWatch.Stop()
            System.GC.Collect()
            Debug.Print("Strahler Order Time: " & oStopWatch.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Same input rules and return codes as StrahlerStreamOrder, but the work is done by
    ''' FlowLookup.StreamLink.
    ''' </summary>
    Public Function StreamLink(ByVal streamRasterIn As String, ByVal dirRasterIn As String,
                                    ByVal sRasterOut As String) As Integer
        ' Apart from the work call and the names, the checks, licence handling, logging and return
        ' codes match StrahlerStreamOrder line for line.
        Dim sFunc As String = "StreamLink"
        Dim sTitle As String = "Stream Link"
        Dim sErrMsg As String = String.Empty
        Dim bMemExceed As Boolean
        Dim oStopWatch As New Stopwatch
        Dim inStreamRaster As RasterFile = Nothing
        Dim inDirRaster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            ' A constructor exception here skips every later check and returns 1000098 from Catch.
            inStreamRaster = New RasterFile(streamRasterIn)
            If (inStreamRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(60370) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' The direction raster is opened only after the stream raster is open. Finally closes
            ' whichever of the two was assigned.
            inDirRaster = New RasterFile(dirRasterIn)
            If (inDirRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(60465) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            'Check spatial reference
            Dim sr1 As SpatialReference = inStreamRaster.SpatialReference
            Dim sr2 As SpatialReference = inDirRaster.SpatialReference
            Dim tx As CoordinateTransformation = Nothing
            ' A reference mismatch returns 1 before the grid comparison, so only the first failing
            ' check is reported.
            Dim bSameReference As Boolean = CoordinateMatcher.IsSameReference(sr1, sr2, tx)
            If Not bSameReference Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(59770) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            If Not (inStreamRaster.OriginX = inDirRaster.OriginX AndAlso inStreamRaster.OriginY = inDirRaster.OriginY AndAlso
                    inStreamRaster.PixelWidth = inDirRaster.PixelWidth AndAlso inStreamRaster.PixelHeight = inDirRaster.PixelHeight) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(59900) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' This is a raster output, so it is checked with RasterFile.Exists rather than
            ' OgrLayerInfo.Exists.
            If (RasterFile.Exists(sRasterOut)) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' The licence sequence here matches StrahlerStreamOrder, including setting the shared
            ' _isLimited flag.
            LicenseManager.xx()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        AppConstants._isLimited = True
                        bMemExceed = True
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                ' Validate is skipped when the licence checks already set bMemExceed False, so a
                ' refused licence never touches the output path.
                Dim bret As Boolean = OutputValidator.Validate(sRasterOut, sErrMsg)
                If (bret) Then
                    bMemExceed = True
                Else
                    bMemExceed = False
                End If
            End If

            If (bMemExceed) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outRaster As RasterFile
                ' The inputs stay open until this call returns, and only then are they passed to
                ' Close.
                outRaster = FlowLookup.StreamLink(inStreamRaster, inDirRaster, sRasterOut)
                ' Both inputs are closed before the result is tested, so a failed run also
                ' releases them at this point.
                inStreamRaster.Close()
                inDirRaster.Close()
                If (outRaster IsNot Nothing) Then
                    If (AppConstants._isLimited) Then
                        ' Materialize sees the output raster before it is closed.
                        Materializer.Materialize(outRaster)
                    End If
                    outRaster.Close()
                    ' The direction raster path goes in the last log argument, as in
                    ' StrahlerStreamOrder, and the parameter slot is empty.
                    Win32Helper.LogOperation(sFunc, streamRasterIn, sRasterOut, ResourceLoader.hu(47213), String.Empty, dirRasterIn)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 0
                Else
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            Return 1000098
        Finally
            ' These Close calls repeat the ones after the work call whenever the run got that far.
            If inStreamRaster IsNot Nothing Then inStreamRaster.Close()
            If inDirRaster IsNot Nothing Then inDirRaster.Close()
            oStopWatch.Stop()
            System.GC.Collect()
            ' The printed time includes the licence checks and any early return, not just the
            ' stream link work.
            Debug.Print("Create Stream Link Time: " & oStopWatch.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' sNodeOut defaults to an empty string and is passed to FlowLookup.StreamRasterToFeatures
    ''' unchanged. Only sStreamOut is checked for an existing output.
    ''' </summary>
    Public Function StreamRasterToFeatures(ByVal streamRasterIn As String, ByVal dirRasterIn As String,
                                           ByVal sStreamOut As String, Optional ByVal sNodeOut As String = "") As Integer
        ' The inputs are checked as in StrahlerStreamOrder, but the output is a feature set, and
        ' the limited path caps the pixel count instead of setting _isLimited.
        Dim sFunc As String = "StreamRasterToFeatures"
        Dim sTitle As String = "Stream Raster to Feature"
        Dim sErrMsg As String = String.Empty
        Dim bMemExceed As Boolean
        Dim oStopWatch As New Stopwatch
        Dim inStreamRaster As RasterFile = Nothing
        Dim inDirRaster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            inStreamRaster = New RasterFile(streamRasterIn)
            If (inStreamRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(60370) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' The direction raster is opened even though only the stream raster's size is measured
            ' later. Its grid is still compared with the stream raster's.
            inDirRaster = New RasterFile(dirRasterIn)
            If (inDirRaster Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(60465) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            'Check spatial reference
            Dim sr1 As SpatialReference = inStreamRaster.SpatialReference
            Dim sr2 As SpatialReference = inDirRaster.SpatialReference
            Dim tx As CoordinateTransformation = Nothing
            ' A False result returns 1 before the output name is checked.
            Dim bSameReference As Boolean = CoordinateMatcher.IsSameReference(sr1, sr2, tx)
            If Not bSameReference Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(59770) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            If Not (inStreamRaster.OriginX = inDirRaster.OriginX AndAlso inStreamRaster.OriginY = inDirRaster.OriginY AndAlso
                    inStreamRaster.PixelWidth = inDirRaster.PixelWidth AndAlso inStreamRaster.PixelHeight = inDirRaster.PixelHeight) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(59900) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' Only sStreamOut is tested against existing layers. sNodeOut, empty or not, is not
            ' checked here.
            If (OgrLayerInfo.Exists(sStreamOut, ResourceLoader.hu(2077))) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If

            ' The licence sequence is the same as in ExtractOutlets, including the pixel cap on
            ' the limited path.
            LicenseManager.xx()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        ' Only the stream raster's size is counted against _maxFeatures, not the
                        ' direction raster's. The same overflow rule as in ExtractOutlets applies
                        ' to Width * Height.
                        Dim iPixels As Integer = inStreamRaster.Width * inStreamRaster.Height
                        ' If _maxFeatures were 1,000,000, a 1000 x 1000 stream raster would pass
                        ' and a 1001 x 1000 raster (1,001,000 pixels) would stop, whatever size
                        ' the direction raster has.
                        If (iPixels > AppConstants._maxFeatures) Then
                            sErrMsg = "Exceeded allowable memory usage of " + AppConstants._maxFeatures.ToString + ResourceLoader.hu(56860)
                            bMemExceed = False
                        Else
                            bMemExceed = True
                        End If
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outFS As OgrLayerInfo
                ' Both input rasters are closed after this call, whether or not it returned a
                ' result.
                outFS = FlowLookup.StreamRasterToFeatures(inStreamRaster, inDirRaster, sStreamOut, sNodeOut)
                inStreamRaster.Close()
                inDirRaster.Close()
                If (Not (outFS Is Nothing)) Then
                    ' The layer is disposed before its data source, as in ExtractOutlets. Only the
                    ' returned stream layer is disposed here.
                    outFS.Layer.Dispose()
                    outFS.DataSource.Dispose()
                    ' The direction raster path is logged as the extra input. sNodeOut does not
                    ' appear in the log.
                    Win32Helper.LogOperation(sFunc, streamRasterIn, sStreamOut, ResourceLoader.hu(47213), String.Empty, dirRasterIn)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 0
                Else
                    ' As in ExtractOutlets, no branch that allows the run sets sErrMsg, so this
                    ' message is the hu(47332) text alone.
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            Return 1000098
        Finally
            ' These Close calls repeat the explicit ones above whenever the work was reached.
            If inStreamRaster IsNot Nothing Then inStreamRaster.Close()
            If inDirRaster IsNot Nothing Then inDirRaster.Close()
            oStopWatch.Stop()
            System.GC.Collect()
            Debug.Print("Stream raster to Feature Time: " & oStopWatch.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' sOption and dDistance are passed to FlowLookup.SnapPourPoints unchanged. Returns 1 for a
    ''' missing or empty input layer, an existing output, or a failed run, and 1000098 on a caught
    ''' exception.
    ''' </summary>
    Public Function SnapPourPoints(ByVal sInFeatureName As String, ByVal sOutFeatureName As String, ByVal sInRasterName As String, ByVal sOption As String, ByVal dDistance As Double) As Integer
        ' The order of steps is: open the point layer, require at least one feature, check the
        ' output name, open the raster, run the licence checks with a pixel cap, then run the
        ' work. Unlike the raster tools, no input is closed before the result is checked.
        Dim sFunc As String = "SnapPourPoints"
        Dim sTitle As String = "Snap Pour Points"
        Dim sErrMsg As String = String.Empty
        Dim bMemExceed As Boolean
        Dim oStopWatch As New Stopwatch
        Dim infs As OgrLayerInfo = Nothing
        Dim sprRaster As RasterFile = Nothing
        Try
            oStopWatch.Reset()
            oStopWatch.Start()
            ' The second and third arguments passed to Open are String.Empty and False. A Nothing
            ' result returns 1 with the hu(46949) text, and Finally then skips the dispose.
            infs = OgrLayerInfo.Open(sInFeatureName, String.Empty, False)
            If (infs Is Nothing) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(46949) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            Dim lCnt As Long
            ' The argument 1 asks OGR to count features even when that needs a full scan. A layer
            ' with no features stops the tool before the raster is opened.
            lCnt = infs.Layer.GetFeatureCount(1)
            ' The count is a Long and only zero is refused. Any other value, including a negative
            ' one, lets the tool continue.
            If (lCnt = 0) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47018) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' The output name is checked before the raster is opened, so an existing output is
            ' reported even when sInRasterName is bad.
            If (OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.hu(2077))) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47091) + Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sRoutine, sFunc, False)
                Return 1
            End If
            ' The pixel limit on the limited path is measured on this raster, not on the point
            ' layer.
            sprRaster = New RasterFile(sInRasterName)

            ' This check sequence matches ExtractOutlets, but the pixel count is taken from
            ' sprRaster.
            LicenseManager.xx()
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
                Dim bLic As Boolean = LicenseManager.xw(ResourceLoader.hu(11074))
                sErrMsg = ResourceLoader.hu(47138)
                bMemExceed = False
            Else
                If Not (LicenseSupport.aam(LicenseSupport.zr())) Then
                    If (_allowOverwrite) Then
                        ' The same Integer overflow rule as in ExtractOutlets applies. A raster
                        ' over 2,147,483,647 pixels raises OverflowException and returns 1000098.
                        Dim iPixels As Integer = sprRaster.Width * sprRaster.Height
                        If (iPixels > AppConstants._maxFeatures) Then
                            sErrMsg = "Exceeded allowable memory usage of " + AppConstants._maxFeatures.ToString + ResourceLoader.hu(56860)
                            bMemExceed = False
                        Else
                            bMemExceed = True
                        End If
                    Else
                        sErrMsg = "Administrator Rights"
                        bMemExceed = False
                    End If
                Else
                    ' On the full licence path the raster's size is never compared with
                    ' _maxFeatures.
                    bMemExceed = True
                End If
            End If
            If (bMemExceed) Then
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47202)
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                Dim outFS As OgrLayerInfo
                ' Unlike the raster tools, no input is closed here; Finally releases them. The
                ' output layer and data source are disposed on success.
                outFS = FlowLookup.SnapPourPoints(infs, sOutFeatureName, sprRaster, sOption, dDistance)
                If (Not (outFS Is Nothing)) Then
                    outFS.Layer.Dispose()
                    outFS.DataSource.Dispose()
                    ' sOption and dDistance are logged joined by a comma, for example "Snap,30".
                    ' The raster path goes in the last argument.
                    Win32Helper.LogOperation(sFunc, sInFeatureName, sOutFeatureName, ResourceLoader.hu(47213),
                             sOption + "," + dDistance.ToString, sInRasterName)
                    sRoutine = ResourceLoader.hu(47222)
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 0
                Else
                    ' No branch that lets the run start sets sErrMsg, so this is the hu(47332)
                    ' text alone.
                    sRoutine = ResourceLoader.hu(47332) + sErrMsg
                    Win32Helper.ShowMessage(sRoutine, sTitle, True)
                    sRoutine = ResourceLoader.hu(47241)
                    Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                    Return 1
                End If
            Else
                Dim sRoutine As String
                sRoutine = ResourceLoader.hu(47332) + sErrMsg
                Win32Helper.ShowMessage(sRoutine, sTitle, True)
                sRoutine = ResourceLoader.hu(47241)
                Win32Helper.ShowMessage(sRoutine, String.Empty, False)
                Return 1
            End If
        Catch ex As Exception
            Dim sRoutine As String
            sRoutine = ResourceLoader.hu(13527) + ex.Message + Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sRoutine, sTitle, False)
            Return 1000098
        Finally
            ' The point layer's data source is disposed on every path where Open returned an
            ' object, including the empty-layer return.
            If infs IsNot Nothing Then infs.DataSource.Dispose()
            ' The raster is closed only here. It stays open through the work call and the success
            ' messages.
            If sprRaster IsNot Nothing Then sprRaster.Close()
            oStopWatch.Stop()
            System.GC.Collect()
            ' As in the other tools, the time printed covers the whole call, including any early
            ' return.
            Debug.Print("Snap Pour Points Time: " & oStopWatch.ElapsedMilliseconds)
        End Try
    End Function

End Class
End Namespace
