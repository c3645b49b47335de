' Runs TIN commands: edge extraction, peak and sink extraction, conversion to raster and to
' polygon features, decimation, delineation, building a TIN from polygons, and LandXML import and
' export. Each command returns an integer after the same steps: start a stopwatch, check its input
' where it does so, refuse an existing output, pass the shared permission gate, call the matching
' TinOperations or LandXmlIO routine, then log and report progress. Progress and error texts are
' looked up through ResourceLoader.HCH and posted with Win32Helper.AppProgressMsgAdd. The commands
' share _allowOverwrite, LookupTables._secondaryIndexes, AppConstants._limitCount and
' AppConstants._isLimited; several set _isLimited to True, and nothing in this file clears it. A
' command returns 0 on success, 1 when it is refused or fails, and 1000098 when an exception is
' caught.
Option Strict Off
Option Explicit On

Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

#Region "Tin Functions"

    ''' <summary>
    ''' Extract edges from a TIN
    ''' </summary>
    ''' <param name="sInTINName">(input) name of input TIN</param>
    ''' <param name="sOutFeatureName">(input) name of output feature</param>
    ''' <param name="bZ">(input) True = edges will be 3D, False = edges will be 2D</param>
    ''' <param name="sOption">(input) options: All, NonDelaunay, Delaunay</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function ExtractTinEdges(ByVal sInTINName As String, ByVal sOutFeatureName As String, Optional bZ As Boolean = False,
                                    Optional sOption As String = "All") As Integer
        ' sDestName captions the validation messages posted before the gate and is the first value
        ' written to the log; sTitle captions progress, outcome and exception messages.
        Dim sDestName As String = ResourceLoader.HCH(48800)
        Dim sTitle As String = ResourceLoader.HCH(48831)
        Dim sMsg As String
        ' sResult stays empty unless the gate or the sample limit refuses the run; it is then
        ' appended to the failure message to give the reason.
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        ' The stopwatch is stopped in Finally, so the elapsed time covers every exit, including
        ' the early Exit Function returns inside Try.
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            ' The input is loaded before the output name is checked, so a bad input is reported
            ' first; Load's Boolean result is the only validity test here.
            Dim oInTin As GridSettings = New GridSettings()
            Dim bIsTin As Boolean = oInTin.Load(sInTINName)

            If Not bIsTin Then

                sMsg = ResourceLoader.HCH(45638) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ' 1 is the common refusal code, so the return value alone does not tell the caller
                ' which check failed.
                ExtractTinEdges = 1

                Exit Function

            End If

            ' An existing output feature is never replaced; the run stops with 1. The second
            ' argument to Exists is the text from HCH(2077).
            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.HCH(2077)) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ExtractTinEdges = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            'verify if analysis can take place
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                ' Reached when 2 * _secondaryIndexes(5) + _secondaryIndexes(2) +
                ' _secondaryIndexes(9) is not 10: values 3, 2 and 2 give 6 + 2 + 2 = 10 and skip
                ' this branch, while 3, 2 and 3 give 11 and land here.
                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                ' With bContinue False the processing block is skipped and the shared failure tail
                ' reports the text in sResult.
                bContinue = False

            Else

                ' When DoGDBWork returns True for the current analysis output file, the run goes
                ' ahead with no overwrite or size check; only the False path needs the checks
                ' below.
                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then

                        ' The limit is strict: with _limitCount at 1000, a TIN of 1000 samples
                        ' runs and one of 1001 is refused, with the limit placed between two
                        ' looked-up texts in the reason.
                        If oInTin.Samples.Count > AppConstants._limitCount Then
                            sResult = ResourceLoader.HCH(48678) & AppConstants._limitCount.ToString & ResourceLoader.HCH(47506)
                            bContinue = False
                        Else
                            bContinue = True
                        End If
                    Else
                        ' On the False path, the run is refused outright unless _allowOverwrite is
                        ' set.
                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If


            ' Every refusal above skips this block and reaches the shared failure tail below.
            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                'Create features.
                Dim oOutLayer As OgrLayerInfo = TinOperations.ExtractTinEdges(oInTin, sOutFeatureName, bZ, sOption)

                ' TinOperations returns Nothing when no output layer was produced. That is a
                ' failure without an exception, so the generic failure messages are posted.
                If Not oOutLayer Is Nothing Then

                    ' The layer is disposed before the data source that owns it, so the output
                    ' handles are released before the command returns.
                    oOutLayer.Layer.Dispose()
                    oOutLayer.DataSource.Dispose()

                    ' Both options are logged, joined by the HCH(10584) text, so the logged
                    ' parameters match the call.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTINName, sOutFeatureName, ResourceLoader.HCH(47213), bZ.ToString() & ResourceLoader.HCH(10584) & sOption, "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    ' This closing message has an empty caption. It is posted on every path past
                    ' the gate, but not on the early validation exits or in Catch.
                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ExtractTinEdges = 0
                    Exit Function

                Else
                    ' sResult is always empty here, because it is filled only on paths that set
                    ' bContinue to False, so this message carries just the failure text.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ExtractTinEdges = 1
                    Exit Function
                End If

            End If

            ' Shared tail for gate, DoGDBWork and limit refusals; sResult holds the reason set
            ' above.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            ExtractTinEdges = 1
            Exit Function

        Catch exc As Exception

            ' Any exception ends here, whether from loading the TIN, the existence check or
            ' TinOperations; its Message is appended to the looked-up prefix.
            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()
            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' 1000098 tells an exception apart from an ordinary refusal (1).
            ExtractTinEdges = 1000098

        Finally

            ' Finally runs after each Exit Function inside Try, so the timer stops and a full
            ' GC.Collect runs on every call, which adds that cost to each command.
            oWatch.Stop()
            GC.Collect()

            ' Debug.Print is compiled only into debug builds, so this timing line appears only
            ' there.
            Debug.Print(ResourceLoader.HCH(48866) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Extract peaks and sinks (nodes) from a TIN
    ''' </summary>
    ''' <param name="sInTINName">(input) name of input TIN</param>
    ''' <param name="sOutFeatureName">(input) name of output feature</param>
    ''' <param name="bZ">(input) True = points will be 3D, False = points will be 2D</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function ExtractTinPeaksAndSinks(ByVal sInTINName As String, ByVal sOutFeatureName As String, Optional bZ As Boolean = False,
                                            Optional bNoFlat As Boolean = True) As Integer
        ' Same pattern as ExtractTinEdges, with its own caption and log-name keys.
        Dim sDestName As String = ResourceLoader.HCH(48907)
        Dim sTitle As String = ResourceLoader.HCH(48954)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            Dim oInTin As GridSettings = New GridSettings()
            ' A failed Load returns 1 before any output or permission work starts.
            Dim bIsTin As Boolean = oInTin.Load(sInTINName)

            If Not bIsTin Then

                sMsg = ResourceLoader.HCH(45638) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ExtractTinPeaksAndSinks = 1

                Exit Function

            End If

            ' An existing output stops the run with 1; it is never overwritten.
            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.HCH(2077)) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ExtractTinPeaksAndSinks = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            'verify if analysis can take place
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                ' Gate refusal; see the worked sum in ExtractTinEdges. Any other total of the
                ' three indexes lands here.
                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                ' The True result skips both the overwrite flag and the sample limit.
                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then

                        ' Same strict sample limit as edge extraction: Samples.Count must not
                        ' exceed _limitCount.
                        If oInTin.Samples.Count > AppConstants._limitCount Then
                            sResult = ResourceLoader.HCH(48678) & AppConstants._limitCount.ToString & ResourceLoader.HCH(47506)
                            bContinue = False
                        Else
                            bContinue = True
                        End If
                    Else
                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If


            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                'Create features.
                Dim oOutLayer As OgrLayerInfo = TinOperations.ExtractTinPeaksAndSinks(oInTin, sOutFeatureName, bZ, bNoFlat)

                ' A Nothing result posts the failure messages and returns 1.
                If Not oOutLayer Is Nothing Then

                    oOutLayer.Layer.Dispose()
                    oOutLayer.DataSource.Dispose()

                    ' bNoFlat is passed unchanged to TinOperations and logged after bZ. Its
                    ' default of True applies when the caller leaves it out, although the
                    ' parameter list above does not describe it.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTINName, sOutFeatureName, ResourceLoader.HCH(47213), bZ.ToString() & ResourceLoader.HCH(10584) & bNoFlat.ToString(), "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ExtractTinPeaksAndSinks = 0
                    Exit Function

                Else
                    ' sResult is empty on this path, so the message is the failure text alone.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ExtractTinPeaksAndSinks = 1
                    Exit Function
                End If

            End If

            ' Reached only by refusals, with the reason in sResult.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            ExtractTinPeaksAndSinks = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()

            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' Exceptions return 1000098, the same code the other commands use.
            ExtractTinPeaksAndSinks = 1000098

        Finally

            oWatch.Stop()
            ' Runs on every exit, including the Exit Function returns above.
            GC.Collect()

            Debug.Print(ResourceLoader.HCH(49009) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Convert a TIN to Raster
    ''' </summary>
    ''' <param name="sInTINName">(input) name of input TIN</param>
    ''' <param name="sOutRasterName">(output) name of output raster</param>
    ''' <param name="dCellSize">(input) cell size</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function TinToRaster(ByVal sInTINName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double) As Integer
        ' Raster output follows the same steps, but checks the output with RasterFile and applies
        ' no sample limit.
        Dim sDestName As String = ResourceLoader.HCH(49066)
        Dim sTitle As String = ResourceLoader.HCH(49089)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            Dim oInTin As GridSettings = New GridSettings()
            ' The input TIN is loaded before the output raster is checked, so a bad input is
            ' reported first.
            Dim bIsTin As Boolean = oInTin.Load(sInTINName)

            If Not bIsTin Then

                sMsg = ResourceLoader.HCH(45638) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                TinToRaster = 1

                Exit Function

            End If

            ' The output is checked with RasterExists rather than the feature check, and an
            ' existing raster stops the run with 1.
            If RasterFile.RasterExists(sOutRasterName) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                TinToRaster = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            ' Gate: 2 * _secondaryIndexes(5) + _secondaryIndexes(2) + _secondaryIndexes(9) must
            ' equal 10; for example 4, 1 and 1 gives 8 + 1 + 1 = 10 and passes.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                ' On the False path this method checks no sample count; it sets the shared
                ' _isLimited flag instead.
                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then

                        ' _isLimited is shared static state. Once set, it stays True for later
                        ' commands because nothing in this file resets it.
                        AppConstants._isLimited = True 'assume caching for input tin
                        bContinue = True

                    Else
                        ' This refusal reason uses a different text key (49116) from the other
                        ' commands' 47179.
                        sResult = ResourceLoader.HCH(49116)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If


            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                ' dCellSize is passed through unchanged, and this method does not check it for
                ' zero or negative values.
                Dim oRas As RasterFile = TinOperations.TinToRaster(oInTin, sOutRasterName, dCellSize)

                If Not oRas Is Nothing Then

                    ' The output is marked as limited only when the flag is set, and before Close
                    ' so the raster is still open while it is marked.
                    If AppConstants._isLimited Then

                        ' Because _isLimited is never cleared here, a True left by an earlier
                        ' command makes this call run even when DoGDBWork returned True on this
                        ' run.
                        Materializer.Materialize(oRas)

                    End If

                    ' The run counts as a success once TinOperations.TinToRaster returned an object;
                    ' the value from Close does not change the return code.
                    oRas.Close()

                    ' The cell size is the only parameter logged.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTINName, sOutRasterName,
                                                  ResourceLoader.HCH(47213), dCellSize.ToString(), "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    TinToRaster = 0
                    Exit Function

                Else
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    TinToRaster = 1
                    Exit Function

                End If

            End If

            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            TinToRaster = 1
            Exit Function

        Catch exc As Exception
            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()
            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)
            ' An exception in Materialize or Close also ends here with 1000098, even after the
            ' raster was created.
            TinToRaster = 1000098

        Finally
            oWatch.Stop()
            ' The timer stops and memory is collected on every exit, as in the other commands.
            GC.Collect()
            Debug.Print(ResourceLoader.HCH(49137) & oWatch.ElapsedMilliseconds)

        End Try

    End Function


    ''' <summary>
    ''' Decimate a TIN.
    ''' </summary>
    ''' <param name="sInTINName">(input) name of input Tin</param>
    ''' <param name="sOutTinName">(input) name of output Tin</param>
    ''' <param name="dTolerance">(input) Decimation Tolerance</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function DecimateTin(ByVal sInTINName As String, ByVal sOutTinName As String, ByVal dTolerance As Double) As Integer
        ' DelineateTin uses the same caption keys as this method.
        Dim sDestName As String = ResourceLoader.HCH(49170)
        Dim sTitle As String = ResourceLoader.HCH(49193)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean

        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            ' No input TIN is loaded here. Only the output name is checked, and the input name
            ' goes straight to TinOperations.Decimate.
            If GridSettings.TinExists(sOutTinName) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                DecimateTin = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            ' Gate check; totals other than 10 refuse the run with the 47138 reason.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then
                        ' Sets the shared _isLimited flag instead of checking a sample count,
                        ' because the input TIN is never loaded in this method.
                        AppConstants._isLimited = True 'assume caching for input tin
                        bContinue = True
                    Else

                        ' Refused when DoGDBWork is False and _allowOverwrite is off.
                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If

            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                ' dTolerance is passed unchanged; a Nothing result means no output TIN was
                ' produced.
                Dim oTin3d As GridSettings = TinOperations.Decimate(sInTINName, sOutTinName, dTolerance)

                If Not oTin3d Is Nothing Then

                    ' Only the tolerance is logged as a parameter.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTINName, sOutTinName,
                                                  ResourceLoader.HCH(47213), dTolerance.ToString(), "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    DecimateTin = 0
                    Exit Function

                Else
                    ' Failure without exception: sResult is empty here, so only the failure text
                    ' is posted.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    DecimateTin = 1
                    Exit Function
                End If

            End If

            ' Refusal tail, reached with the gate or overwrite reason in sResult.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            DecimateTin = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()

            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' Exceptions, including those from TinOperations.Decimate, return 1000098.
            DecimateTin = 1000098

        Finally

            oWatch.Stop()
            ' Runs on every exit path, including the early existence refusal.
            GC.Collect()

            Debug.Print(ResourceLoader.HCH(49218) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Delineate a TIN.
    ''' </summary>
    ''' <param name="sInTINName">(input) name of input Tin</param>
    ''' <param name="sOutTinName">(input) name of output Tin</param>
    ''' <param name="dTolerance">(input) Delineation Tolerance</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function DelineateTin(ByVal sInTINName As String, ByVal sOutTinName As String, ByVal dTolerance As Double) As Integer
        ' Same caption keys as DecimateTin, so progress and log entries from the two read alike.
        Dim sDestName As String = ResourceLoader.HCH(49170)
        Dim sTitle As String = ResourceLoader.HCH(49193)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            ' As with decimation, only the output is checked here; the input TIN name goes to
            ' TinOperations.Delineate unchecked.
            If GridSettings.TinExists(sOutTinName) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                DelineateTin = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            ' Same gate sum and refusal reason as the other commands.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then
                        ' Sets the static _isLimited flag, which stays set for later calls.
                        AppConstants._isLimited = True 'assume caching for input tin
                        bContinue = True
                    Else

                        ' Refusal reason when DoGDBWork is False and overwriting is not allowed.
                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If


            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                ' dTolerance is passed through; a Nothing result leads to return code 1.
                Dim oTin3d As GridSettings = TinOperations.Delineate(sInTINName, sOutTinName, dTolerance)

                If Not oTin3d Is Nothing Then

                    ' The tolerance is logged as the only parameter.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTINName, sOutTinName,
                                                  ResourceLoader.HCH(47213), dTolerance.ToString(), "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    DelineateTin = 0
                    Exit Function

                Else
                    ' sResult is empty on this path because bContinue was True.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    DelineateTin = 1
                    Exit Function
                End If

            End If

            ' Shared refusal tail for this method.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            DelineateTin = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()
            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' 1000098 marks a caught exception.
            DelineateTin = 1000098

        Finally

            oWatch.Stop()
            GC.Collect()

            ' Prints the same timing label key (49218) as DecimateTin.
            Debug.Print(ResourceLoader.HCH(49218) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Convert a TIN to Polygon Z-TIN
    ''' </summary>
    ''' <param name="sInTINName">(input) name of input TIN</param>
    ''' <param name="sOutFeatureName">(input) name of output feature</param>
    ''' <param name="dAzimuth">(input) azimuth</param>
    ''' <param name="dAltitude">(input) altitude</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function TinToPolygonZTin(ByVal sInTINName As String, ByVal sOutFeatureName As String, Optional dAzimuth As Double = 315,
                                     Optional dAltitude As Double = 45) As Integer
        ' Polygon output follows the feature-output pattern: load the TIN, refuse an existing
        ' feature, pass the gate, then dispose the returned layer.
        Dim sDestName As String = ResourceLoader.HCH(49251)
        Dim sTitle As String = ResourceLoader.HCH(49284)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            Dim oInTin As GridSettings = New GridSettings()
            ' A TIN that fails to load stops the run with 1 before the output is checked.
            Dim bIsTin As Boolean = oInTin.Load(sInTINName)

            If Not bIsTin Then

                sMsg = ResourceLoader.HCH(45638) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                TinToPolygonZTin = 1

                Exit Function

            End If

            ' The output feature check uses the same HCH(2077) argument as the other feature
            ' commands.
            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.HCH(2077)) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                TinToPolygonZTin = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            ' Gate: totals other than 10 refuse the run.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then

                        ' Sets _isLimited with no sample check, unlike the two extraction commands
                        ' that also load the TIN.
                        AppConstants._isLimited = True 'assume caching for input tin
                        bContinue = True

                    Else

                        ' Refusal reason when overwriting is not allowed.
                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If


            If bContinue Then


                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                'Create features.
                Dim oOutLayer As OgrLayerInfo = TinOperations.TinToPolygonZTin(oInTin, sOutFeatureName, dAzimuth, dAltitude)

                ' Nothing from TinToPolygonZTin means no polygons were written.
                If Not oOutLayer Is Nothing Then

                    ' Layer first, then its data source, so no open handle outlives the command.
                    oOutLayer.Layer.Dispose()
                    oOutLayer.DataSource.Dispose()

                    ' Azimuth and altitude are logged as given; when the caller omits them the
                    ' defaults 315 and 45 are used and logged.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTINName, sOutFeatureName,
                                                  ResourceLoader.HCH(47213), dAzimuth.ToString() & ResourceLoader.HCH(10584) & dAltitude.ToString(), "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    TinToPolygonZTin = 0
                    Exit Function

                Else
                    ' sResult is always empty here, so the message is the failure text alone.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    TinToPolygonZTin = 1
                    Exit Function
                End If

            End If

            ' Refusal tail with the reason from the gate or overwrite check.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            TinToPolygonZTin = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()
            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)
            ' Exception code 1000098.
            TinToPolygonZTin = 1000098

        Finally

            oWatch.Stop()
            ' Full collection after each conversion.
            GC.Collect()

            Debug.Print(ResourceLoader.HCH(49321) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Convert a Polygon Z-TIN to a TIN
    ''' </summary>
    ''' <param name="sInFeatureName">(input) name of input polygon feature</param>
    ''' <param name="sOutTinName">(output) name of output TIN</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function PolygonZTinToTin(ByVal sInFeatureName As String, ByVal sOutTinName As String) As Integer
        Dim sDestName As String = ResourceLoader.HCH(49364)
        Dim sTitle As String = ResourceLoader.HCH(49397)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        Dim oWatch As Stopwatch = New Stopwatch()

        ' Declared outside Try so Finally can dispose the data source on every exit, including the
        ' early returns.
        Dim oInFeatureClass As OgrLayerInfo = Nothing
        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()
            ' Open returns Nothing when the input cannot be opened; that case is reported next
            ' with 1.
            oInFeatureClass = OgrLayerInfo.Open(sInFeatureName, "", False)


            If oInFeatureClass Is Nothing Then

                sMsg = ResourceLoader.HCH(46949) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                PolygonZTinToTin = 1

                Exit Function

            End If

            ' Passing 1 asks OGR to compute the count even when the driver cannot report it
            ' cheaply, so an empty layer is reliably detected.
            Dim lFeatureCount As Long = oInFeatureClass.Layer.GetFeatureCount(1)

            ' An empty layer is refused before the output is checked; Finally still disposes the
            ' opened data source.
            If lFeatureCount = 0 Then

                sMsg = ResourceLoader.HCH(47018) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                PolygonZTinToTin = 1

                Exit Function

            End If

            ' An existing output TIN is refused, never replaced.
            If GridSettings.TinExists(sOutTinName) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                PolygonZTinToTin = 1

                Exit Function

            End If


            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            ' Gate check, with the same weighted sum as the other commands.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then
                        ' The flag is set without a feature-count limit; lFeatureCount is used
                        ' only for the empty check.
                        AppConstants._isLimited = True 'assume caching for input tin
                        bContinue = True
                    Else

                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False
                    End If

                Else
                    bContinue = True
                End If
            End If

            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                ' Two arguments come from HCH(2092) and HCH(49434), and the last is False. A
                ' Nothing result means no TIN was built.
                Dim oTin3d As GridSettings = TinOperations.PolygonZTinToTin(oInFeatureClass, sOutTinName, ResourceLoader.HCH(2092), ResourceLoader.HCH(49434), False)

                If Not oTin3d Is Nothing Then

                    ' The log has an empty parameter field, since this command takes no options.
                    Win32Helper.WriteToETSLogFile(sDestName, sInFeatureName, sOutTinName,
                                                  ResourceLoader.HCH(47213), "", "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    PolygonZTinToTin = 0
                    Exit Function

                Else
                    ' Failure without exception: the failure text plus an empty sResult.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    PolygonZTinToTin = 1
                    Exit Function
                End If

            End If

            ' Refusal tail for the gate and overwrite checks.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            PolygonZTinToTin = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()
            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' Exceptions return 1000098; the input is still released in Finally.
            PolygonZTinToTin = 1000098

        Finally
            ' Only the data source is disposed here; Finally runs even after the Exit Function
            ' returns above.
            If oInFeatureClass IsNot Nothing Then oInFeatureClass.DataSource.Dispose()

            oWatch.Stop()
            ' Full collection after the input is released.
            GC.Collect()

            Debug.Print(ResourceLoader.HCH(49447) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Imports a TIN from a LandXML format file.
    ''' </summary>
    ''' <param name="sInLandXML">(input) landXML file name</param>
    ''' <param name="sOutTinName">(input) name of output TIN</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function ImportTinFromLandXML(ByVal sInLandXML As String, ByVal sOutTinName As String) As Integer
        Dim sDestName As String = ResourceLoader.HCH(49490)
        Dim sTitle As String = ResourceLoader.HCH(49531)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        ' lTriaCount holds the count from the LandXML file and is compared with _limitCount on the
        ' overwrite path.
        Dim lTriaCount As Integer = 0
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            Dim oTin3d As GridSettings

            ' A missing input file returns 1 before the file is read.
            If Not IO.File.Exists(sInLandXML) Then

                sMsg = ResourceLoader.HCH(49578) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ImportTinFromLandXML = 1

                Exit Function

            End If

            ' The file is counted before the output check, so it is read even when the output TIN
            ' already exists and the run will be refused.
            lTriaCount = LandXmlIO.Count(sInLandXML)

            ' An existing output TIN stops the import with 1.
            If GridSettings.TinExists(sOutTinName) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ImportTinFromLandXML = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            ' Gate: the weighted sum must be 10 for the import to proceed.
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then
                        ' Strict limit: with _limitCount at 1000, 1000 passes and 1001 is refused,
                        ' with a reason text (49649) different from the sample-limit reason.
                        If lTriaCount > AppConstants._limitCount Then
                            sResult = ResourceLoader.HCH(49649) & AppConstants._limitCount.ToString & ResourceLoader.HCH(47506)
                            bContinue = False

                        Else

                            ' _isLimited is set only when the count is within the limit, and it is
                            ' then passed to the loader below.
                            AppConstants._isLimited = True
                            bContinue = True

                        End If

                    Else

                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False

                    End If


                Else
                    ' This path leaves _isLimited as it was, so an earlier True still reaches the
                    ' loader.
                    bContinue = True

                End If
            End If

            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                ' The current _isLimited value is passed as the loader's third argument, so
                ' earlier commands can affect this call.
                oTin3d = LandXmlIO.LoadLandXMLFeature(sInLandXML, sOutTinName, AppConstants._isLimited)


                ' Nothing from the loader means no TIN was created.
                If Not oTin3d Is Nothing Then

                    Win32Helper.WriteToETSLogFile(sDestName, sInLandXML, sOutTinName,
                                                  ResourceLoader.HCH(47213), "", "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ImportTinFromLandXML = 0
                    Exit Function

                Else

                    ' sResult is empty on this path because bContinue was True.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ImportTinFromLandXML = 1
                    Exit Function

                End If

            End If

            ' Refusal tail: the gate, limit or overwrite reason is in sResult.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            ImportTinFromLandXML = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()

            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' Exceptions from reading or counting the file also return 1000098.
            ImportTinFromLandXML = 1000098

        Finally

            oWatch.Stop()
            ' Runs on every exit, including the missing-file return.
            GC.Collect()

            Debug.Print(ResourceLoader.HCH(49799) & oWatch.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Exports (converts) a TIN to LandXML format file.
    ''' </summary>
    ''' <param name="sInTinName">(input) name of input TIN</param>
    ''' <param name="sOutLandXML">landXML file name</param>
    ''' <returns>0 = success, else failure</returns>
    Public Function ExportTinToLandXML(ByVal sInTinName As String, ByVal sOutLandXML As String) As Integer
        ' Export follows the TIN-input pattern, but the output is a plain file checked with
        ' File.Exists.
        Dim sDestName As String = ResourceLoader.HCH(49850)
        Dim sTitle As String = ResourceLoader.HCH(49887)
        Dim sMsg As String
        Dim sResult As String = String.Empty
        Dim bContinue As Boolean
        Dim oWatch As Stopwatch = New Stopwatch()

        Try
            Dim bPassed As Boolean

            oWatch.Reset()
            oWatch.Start()

            Dim oInTin As GridSettings = New GridSettings()
            ' The TIN must load before anything is written; a failure returns 1.
            Dim bIsTin As Boolean = oInTin.Load(sInTinName)

            If Not bIsTin Then

                sMsg = ResourceLoader.HCH(45638) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ExportTinToLandXML = 1

                Exit Function

            End If

            ' An existing LandXML file is refused, never overwritten.
            If System.IO.File.Exists(sOutLandXML) Then

                sMsg = ResourceLoader.HCH(47091) & Win32Helper.GetLineBreak()
                Win32Helper.AppProgressMsgAdd(sMsg, sDestName, False)
                ExportTinToLandXML = 1

                Exit Function

            End If

            'evaluate if output needs to be analyzed
            LicenseManager.DisplayCurrentAnalysisParameters()

            'verify if analysis can take place
            If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then

                ' Gate refusal: the sum 2 * _secondaryIndexes(5) + _secondaryIndexes(2) +
                ' _secondaryIndexes(9) was not 10.
                bPassed = LicenseManager.TestAnalysisType(ResourceLoader.HCH(11074))
                sResult = ResourceLoader.HCH(47138)
                bContinue = False

            Else

                ' The True result skips both the overwrite flag and the sample limit.
                If Not LicenseSupport.DoGDBWork(LicenseSupport.CurrentAnalysisOutputFile()) Then

                    If _allowOverwrite Then

                        ' Same strict limit as edge extraction: Samples.Count above _limitCount is
                        ' refused, and _isLimited is not touched.
                        If oInTin.Samples.Count > AppConstants._limitCount Then
                            sResult = ResourceLoader.HCH(48678) & AppConstants._limitCount.ToString & ResourceLoader.HCH(47506)
                            bContinue = False
                        Else
                            bContinue = True

                        End If
                    Else
                        sResult = ResourceLoader.HCH(47179)
                        bContinue = False

                    End If
                Else
                    bContinue = True

                End If
            End If


            If bContinue Then

                sMsg = ResourceLoader.HCH(47202)
                Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                Dim iResult As Integer
                ' LandXMLFile reports by integer: 0 is success, and any other value takes the
                ' failure branch.
                iResult = LandXmlIO.LandXMLFile(oInTin, sOutLandXML)

                If iResult = 0 Then

                    ' The log has an empty parameter field, since export takes no options.
                    Win32Helper.WriteToETSLogFile(sDestName, sInTinName, sOutLandXML,
                                                  ResourceLoader.HCH(47213), "", "")

                    sMsg = ResourceLoader.HCH(47222)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ExportTinToLandXML = 0
                    Exit Function
                Else

                    ' A nonzero iResult is not reported itself; the message has the failure text
                    ' and an empty sResult.
                    sMsg = ResourceLoader.HCH(47332) & sResult
                    Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

                    sMsg = ResourceLoader.HCH(47241)
                    Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

                    ExportTinToLandXML = 1
                    Exit Function
                End If

            End If

            ' Refusal tail with the reason in sResult.
            sMsg = ResourceLoader.HCH(47332) & sResult
            Call Win32Helper.AppProgressMsgAdd(sMsg, sTitle, True)

            sMsg = ResourceLoader.HCH(47241)
            Call Win32Helper.AppProgressMsgAdd(sMsg, "", False)

            ExportTinToLandXML = 1
            Exit Function

        Catch exc As Exception

            sMsg = ResourceLoader.HCH(13527) & exc.Message & Win32Helper.GetLineBreak()

            Win32Helper.AppProgressMsgAdd(sMsg, sTitle, False)

            ' Exceptions during writing return 1000098.
            ExportTinToLandXML = 1000098

        Finally

            ' Stops the timer and collects memory on every exit, as in every command here.
            oWatch.Stop()
            GC.Collect()

            Debug.Print(ResourceLoader.HCH(49930) & oWatch.ElapsedMilliseconds)
        End Try

    End Function


#End Region


End Class
End Namespace
