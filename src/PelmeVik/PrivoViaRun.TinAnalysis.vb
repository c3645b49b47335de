Imports System.IO
Imports System.Math
Imports System.Threading
Imports OSGeo
Imports OSGeo.OGR
Imports OSGeo.OSR
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    ''' <summary>
    ''' Calculate slope (degrees or percent) for each triangle in a user-specified TIN and output to a new polygon/multipolygon feature
    ''' </summary>
    ''' <param name="sInTinName">Name/path of input TIN</param>
    ''' <param name="sOutFeatureName">Name/path of output vector feature</param>
    ''' <param name="bPercent">Slope units (True = Percent, False = Degrees)</param>
    ''' <param name="sClassBreakFile">Name of output Tab file containing suggested class breaks for slope values</param>
    ''' <returns>Error code</returns>
    Public Function TinSlope([sInTinName] As String, [sOutFeatureName] As String, [bPercent] As Boolean, Optional ByVal [sClassBreakFile] As String = "") As Integer

        '------------------------------
        'Dimension and populate variables
        '------------------------------
        Dim pLTin As GridSettings
        Dim bRet As Boolean
        ' sTitle labels this tool's entries twice: as the heading of validation-failure history
        ' messages and as the operation name in the operations log. sOpSuc is the heading for
        ' progress and result messages.
        Dim sTitle As String = ResourceLoader.GetText(49977)
        Dim sOpSuc As String = ResourceLoader.GetText(49994)
        Dim pOutFeat As OgrLayerInfo
        Dim sMsgNoNumber As String = String.Empty
        Dim bContinue As Boolean
        Dim lFeatures As Integer
        Dim pSR As OSGeo.OSR.SpatialReference
        Dim iRes As Integer

        '-------------------------------------------------------
        'Set up performance timer and execute in Try/Catch/Finally 
        '  block
        '-------------------------------------------------------
        Dim oPerfTimer As New Stopwatch
        ' Return codes are 0 for success, 1 for any refused or failed run, and 1000098 for an
        ' unhandled exception. The Finally block runs on every one of these exits, including the
        ' early validation returns.
        Try
            'reset and start the timer
            oPerfTimer.Reset()
            oPerfTimer.Start()

            'Open the input TIN
            pLTin = New GridSettings
            ' The TIN is opened before anything else because the projection check and the licence
            ' sample count both read from it.
            bRet = pLTin.OpenTin([sInTinName])
            If Not bRet Then
                Dim sHistMsg As String = ResourceLoader.GetText(45638) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                Return 1
            End If
            'Verify input TIN is projected
            pSR = pLTin.SpatialReference
            ' A TIN with no spatial reference is accepted. Only one whose reference reports itself
            ' as geographic is refused.
            If Not pSR Is Nothing Then
                iRes = pSR.IsGeographic
                ' IsGeographic returns an Integer, and If treats any nonzero value as True.
                If iRes Then
                    Dim sHistMsg As String = ResourceLoader.GetText(50013) & Win32Helper.GetErrorDetail()
                    Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                    Return 1
                End If
            End If
            'Verify the output feature is new
            If OgrLayerInfo.LayerExists([sOutFeatureName], ResourceLoader.GetText(2077)) Then
                Dim sHistMsg As String = ResourceLoader.GetText(47091) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                Return 1
            End If

            'set the license level required for this operation
            Call LicenseManager.SetRequiredLevel()
            'are we licensed?
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bRet = LicenseManager.CheckLicense(ResourceLoader.GetText(11074)) : sMsgNoNumber = ResourceLoader.GetText(47138) : bContinue = False
            ElseIf Not LicenseSupport.IsLevelLicensed(LicenseSupport.CurrentLevel()) Then
                'if we're authorizing features, does this input have too many?
                If _allowOverwrite Then
                    ' The comparison is strictly greater than. A TIN with exactly
                    ' AppConstants._limitCount samples still runs.
                    lFeatures = pLTin.Samples.Count
                    If lFeatures > AppConstants._limitCount Then
                        sMsgNoNumber = ResourceLoader.GetText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.GetText(47506) : bContinue = False
                    Else
                        bContinue = True
                    End If
                Else
                    sMsgNoNumber = ResourceLoader.GetText(47179)
                    bContinue = False
                End If
            Else
                bContinue = True
            End If

            ' When bContinue is True, sMsgNoNumber is still empty. A failed output below is
            ' therefore reported with only the generic failure text.
            If bContinue Then
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47202), sOpSuc, True)

                'Call the output Polygon function
                pOutFeat = TinOperations.SlopeToPolygons(pLTin, [sOutFeatureName], [bPercent], sClassBreakFile)

                'Check for successful output
                If pOutFeat IsNot Nothing Then
                    'clean up
                    pOutFeat.Layer.Dispose() : pOutFeat.DataSource.Dispose()
                    'Write success to the operations log
                    Call Win32Helper.WriteOperationLog(sTitle, [sInTinName], [sOutFeatureName], ResourceLoader.GetText(47213), [bPercent].ToString(), "")

                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47222), sOpSuc, True)

                    '-------------------------------
                    'Return success
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    ' Success is returned only after the output layer and data source have been
                    ' disposed and the run has been written to the operations log.
                    Return 0
                Else
                    ' A Nothing result from SlopeToPolygons is the only failure signal here. No
                    ' exception detail is available on this path.
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                    '-------------------------------
                    'Return failure
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 1
                End If
            Else
                ' This is reached for every licence or sample-limit refusal. sMsgNoNumber holds
                ' the reason set in the branch above.
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                '-------------------------------
                'Return failure
                '-------------------------------
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                Return 1
            End If

        Catch ex As Exception
            '-------------------------------
            'Return exception
            '-------------------------------
            Win32Helper.AddHistoryMessage(ResourceLoader.GetText(13527) & ex.Message & Win32Helper.GetErrorDetail(), sOpSuc, False)
            ' A separate code from 1, so callers can tell an unexpected exception from a
            ' validation or licence refusal.
            Return 1000098
        Finally
            'Stop and clean up the performance timer
            oPerfTimer.Stop()
            ' This runs after every return, early ones included. Debug.Print only writes in debug
            ' builds, so release builds show no timing.
            GC.Collect()
            'Print timer result to output pane
            Debug.Print(ResourceLoader.GetText(50143) & oPerfTimer.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Calculate aspect for each triangle in a user-specified TIN and output to a new polygon/multipolygon feature
    ''' </summary>
    ''' <param name="sInTinName">Name/path of input TIN</param>
    ''' <param name="sOutFeatureName">Name/path of output vector feature</param>
    ''' <param name="sClassBreakFile">Name of output Tab file containing suggested class breaks for aspect values</param>
    ''' <returns>Error code</returns>
    Public Function TinAspect([sInTinName] As String, [sOutFeatureName] As String, Optional ByVal [sClassBreakFile] As String = "") As Integer
        '------------------------------
        'Dimension and populate variables
        '------------------------------
        Dim pLTin As GridSettings
        ' The same open, projection, output-exists and licence sequence as TinSlope. Only the
        ' polygon routine and the log arguments differ.
        Dim bRet As Boolean
        Dim sTitle As String = ResourceLoader.GetText(50170)
        Dim sOpSuc As String = ResourceLoader.GetText(50189)
        Dim sMsgNoNumber As String = String.Empty
        Dim pOutFeat As OgrLayerInfo
        Dim bContinue As Boolean
        Dim lFeatures As Integer
        Dim pSR As OSGeo.OSR.SpatialReference
        Dim iRes As Integer

        '-------------------------------
        'Set up performance timer and execute in Try/Catch/Finally 
        '  block
        '-------------------------------
        Dim oPerfTimer As New Stopwatch
        Try
            'reset and start the timer
            oPerfTimer.Reset()
            oPerfTimer.Start()

            'Open the input TIN
            pLTin = New GridSettings
            bRet = pLTin.OpenTin([sInTinName])
            If Not bRet Then
                Dim sHistMsg As String = ResourceLoader.GetText(45638) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                Return 1
            End If
            'Verify input TIN is projected
            pSR = pLTin.SpatialReference
            If Not pSR Is Nothing Then
                iRes = pSR.IsGeographic
                ' A nonzero IsGeographic is treated as True. A TIN without a spatial reference
                ' skips this check.
                If iRes Then
                    Dim sHistMsg As String = ResourceLoader.GetText(50013) & Win32Helper.GetErrorDetail()
                    Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                    Return 1
                End If
            End If
            'Verify the output feature is new
            If OgrLayerInfo.LayerExists([sOutFeatureName], ResourceLoader.GetText(2077)) Then
                Dim sHistMsg As String = ResourceLoader.GetText(47091) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                Return 1
            End If

            'set the license level required for this operation
            Call LicenseManager.SetRequiredLevel()
            'are we licensed?
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bRet = LicenseManager.CheckLicense(ResourceLoader.GetText(11074)) : sMsgNoNumber = ResourceLoader.GetText(47138) : bContinue = False
            ElseIf Not LicenseSupport.IsLevelLicensed(LicenseSupport.CurrentLevel()) Then
                'if we're authorizing features, does this input have too many?
                If _allowOverwrite Then
                    ' The limit applies to TIN samples. A count equal to the limit is allowed.
                    lFeatures = pLTin.Samples.Count
                    If lFeatures > AppConstants._limitCount Then
                        sMsgNoNumber = ResourceLoader.GetText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.GetText(47506) : bContinue = False
                    Else
                        bContinue = True
                    End If
                Else
                    sMsgNoNumber = ResourceLoader.GetText(47179)
                    bContinue = False
                End If
            Else
                bContinue = True
            End If

            ' sMsgNoNumber stays empty on this path, so a Nothing output is reported with generic
            ' text only.
            If bContinue Then
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47202), sOpSuc, True)

                'Call the output Polygon function
                pOutFeat = TinOperations.AspectToPolygons(pLTin, [sOutFeatureName], [sClassBreakFile])

                'Check for successful output
                If pOutFeat IsNot Nothing Then
                    'clean up
                    pOutFeat.Layer.Dispose() : pOutFeat.DataSource.Dispose()
                    'Write success to the operations log
                    Call Win32Helper.WriteOperationLog(sTitle, [sInTinName], [sOutFeatureName], ResourceLoader.GetText(47213), "", "")

                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47222), sOpSuc, True)

                    '-------------------------------
                    'Return success
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    ' Reached only after the output handles are disposed and the log is written.
                    Return 0
                Else
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                    '-------------------------------
                    'Return failure
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                '-------------------------------
                'Return failure
                '-------------------------------
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                Return 1
            End If

        Catch ex As Exception
            '-------------------------------
            'Return exception
            '-------------------------------
            Win32Helper.AddHistoryMessage(ResourceLoader.GetText(13527) & ex.Message & Win32Helper.GetErrorDetail(), sOpSuc, False)
            ' Unhandled exceptions map to 1000098, distinct from ordinary failure code 1.
            Return 1000098
        Finally
            'Stop and clean up the performance timer
            oPerfTimer.Stop()
            ' This runs on every exit. The timing print only appears in debug builds.
            GC.Collect()
            'Print timer result to output pane
            Debug.Print(ResourceLoader.GetText(50210) & oPerfTimer.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Calculate volume under an elevation datum for a user-specified TIN and output basic stats to metadata file
    ''' </summary>
    ''' <param name="sInTinName">Name/path of input TIN</param>
    ''' <param name="sOutFName">Name/path of output metadata file</param>
    ''' <param name="dLevel">Elevation datum below which to calculate volume</param>
    ''' <returns>Error code</returns>
    Public Function TinVolume([sInTinName] As String, [sOutFName] As String, ByVal [dLevel] As Double) As Integer
        '------------------------------
        'Dimension and populate variables
        '------------------------------
        Dim pLTin As GridSettings
        ' There is no output-exists check here, unlike the polygon tools. Results go to a text
        ' file that is created or appended to, so an existing file is expected.
        Dim bRet As Boolean
        Dim sTitle As String = ResourceLoader.GetText(50239)
        Dim sOpSuc As String = ResourceLoader.GetText(50258)
        Dim pOutMeta As AffineParameters
        Dim sMsgNoNumber As String = String.Empty
        Dim bContinue As Boolean
        Dim lFeatures As Integer
        Dim pSR As OSGeo.OSR.SpatialReference
        Dim iRes As Integer

        '-------------------------------
        'Set up performance timer and execute in Try/Catch/Finally block
        '-------------------------------
        Dim oPerfTimer As New Stopwatch
        Try
            'reset and start the timer
            oPerfTimer.Reset()
            oPerfTimer.Start()

            'open the input TIN
            pLTin = New GridSettings
            bRet = pLTin.OpenTin([sInTinName])
            If Not bRet Then
                Dim sHistMsg As String = ResourceLoader.GetText(45638) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                Return 1
            End If
            'Verify input TIN is projected
            pSR = pLTin.SpatialReference
            ' With no spatial reference the TIN is accepted. Only a geographic reference is
            ' refused.
            If Not pSR Is Nothing Then
                iRes = pSR.IsGeographic
                If iRes Then
                    Dim sHistMsg As String = ResourceLoader.GetText(50013) & Win32Helper.GetErrorDetail()
                    Win32Helper.AddHistoryMessage(sHistMsg, sTitle, False)
                    Return 1
                End If
            End If

            'set the license level required for this operation
            Call LicenseManager.SetRequiredLevel()
            'are we licensed?
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bRet = LicenseManager.CheckLicense(ResourceLoader.GetText(11074)) : sMsgNoNumber = ResourceLoader.GetText(47138) : bContinue = False
            ElseIf Not LicenseSupport.IsLevelLicensed(LicenseSupport.CurrentLevel()) Then
                'if we're authorizing features, does this input have too many?
                If _allowOverwrite Then
                    ' The sample limit is inclusive. Exactly AppConstants._limitCount samples
                    ' still runs.
                    lFeatures = pLTin.Samples.Count
                    If lFeatures > AppConstants._limitCount Then
                        sMsgNoNumber = ResourceLoader.GetText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.GetText(47506) : bContinue = False
                    Else
                        bContinue = True
                    End If
                Else
                    sMsgNoNumber = ResourceLoader.GetText(47179)
                    bContinue = False
                End If
            Else
                bContinue = True
            End If

            ' sMsgNoNumber is empty when continuing, so a Nothing result is reported with generic
            ' text only.
            If bContinue Then
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47202), sOpSuc, True)

                'Call shared volume function
                pOutMeta = TinOperations.ComputeVolume(pLTin, [dLevel])

                'check for successful output
                If pOutMeta IsNot Nothing Then
                    'If the output file doesn't already exist, create it
                    Dim fiTXT As New FileInfo([sOutFName])
                    ' A new file gets one result block. An existing file gets a separator line
                    ' (3698) and then the same block, so earlier runs stay separate and are never
                    ' overwritten.
                    If Not fiTXT.Exists Then
                        Using sw As StreamWriter = File.CreateText([sOutFName])
                            sw.WriteLine(ResourceLoader.GetText(50279) & [sInTinName])
                            sw.WriteLine(ResourceLoader.GetText(50298) & dLevel)
                            ' Coefficients are written in the order 3, 2, 1, 6, 5, 4. The append
                            ' branch repeats this order, so both branches must change together or
                            ' the blocks in one file will disagree.
                            sw.WriteLine(ResourceLoader.GetText(50313) & pOutMeta.Coefficient3)
                            sw.WriteLine(ResourceLoader.GetText(50342) & pOutMeta.Coefficient2)
                            sw.WriteLine(ResourceLoader.GetText(50373) & pOutMeta.Coefficient1)
                            sw.WriteLine(ResourceLoader.GetText(50398) & pOutMeta.Coefficient6)
                            sw.WriteLine(ResourceLoader.GetText(50427) & pOutMeta.Coefficient5)
                            sw.WriteLine(ResourceLoader.GetText(50458) & pOutMeta.Coefficient4)
                            sw.WriteLine(ResourceLoader.GetText(50483))
                        End Using
                    Else
                        ' Appending leaves earlier results intact. Repeated runs on the same file
                        ' accumulate one block per run.
                        Using sw As StreamWriter = File.AppendText([sOutFName])
                            sw.WriteLine(ResourceLoader.GetText(3698))
                            sw.WriteLine(ResourceLoader.GetText(50279) & [sInTinName])
                            sw.WriteLine(ResourceLoader.GetText(50298) & dLevel)
                            ' Keep this order in step with the create branch above.
                            sw.WriteLine(ResourceLoader.GetText(50313) & pOutMeta.Coefficient3)
                            sw.WriteLine(ResourceLoader.GetText(50342) & pOutMeta.Coefficient2)
                            sw.WriteLine(ResourceLoader.GetText(50373) & pOutMeta.Coefficient1)
                            sw.WriteLine(ResourceLoader.GetText(50398) & pOutMeta.Coefficient6)
                            sw.WriteLine(ResourceLoader.GetText(50427) & pOutMeta.Coefficient5)
                            sw.WriteLine(ResourceLoader.GetText(50458) & pOutMeta.Coefficient4)
                            sw.WriteLine(ResourceLoader.GetText(50483))
                        End Using
                    End If

                    'Write success to the operations log
                    Call Win32Helper.WriteOperationLog(sTitle, [sInTinName], [sOutFName], ResourceLoader.GetText(47213), dLevel.ToString(), "")

                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47222), sOpSuc, True)

                    '-------------------------------
                    'Return success
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    ' Reached only after the text file is closed and the operations log is
                    ' written.
                    Return 0
                Else
                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                    '-------------------------------
                    'Return failure
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 1
                End If
            Else
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                '-------------------------------
                'Return failure
                '-------------------------------
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                Return 1
            End If

        Catch ex As Exception
            '-------------------------------
            'Return exception
            '-------------------------------
            Win32Helper.AddHistoryMessage(ResourceLoader.GetText(13527) & ex.Message & Win32Helper.GetErrorDetail(), sOpSuc, False)
            ' Unhandled exceptions, including file write errors, return 1000098 rather than 1.
            Return 1000098

        Finally
            'Stop and clean up the performance timer
            oPerfTimer.Stop()
            ' The timing print runs on every exit, but only in debug builds.
            GC.Collect()
            'Print timer result to output pane
            Debug.Print(ResourceLoader.GetText(50544) & oPerfTimer.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Calculate volumes under an elevation datum for each polygon in a user-specified vector feature and output to new feature
    ''' </summary>
    ''' <param name="sInFeatureName">Name/path of input vector feature</param>
    ''' <param name="sOutFeatureName">Name/path of output vector feature</param>
    ''' <param name="sInTINName">Name/path of input TIN</param>
    ''' <param name="sLevelField">Name of field containing polygon elevation data/datum</param>
    ''' <param name="dLevel">Elevation datum below which to calculate volume</param>
    ''' <returns>Error code</returns>
    Public Function PolygonVolumeTin(ByVal [sInFeatureName] As String, ByVal sOutFeatureName As String, ByVal sInTINName As String, ByVal sLevelField As String, Optional ByVal [dLevel] As Double = 0.0#) As Integer

        '------------------------------
        'Dimension and populate variables
        '------------------------------
        Dim pPolygonIn As OgrLayerInfo
        Dim sTitle As String = ResourceLoader.GetText(50573)
        Dim sOpSuc As String = ResourceLoader.GetText(50606)
        Dim pOutFeat As OgrLayerInfo
        Dim bRet As Boolean
        Dim sMsgNoNumber As String = String.Empty
        Dim bContinue As Boolean

        '------------------------------
        'Set up performance timer and execute in Try/Catch/Finally 
        '  block
        '------------------------------
        Dim oPerfTimer As New Stopwatch

        Try
            'reset and start the timer
            oPerfTimer.Reset()
            oPerfTimer.Start()

            'Open the polygon input file and verify that it exists.  Polygon is used
            ' in Try since some files may be defined but their file does not exist.
            pPolygonIn = OgrLayerInfo.OpenLayer([sInFeatureName], String.Empty, False)
            If pPolygonIn Is Nothing Then
                Dim sMsg As String = ResourceLoader.GetText(46949) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'Verify that features exist
            Dim lCount As Long = pPolygonIn.Layer.GetFeatureCount(1)
            ' An empty polygon layer is refused, since no output features could be produced.
            If lCount = 0 Then
                Dim sMsg As String = ResourceLoader.GetText(47018) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'Open the input TIN
            Dim pLTin As New GridSettings
            ' The TIN is opened only after the polygons pass, so a bad polygon input does not cost
            ' a TIN load.
            Dim bRet1 As Boolean = pLTin.OpenTin([sInTINName])
            If Not bRet1 Then
                Dim sMsg As String = ResourceLoader.GetText(45638) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If
            'Verify input TIN is projected
            Dim pSR As OSGeo.OSR.SpatialReference = pLTin.SpatialReference
            ' A missing spatial reference is accepted. Only a geographic one stops the run.
            If Not pSR Is Nothing Then
                Dim iRes As Integer = pSR.IsGeographic
                If iRes Then
                    Dim sMsg As String = ResourceLoader.GetText(50013) & Win32Helper.GetErrorDetail()
                    Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                    Return 1
                End If
            End If

            'Verify the output feature is new
            If OgrLayerInfo.LayerExists([sOutFeatureName], ResourceLoader.GetText(2077)) Then
                Dim sMsg As String = ResourceLoader.GetText(47091) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'set the license level required for this operation
            Call LicenseManager.SetRequiredLevel()
            'are we licensed?
            Dim lFTotal As Integer
            ' The polygon tools use message 47749 for this refusal, not the 47138 used by the
            ' TIN-only tools.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bRet = LicenseManager.CheckLicense(ResourceLoader.GetText(11074)) : sMsgNoNumber = ResourceLoader.GetText(47749) : bContinue = False
            ElseIf Not LicenseSupport.IsLevelLicensed(LicenseSupport.CurrentLevel()) Then
                'if we're authorizing features, does this input have too many?
                If _allowOverwrite Then
                    ' The limit counts TIN samples, not polygon features. A count equal to the
                    ' limit still runs.
                    lFTotal = pLTin.Samples.Count
                    If lFTotal > AppConstants._limitCount Then
                        sMsgNoNumber = ResourceLoader.GetText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.GetText(47506) : bContinue = False
                    Else
                        bContinue = True
                    End If
                Else
                    sMsgNoNumber = ResourceLoader.GetText(47179)
                    bContinue = False
                End If
            Else
                bContinue = True
            End If

            ' sMsgNoNumber is empty on this path, so a Nothing result gets generic failure text.
            If bContinue Then
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47202), sOpSuc, True)

                'call the output Polygon function
                pOutFeat = TinOperations.PolygonVolume(pPolygonIn, [sOutFeatureName], pLTin, [sLevelField], [dLevel])

                'check for successful output
                If pOutFeat IsNot Nothing Then
                    ' The layer is released before its data source, which owns it. Disposing the
                    ' data source closes the output.
                    pOutFeat.Layer.Dispose()
                    pOutFeat.DataSource.Dispose()
                    'Write success to the operations log
                    Call Win32Helper.WriteOperationLog(sTitle, [sInFeatureName], [sOutFeatureName], ResourceLoader.GetText(47213), [sLevelField] & ResourceLoader.GetText(10584) & [dLevel].ToString(), [sInTINName])

                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47222), sOpSuc, True)

                    '-------------------------------
                    'Return success
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    ' Success is reported only after the output is closed and the run, including
                    ' level field, level and TIN name, is logged.
                    Return 0
                Else
                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                    '-------------------------------
                    'Return failure
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 1
                End If
            Else
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                '-------------------------------
                'Return failure
                '-------------------------------
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                Return 1
            End If

        Catch ex As Exception
            '-------------------------------
            'Return exception
            '-------------------------------
            Win32Helper.AddHistoryMessage(ResourceLoader.GetText(13527) & ex.Message & Win32Helper.GetErrorDetail(), sOpSuc, False)
            ' Unhandled exceptions return 1000098, separate from ordinary failure code 1.
            Return 1000098

        Finally
            If pPolygonIn IsNot Nothing Then pPolygonIn.DataSource.Dispose()
            'Stop and clean up the performance timer
            oPerfTimer.Stop()
            ' This runs on every exit. The timing print appears only in debug builds.
            GC.Collect()
            'Print timer result to output pane
            Debug.Print(ResourceLoader.GetText(50643) & oPerfTimer.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Calculate cut and fill volumes for each polygon in a user-specified vector feature, relative to an elevation level
    ''' </summary>
    ''' <param name="sInFeatureName">Name/path of input vector feature</param>
    ''' <param name="sOutFeatureName">Name/path of output vector feature</param>
    ''' <param name="sInTINName">Name/path of input TIN</param>
    ''' <param name="sLevelField">Name of field containing polygon elevation data/datum</param>
    ''' <param name="dLevel">Elevation level to use as cut/fill reference</param>
    ''' <returns>Error code</returns>
    Public Function PolygonCutFillTin(ByVal [sInFeatureName] As String, ByVal sOutFeatureName As String, ByVal sInTINName As String, ByVal sLevelField As String, Optional ByVal [dLevel] As Double = 0.0#) As Integer

        '------------------------------
        'Dimension and populate variables
        '------------------------------
        Dim pPolygonIn As OgrLayerInfo
        ' The same validation order as PolygonVolumeTin: polygons, feature count, TIN, projection,
        ' output, then licence.
        Dim sTitle As String = ResourceLoader.GetText(50686)
        Dim sOpSuc As String = ResourceLoader.GetText(50721)
        Dim pOutFeat As OgrLayerInfo
        Dim bRet As Boolean
        Dim sMsgNoNumber As String = String.Empty
        Dim bContinue As Boolean

        '------------------------------
        'Set up performance timer and execute in Try/Catch/Finally 
        '  block
        '------------------------------
        Dim oPerfTimer As New Stopwatch

        Try
            'reset and start the timer
            oPerfTimer.Reset()
            oPerfTimer.Start()

            'Open the polygon input file and verify that it exists.  Polygon is used
            ' in Try since some files may be defined but their file does not exist.
            pPolygonIn = OgrLayerInfo.OpenLayer([sInFeatureName], String.Empty, False)
            If pPolygonIn Is Nothing Then
                Dim sMsg As String = ResourceLoader.GetText(46949) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'Verify that features exist
            Dim lCount As Long = pPolygonIn.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                Dim sMsg As String = ResourceLoader.GetText(47018) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'Open the input TIN
            Dim pLTin As New GridSettings
            Dim bRet1 As Boolean = pLTin.OpenTin([sInTINName])
            If Not bRet1 Then
                Dim sMsg As String = ResourceLoader.GetText(45638) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If
            'Verify input TIN is projected
            Dim pSR As OSGeo.OSR.SpatialReference = pLTin.SpatialReference
            ' A TIN with no spatial reference passes. A geographic one is refused.
            If Not pSR Is Nothing Then
                Dim iRes As Integer = pSR.IsGeographic
                If iRes Then
                    Dim sMsg As String = ResourceLoader.GetText(50013) & Win32Helper.GetErrorDetail()
                    Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                    Return 1
                End If
            End If

            'Verify the output feature is new
            If OgrLayerInfo.LayerExists([sOutFeatureName], ResourceLoader.GetText(2077)) Then
                Dim sMsg As String = ResourceLoader.GetText(47091) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'set the license level required for this operation
            Call LicenseManager.SetRequiredLevel()
            'are we licensed?
            Dim lFTotal As Integer
            ' The same licence gate as PolygonVolumeTin, refusing with message 47749.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bRet = LicenseManager.CheckLicense(ResourceLoader.GetText(11074)) : sMsgNoNumber = ResourceLoader.GetText(47749) : bContinue = False
            ElseIf Not LicenseSupport.IsLevelLicensed(LicenseSupport.CurrentLevel()) Then
                'if we're authorizing features, does this input have too many?
                If _allowOverwrite Then
                    ' The limit counts TIN samples. Exactly AppConstants._limitCount is allowed.
                    lFTotal = pLTin.Samples.Count
                    If lFTotal > AppConstants._limitCount Then
                        sMsgNoNumber = ResourceLoader.GetText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.GetText(47506) : bContinue = False
                    Else
                        bContinue = True
                    End If
                Else
                    sMsgNoNumber = ResourceLoader.GetText(47179)
                    bContinue = False
                End If
            Else
                bContinue = True
            End If

            ' sMsgNoNumber is empty when continuing, so a Nothing cut/fill result carries only
            ' generic failure text.
            If bContinue Then
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47202), sOpSuc, True)

                'call the output Polygon function
                pOutFeat = TinOperations.PolygonCutFill(pPolygonIn, [sOutFeatureName], pLTin, [sLevelField], [dLevel])

                'check for successful output
                If pOutFeat IsNot Nothing Then
                    ' The layer is disposed before the data source that owns it, which closes the
                    ' output.
                    pOutFeat.Layer.Dispose()
                    pOutFeat.DataSource.Dispose()
                    'Write success to the operations log
                    Call Win32Helper.WriteOperationLog(sTitle, [sInFeatureName], [sOutFeatureName], ResourceLoader.GetText(47213), [sLevelField] & ResourceLoader.GetText(10584) & [dLevel].ToString(), [sInTINName])

                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47222), sOpSuc, True)

                    '-------------------------------
                    'Return success
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 0
                Else
                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                    '-------------------------------
                    'Return failure
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 1
                End If
            Else
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                '-------------------------------
                'Return failure
                '-------------------------------
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                Return 1
            End If

        Catch ex As Exception
            '-------------------------------
            'Return exception
            '-------------------------------
            Win32Helper.AddHistoryMessage(ResourceLoader.GetText(13527) & ex.Message & Win32Helper.GetErrorDetail(), sOpSuc, False)
            ' Unhandled exceptions return 1000098, not 1.
            Return 1000098

        Finally
            If pPolygonIn IsNot Nothing Then pPolygonIn.DataSource.Dispose()
            'Stop and clean up the performance timer
            oPerfTimer.Stop()
            ' This runs on every exit. Timing output only appears in debug builds.
            GC.Collect()
            'Print timer result to output pane
            Debug.Print(ResourceLoader.GetText(50762) & oPerfTimer.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Calculate line-of-sight visibility for a specified set of observers and targets relative to a user-specified TIN
    ''' </summary>
    ''' <param name="sObserverName">Name/path of input vector feature containing observer locations</param>
    ''' <param name="sTargetName">Name/path of input vector feature containing target locations</param>
    ''' <param name="sInTINName">Name/path of input TIN</param>
    ''' <param name="sOutFeatureName">Name/path of output vector feature</param>
    ''' <param name="sObserverField">Name of field containing observer heights in input observer feature</param>
    ''' <param name="sTargetField">Name of field containing target heights in input target feature</param>
    ''' <param name="bCurv">Include curvature calculation (True = yes, False = no)</param>
    ''' <param name="dRefraction">Refraction coefficient value</param>
    ''' <returns>Error code</returns>
    Public Function TinVisibility(ByVal [sObserverName] As String, ByVal [sTargetName] As String, _
                                  ByVal [sInTINName] As String, ByVal [sOutFeatureName] As String, _
                                  Optional ByVal [sObserverField] As String = "", _
                                  Optional ByVal [sTargetField] As String = "", _
                                  Optional ByVal [bCurv] As Boolean = False, Optional ByVal [dRefraction] As Double = 0.0#, _
                                  Optional dRadio As Double = 1) As Integer

        '------------------------------
        'Dimension and populate variables
        '------------------------------
        Dim pObserver As OgrLayerInfo
        ' Observers, targets and TIN are each opened and checked in that order. The first failure
        ' returns 1 with its own message, so later inputs are not opened.
        Dim sTitle As String = ResourceLoader.GetText(50807)
        Dim sOpSuc As String = ResourceLoader.GetText(50834)
        Dim pOutFeat As OgrLayerInfo
        Dim bRet As Boolean
        Dim sMsgNoNumber As String = String.Empty
        Dim bContinue As Boolean

        '--------------------------------------
        'Set up performance timer and execute in Try/Catch/Finally 
        '  block
        '--------------------------------------
        Dim oPerfTimer As New Stopwatch
        Dim pTarget As OgrLayerInfo = Nothing
        Try
            'reset and start the timer
            oPerfTimer.Reset()
            oPerfTimer.Start()

            'Open the observer input file.  Observer is used
            ' in Try since some files may be defined but their file does not exist.
            pObserver = OgrLayerInfo.OpenLayer([sObserverName], String.Empty, False)
            If pObserver Is Nothing Then
                Dim sMsg As String = ResourceLoader.GetText(50863) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'Verify that features exist
            Dim lCount As Long = pObserver.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                Dim sMsg As String = ResourceLoader.GetText(50938) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'open the target input file
            pTarget = OgrLayerInfo.OpenLayer([sTargetName], String.Empty, False)
            If pTarget Is Nothing Then
                Dim sMsg As String = ResourceLoader.GetText(51017) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If
            ' lCount is reused for the target count. The observer count is not needed after its
            ' check.
            lCount = pTarget.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                Dim sMsg As String = ResourceLoader.GetText(51090) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'Open the input TIN
            Dim pLTin As New GridSettings
            Dim bRet1 As Boolean = pLTin.OpenTin([sInTINName])
            If Not bRet1 Then
                Dim sMsg As String = ResourceLoader.GetText(45638) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If
            'Verify input TIN is projected
            Dim pSR As OSGeo.OSR.SpatialReference = pLTin.SpatialReference
            ' A missing spatial reference is accepted. Only a geographic reference is refused.
            If Not pSR Is Nothing Then
                Dim iRes As Integer = pSR.IsGeographic
                If iRes Then
                    Dim sMsg As String = ResourceLoader.GetText(50013) & Win32Helper.GetErrorDetail()
                    Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                    Return 1
                End If
            End If

            'Verify the output feature is new
            If OgrLayerInfo.LayerExists([sOutFeatureName], ResourceLoader.GetText(2077)) Then
                Dim sMsg As String = ResourceLoader.GetText(47091) & Win32Helper.GetErrorDetail()
                Win32Helper.AddHistoryMessage(sMsg, sTitle, False)
                Return 1
            End If

            'set the license level required for this operation
            Call LicenseManager.SetRequiredLevel()
            'are we licensed?
            Dim lFTotal As Integer
            ' The same licence gate as the polygon tools, refusing with message 47749.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) <> 10 Then
                bRet = LicenseManager.CheckLicense(ResourceLoader.GetText(11074)) : sMsgNoNumber = ResourceLoader.GetText(47749) : bContinue = False
            ElseIf Not LicenseSupport.IsLevelLicensed(LicenseSupport.CurrentLevel()) Then
                'if we're authorizing features, does this input have too many?
                If _allowOverwrite Then
                    ' The limit counts TIN samples, not observers or targets. A count equal to the
                    ' limit still runs.
                    lFTotal = pLTin.Samples.Count
                    If lFTotal > AppConstants._limitCount Then
                        sMsgNoNumber = ResourceLoader.GetText(48678) & AppConstants._limitCount.ToString() & ResourceLoader.GetText(47506) : bContinue = False
                    Else
                        bContinue = True
                    End If
                Else
                    sMsgNoNumber = ResourceLoader.GetText(47179)
                    bContinue = False
                End If
            Else
                bContinue = True
            End If

            ' sMsgNoNumber is empty here, so a Nothing line-of-sight result is reported with
            ' generic text only.
            If bContinue Then
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47202), sOpSuc, True)

                'call the line-of-sight function
                pOutFeat = TinOperations.LineOfSight(pObserver, pTarget, pLTin, [sOutFeatureName], [sObserverField], [sTargetField], [bCurv], [dRefraction], dRadio)

                'check for successful output
                If pOutFeat IsNot Nothing Then
                    ' The layer is disposed before the data source that owns it. Disposing the
                    ' data source closes the output.
                    pOutFeat.Layer.Dispose() : pOutFeat.DataSource.Dispose()
                    'Write success to the operations log
                    Call Win32Helper.WriteOperationLog(sTitle, [sInTINName], [sOutFeatureName], ResourceLoader.GetText(47213), [sTargetName] & ResourceLoader.GetText(10584) & [sObserverField] & ResourceLoader.GetText(10584) & [sTargetField], [sObserverName])

                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47222), sOpSuc, True)

                    '-------------------------------
                    'Return success
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    ' Reached only after the output is closed and the run is logged with target
                    ' name, both height fields and observer name.
                    Return 0
                Else
                    'update user
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                    '-------------------------------
                    'Return failure
                    '-------------------------------
                    Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                    Return 1
                End If
            Else
                'update user
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47332) & sMsgNoNumber, sOpSuc, True)

                '-------------------------------
                'Return failure
                '-------------------------------
                Win32Helper.AddHistoryMessage(ResourceLoader.GetText(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            '-------------------------------
            'Return exception
            '-------------------------------
            Win32Helper.AddHistoryMessage(ResourceLoader.GetText(13527) & ex.Message & Win32Helper.GetErrorDetail(), sOpSuc, False)
            ' Unhandled exceptions return 1000098, distinct from failure code 1.
            Return 1000098
        Finally
            If pObserver IsNot Nothing Then pObserver.DataSource.Dispose()
            If pTarget IsNot Nothing Then pTarget.DataSource.Dispose()
            'Stop and clean up the performance timer
            oPerfTimer.Stop()
            ' This runs after every exit, early validation returns included. The timing print
            ' appears only in debug builds.
            GC.Collect()
            'Print timer result to output pane
            Debug.Print(ResourceLoader.GetText(51167) & oPerfTimer.ElapsedMilliseconds)
        End Try

    End Function


End Class
End Namespace
