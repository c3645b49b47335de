' Wraps eight raster and vector analysis tools (cost distance, cost allocation, cost path, no-flow
' areas, depression filling, D8 flow direction and accumulation, and Dinf flow direction) so each
' can be called with dataset names and returns an Integer status. Every method follows the same
' sequence: open and check the inputs, refuse an existing output, run the licence calls,
' optionally pass the output name through OutputValidator.Validate, then call the operation in
' FlowTables, GridConstants, D8Tables or AngleTables. The shared flag AppConstants._isLimited, set
' when the licence check fails but _allowOverwrite is True, makes the raster tools call
' Materializer.Materialize on the output before closing it. Each method returns 0 on success, 1 on
' refusal or a Nothing result, and 1000098 on an exception, and its Finally block releases the
' inputs and prints the elapsed time.
Option Strict Off
Option Explicit On

Imports OSGeo.OGR
Imports OSGeo.GDAL
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    ''' <summary>
    ''' Computes a cost-distance raster from the features in sInFeatureName over the cost surface
    ''' sCostRasterName and writes it to sOutRasterName. It returns 0 when FlowTables.CostDistance
    ''' produces a raster, 1 for any refused input, licence or validation step, and 1000098 when an
    ''' exception is caught. The checks run in a fixed order: vector open, feature count, cost
    ''' minimum, output existence, then licence. A failure returns before any later step runs, so
    ''' the licence calls are made only for inputs that have passed every check.
    ''' </summary>
    Public Function CostDistanceRaster( _
    ByVal sInFeatureName As String, _
    ByVal sOutRasterName As String, _
    ByVal sCostRasterName As String, _
    Optional ByVal dCutoff As Double = 0) As Integer

        ' sRoutine titles the input-error dialogs and is the routine name passed to LogOperation.
        ' sBoilerplate titles the progress lines and the exception dialog.
        Dim sRoutine As String = ResourceLoader.hu(58236)
        Dim sBoilerplate As String = ResourceLoader.hu(58273)

        ' Stays empty on every licence path that lets the run go ahead, so a failure message built
        ' later ends with an empty suffix unless a refusing branch filled it in.
        Dim sPrereqErrMsg As String = String.Empty
        ' Despite its name, True means the run may proceed. It starts False and is assigned on
        ' every licence branch before it is read.
        Dim bPrereqError As Boolean
        ' Started before the first input is opened and stopped in Finally, so the printed time
        ' covers refused and failed calls as well as completed ones.
        Dim stpw As New System.Diagnostics.Stopwatch

        ' Both handles are declared outside Try and start as Nothing, so Finally can tell which
        ' ones were actually opened when an early Return or an exception leaves the block.
        Dim VectorDS1 As OgrLayerInfo = Nothing
        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Verify input vector datasources are valid
            VectorDS1 = OgrLayerInfo.Open(sInFeatureName, "", False)
            ' A Nothing result returns 1 before any raster is opened, so Finally finds both
            ' handles still Nothing and only stops the timer.
            If (VectorDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(46949) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Passing 1 as the force argument asks OGR for an exact count even when the driver
            ' must scan the layer to get it. An empty layer is refused with 1 because there is no
            ' source to measure cost from.
            Dim lFeatureCount As Long = VectorDS1.Layer.GetFeatureCount(1)
            If lFeatureCount = 0 Then
                Dim sMsg As String = ResourceLoader.hu(47018) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            'Verify cost raster parameters
            RasterDS1 = New RasterFile(sCostRasterName)
            ' Only the first band's computed minimum is tested, and it must be strictly positive.
            ' A band whose minimum is 0 or -1 is refused, while one whose minimum is 0.5 passes.
            ' The cost raster is opened before this test, so Finally closes it on this refusal
            ' too.
            Dim dMinCost As Double = RasterDS1.Bands(0).ComputedMinimum
            If dMinCost <= 0 Then
                Dim sMsg As String = ResourceLoader.hu(58338)
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            'Also, make sure there is not already an existing output raster
            If RasterFile.Exists(sOutRasterName) Then
                ' An existing output is never replaced: the call returns 1 here, before any
                ' licence call is made.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Called only after every input check has passed.
            Call LicenseManager.xx()

            ' True only when twice entry 5 plus entries 2 and 9 sum to exactly 10. For example,
            ' entries 4, 1 and 1 give 2*4+1+1 = 10 and pass, while 4, 1 and 2 give 11 and fail.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                ' On this branch the run is refused: LicenseManager.xw is called, and the resource
                ' message stored in sPrereqErrMsg is appended to the failure line shown below.
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47749)
                bPrereqError = False
            Else
                ' When LicenseSupport.aam(LicenseSupport.zr()) is False, _allowOverwrite decides
                ' between a limited run and a refusal.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        ' Shared across the class and the other tools. No method in this file sets
                        ' it back to False, so once it is set it stays True for later calls in the
                        ' same process as far as this file goes.
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(47179)
                        bPrereqError = False
                    End If
                Else
                    ' Full run: _isLimited is left as it is, so it keeps any True value that an
                    ' earlier limited call set.
                    bPrereqError = True
                End If
            End If

            ' A cutoff of 0, including the default, is replaced by Single.MaxValue (about
            ' 3.4E+38), so passing 0 and omitting the argument behave alike. A negative cutoff is
            ' passed on unchanged. The substituted value is what gets logged.
            If dCutoff = 0 Then
                dCutoff = Single.MaxValue
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Reached only when the licence branches allowed the run. Validate's result
                ' replaces the flag, so a False here turns into the refusal branch below.
                ' sPrereqErrMsg is still empty at this point.
                bPrereqError = OutputValidator.Validate(sOutRasterName, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    ' Shown before the operation starts, so the user sees progress during a long
                    ' computation.
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    'Run cost distance operation on area of interest and cost raster layers
                    Dim RasterDS2 As RasterFile = FlowTables.CostDistance(VectorDS1, sOutRasterName, RasterDS1, dCutoff)
                    ' Success is decided only by the operation returning a raster. The results
                    ' of Materialize and Close are not tested.
                    If (Not RasterDS2 Is Nothing) Then
                        ' A limited run passes the output through Materialize before it is finished
                        ' with Close.
                        If AppConstants._isLimited Then
                            ' Called only on the limited path and before Close, so it receives the
                            ' still-open output.
                            Materializer.Materialize(RasterDS2)
                        End If
                        ' Finally releases only the inputs, so the output handle returned by the
                        ' operation has to be closed here before the method returns.
                        RasterDS2.Close()
                        ' Records the routine, input, output, a status resource, the cutoff after
                        ' the 0-to-Single.MaxValue substitution, and the cost raster name. A
                        ' default call therefore logs Single.MaxValue, not 0.
                        Call Win32Helper.LogOperation(sRoutine, sInFeatureName, sOutRasterName, ResourceLoader.hu(47213), dCutoff.ToString, sCostRasterName)
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' The only Return 0 in this method; every other exit returns 1 or 1000098.
                        Return 0
                    Else
                        ' The operation returned Nothing. sPrereqErrMsg is empty on this path, so
                        ' the message is the resource text alone.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name, and the message is built the same way as
                    ' in the other refusal branches.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal: sPrereqErrMsg carries the resource message chosen by whichever
                ' licence branch refused the run.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Any exception, including one from opening the cost raster or from the operation
            ' itself, ends here. It is reported with its message and returns 1000098, which
            ' callers can tell apart from the ordinary refusal code 1. Finally still runs
            ' afterwards.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' The vector input is released through its DataSource. The cost raster is closed
            ' whether or not the operation ran.
            If VectorDS1 IsNot Nothing Then VectorDS1.DataSource.Dispose()
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            ' Finally runs on every Return above, so the elapsed time is printed for refused and
            ' failed runs too. The inputs opened here are released just above, and a collection
            ' makes what is left eligible for finalization sooner.
            System.GC.Collect()
            ' Debug.Print is compiled only into DEBUG builds, so release builds print nothing
            ' here.
            System.Diagnostics.Debug.Print(ResourceLoader.hu(58445) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Same sequence as CostDistanceRaster, except that the vector input is opened with sValueField
    ''' and FlowTables.CostAllocation is called. The field name is also included in the logged
    ''' parameters. The return codes are the same: 0, 1 and 1000098.
    ''' </summary>
    Public Function CostAllocationRaster( _
    ByVal sInFeatureName As String, _
    ByVal sOutRasterName As String, _
    ByVal sCostRasterName As String, _
    ByVal sValueField As String, _
    Optional ByVal dCutoff As Double = 0) As Integer

        ' Routine and title resources belong to this tool. The input-error messages reuse the same
        ' resources as CostDistanceRaster.
        Dim sRoutine As String = ResourceLoader.hu(58492)
        Dim sBoilerplate As String = ResourceLoader.hu(58533)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        ' Declared before Try, as in CostDistanceRaster, so Finally can release whichever of the
        ' two was opened.
        Dim VectorDS1 As OgrLayerInfo = Nothing
        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Verify input vector datasources are valid
            VectorDS1 = OgrLayerInfo.Open(sInFeatureName, sValueField, False)
            ' A Nothing result, whatever the reason Open gives it, returns 1 before the cost
            ' raster is opened.
            If (VectorDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(46949) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' An exact count is forced, and an empty layer is refused, just as for cost distance.
            Dim lFeatureCount As Long = VectorDS1.Layer.GetFeatureCount(1)
            If lFeatureCount = 0 Then
                Dim sMsg As String = ResourceLoader.hu(47018) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            'Verify cost raster parameters
            RasterDS1 = New RasterFile(sCostRasterName)
            ' The same strictly-positive rule applies to the first band of the cost raster: a
            ' minimum of 0 is refused.
            Dim dMinCost As Double = RasterDS1.Bands(0).ComputedMinimum
            If dMinCost <= 0 Then
                Dim sMsg As String = ResourceLoader.hu(58338)
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            'Also, make sure there is not already an existing output raster
            If RasterFile.Exists(sOutRasterName) Then
                ' An existing output raster is refused before any licence call.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Licence sequence identical to CostDistanceRaster.
            Call LicenseManager.xx()

            ' The same sum-equals-10 test as in the other tools: for example, entries 3, 2 and 2
            ' give 2*3+2+2 = 10.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47749)
                bPrereqError = False
            Else
                ' A failed check still runs in limited mode when _allowOverwrite is True;
                ' otherwise the run is refused with the resource message stored in sPrereqErrMsg.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        ' Sets the shared flag that the Materialize step below reads.
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(47179)
                        bPrereqError = False
                    End If
                Else
                    ' Full run, with _isLimited left unchanged.
                    bPrereqError = True
                End If
            End If

            ' 0 becomes Single.MaxValue here too. A cutoff of 250 stays 250 and is logged as
            ' "250".
            If dCutoff = 0 Then
                dCutoff = Single.MaxValue
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Validate's result alone decides whether the operation runs once the licence
                ' checks have passed.
                bPrereqError = OutputValidator.Validate(sOutRasterName, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    ' Progress line shown just before FlowTables.CostAllocation is called.
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    'Run cost allocation operation on area of interest and cost raster layers
                    Dim RasterDS2 As RasterFile = FlowTables.CostAllocation(VectorDS1, sOutRasterName, RasterDS1, dCutoff)
                    ' Only a non-Nothing raster counts as success. The result of Close is not
                    ' tested.
                    If (Not RasterDS2 Is Nothing) Then
                        ' A limited run passes the output through Materialize before Close, as in
                        ' CostDistanceRaster.
                        If AppConstants._isLimited Then Materializer.Materialize(RasterDS2)
                        ' The output is closed here because Finally releases only the inputs.
                        RasterDS2.Close()
                        ' The parameter text joins the value field and the cutoff with the
                        ' resource separator. With field ZONE and the default cutoff, this logs
                        ' ZONE, the separator, then Single.MaxValue as text.
                        Call Win32Helper.LogOperation(sRoutine, sInFeatureName, sOutRasterName, ResourceLoader.hu(47213), sValueField & ResourceLoader.hu(10584) & dCutoff.ToString, sCostRasterName)
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' The single success exit of this method.
                        Return 0
                    Else
                        ' The operation returned Nothing, and sPrereqErrMsg is empty on this path.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal, with the branch's message appended.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Any exception is reported with its message and returns 1000098. The vector and cost
            ' inputs are still released in Finally.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' The vector input is released through its DataSource, and the cost raster is closed
            ' if it was opened.
            If VectorDS1 IsNot Nothing Then VectorDS1.DataSource.Dispose()
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            ' Prints the elapsed milliseconds in DEBUG builds only.
            System.Diagnostics.Debug.Print(ResourceLoader.hu(58602) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Traces least-cost paths from the features in sInFeatureName to those in sDestFeatureName
    ''' across sCostRasterName and writes a vector layer named sOutLayer. It returns 0 when
    ''' FlowTables.CostPath returns a layer, 1 on refusal, and 1000098 on an exception. Unlike the
    ''' raster tools, the limited mode here is bounded by the cost raster's cell count, and there is
    ''' no OutputValidator step and no Materialize call.
    ''' </summary>
    Public Function CostPathRaster( _
    ByVal sInFeatureName As String, _
    ByVal sDestFeatureName As String, _
    ByVal sCostRasterName As String, _
    ByVal sOutLayer As String, _
    ByVal sSourceIDField As String, _
    ByVal sDestIDField As String, _
    Optional ByVal dCutoff As Double = 0) As Integer

        ' The cost-minimum refusal below uses its own title resource instead of sRoutine.
        Dim sRoutine As String = ResourceLoader.hu(58653)
        Dim sBoilerplate As String = ResourceLoader.hu(58682)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        ' Three inputs are opened in order: source, destination, cost raster. An early return
        ' leaves the later ones as Nothing, so Finally skips them.
        Dim VectorDS1 As OgrLayerInfo = Nothing
        Dim VectorDS2 As OgrLayerInfo = Nothing
        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Verify input vector datasources are valid
            VectorDS1 = OgrLayerInfo.Open(sInFeatureName, sSourceIDField, False)
            ' The source is opened with sSourceIDField. A Nothing result returns 1 before the
            ' destination is opened.
            If (VectorDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(58739) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' An exact count is forced, and an empty source layer is refused.
            Dim lFeatureCount As Long = VectorDS1.Layer.GetFeatureCount(1)
            If lFeatureCount = 0 Then
                Dim sMsg As String = ResourceLoader.hu(58810) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' The destination is opened only after the source has passed both checks. A refusal
            ' here still has VectorDS1 open, and Finally releases it.
            VectorDS2 = OgrLayerInfo.Open(sDestFeatureName, sDestIDField, False)
            If (VectorDS2 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(58885) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' The count variable is reused for the destination, and an empty destination is
            ' refused with its own message.
            lFeatureCount = VectorDS2.Layer.GetFeatureCount(1)
            If lFeatureCount = 0 Then
                Dim sMsg As String = ResourceLoader.hu(58966) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            'Verify cost raster parameters and output datasource doesn't exist
            RasterDS1 = New RasterFile(sCostRasterName)
            ' The first band's minimum must be above 0 here as well. For example, a minimum of 0
            ' is refused and a minimum of 1 passes.
            Dim dMinCost As Double = RasterDS1.Bands(0).ComputedMinimum
            If dMinCost <= 0 Then
                Dim sMsg As String = ResourceLoader.hu(58338)
                ' This is the one refusal titled by a separate resource instead of sRoutine.
                Call Win32Helper.ShowMessage(sMsg, ResourceLoader.hu(59051), False)
                Return 1
            End If

            'Also, make sure there is not already an existing output layer
            If OgrLayerInfo.Exists(sOutLayer, ResourceLoader.hu(2077)) Then
                ' Output existence is tested as a vector layer through OgrLayerInfo.Exists, not as a
                ' raster file.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                ' The output is checked as a vector layer, using a resource-named driver or format
                ' argument, and an existing one is refused.
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Licence calls are made only after all five input checks have passed.
            Call LicenseManager.xx()

            ' The same weighted-sum test: entries 2, 4 and 2 give 2*2+4+2 = 10 and pass.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47749)
                bPrereqError = False
            Else
                ' On a failed check with _allowOverwrite True, the run is limited by size instead
                ' of by setting _isLimited.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        ' Cell count of the cost raster. A 1000 by 800 raster gives 800000. A
                        ' product beyond the Integer range raises an OverflowException, which the
                        ' Catch turns into 1000098.
                        Dim lCellCount As Integer = CInt(RasterDS1.Width * RasterDS1.Height)
                        ' A count above _maxFeatures is refused, and the message shows the limit
                        ' between two resource texts. For example, with a limit of 500000, 800000
                        ' cells are refused and 400000 cells run.
                        If lCellCount > AppConstants._maxFeatures Then
                            sPrereqErrMsg = ResourceLoader.hu(56773) & AppConstants._maxFeatures.ToString & ResourceLoader.hu(56860)
                            bPrereqError = False
                        Else
                            bPrereqError = True
                        End If
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(47179)
                        bPrereqError = False
                    End If
                Else
                    ' Full run with no size limit.
                    bPrereqError = True
                End If
            End If

            ' A cutoff of 0 becomes Single.MaxValue, as in the raster cost tools.
            If dCutoff = 0 Then
                dCutoff = Single.MaxValue
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' This tool goes straight from the licence checks to the operation, with no
                ' OutputValidator.Validate gate.
                Dim sLogMsg As String = ResourceLoader.hu(47202)
                ' Progress line shown before CostPath; the licence flag alone lets this operation
                ' run.
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                'Run cost path operation on source, destination and cost raster layers
                Dim ReturnLayer As OgrLayerInfo = FlowTables.CostPath(VectorDS1, VectorDS2, RasterDS1, sOutLayer, dCutoff)
                ' Success is decided only by CostPath returning a layer; a Nothing result returns 1.
                If (Not ReturnLayer Is Nothing) Then
                    ' The returned layer is disposed before its DataSource, so the layer is
                    ' released while its source still exists.
                    ReturnLayer.Layer.Dispose()
                    ReturnLayer.DataSource.Dispose()
                    ' Logs both ID fields and the cutoff joined by the resource separator, and
                    ' passes the destination name as the last argument where the other cost tools
                    ' pass the cost raster.
                    Call Win32Helper.LogOperation(sRoutine, sInFeatureName, sOutLayer, ResourceLoader.hu(47213), sSourceIDField & ResourceLoader.hu(10584) & sDestIDField & ResourceLoader.hu(10584) & dCutoff.ToString, sDestFeatureName)
                    sLogMsg = ResourceLoader.hu(47222)
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    ' The only Return 0 of this method.
                    Return 0
                Else
                    ' CostPath returned Nothing, and sPrereqErrMsg is empty on the path that
                    ' reaches here.
                    sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Refusal from the licence or cell-count check, with the chosen message appended.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Any exception, including an overflow from the cell count, is reported with its
            ' message and returns 1000098.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' Each opened vector input is released through its DataSource, and the cost raster is
            ' closed.
            If VectorDS1 IsNot Nothing Then VectorDS1.DataSource.Dispose()
            If VectorDS2 IsNot Nothing Then VectorDS2.DataSource.Dispose()
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            ' Prints the elapsed time in DEBUG builds only.
            System.Diagnostics.Debug.Print(ResourceLoader.hu(59078) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Runs GridConstants.NoFlowAreas on the elevation raster sRasterIn and writes sRasterOut. It
    ''' returns 0 when a raster comes back, 1 on refusal, and 1000098 on an exception. It uses the
    ''' same licence sequence as the cost tools but draws its refusal texts from different
    ''' resources.
    ''' </summary>
    Public Function FindNoFlowAreas( _
    ByVal sRasterIn As String, _
    ByVal sRasterOut As String) As Integer

        ' Routine and title resources belong to this tool.
        Dim sRoutine As String = ResourceLoader.hu(59117)
        Dim sBoilerplate As String = ResourceLoader.hu(59148)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        ' The only input handle. Finally closes it if it was opened.
        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Open raster dataset
            RasterDS1 = New RasterFile(sRasterIn)
            If (RasterDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(52820) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            '...and confirm the output raster doesn't exist yet
            If RasterFile.Exists(sRasterOut) Then
                ' An existing output raster is refused before any licence call.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Called once the input has opened and the output name is free.
            Call LicenseManager.xx()

            ' Passes only when twice entry 5 plus entries 2 and 9 equals 10.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                ' The refusal texts in this group of raster tools come from different resources
                ' than those used by the cost tools.
                sPrereqErrMsg = ResourceLoader.hu(47138)
                bPrereqError = False
            Else
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        ' Limited mode for this tool means its output is passed through
                        ' Materialize below.
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(49116)
                        bPrereqError = False
                    End If
                Else
                    ' Full run, with _isLimited left at its prior value.
                    bPrereqError = True
                End If
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Validate's result decides whether the operation runs. There is no cutoff in this
                ' tool.
                bPrereqError = OutputValidator.Validate(sRasterOut, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)

                    'Run Logical "No Flow" operation on Elevation Raster
                    Dim RasterDS2 As RasterFile = GridConstants.NoFlowAreas(RasterDS1, sRasterOut)
                    ' The input is closed as soon as the operation returns and before the result
                    ' is tested. Finally calls Close on it again.
                    RasterDS1.Close()

                    ' Success is decided only by the operation returning a raster. The results of
                    ' Close and Materialize are not tested.
                    If (Not RasterDS2 Is Nothing) Then
                        ' Reads the shared flag, which a limited run of any tool in this file may
                        ' have set earlier.
                        If AppConstants._isLimited Then
                            ' A limited run passes the output through Materialize before Close, as
                            ' in the cost tools.
                            Materializer.Materialize(RasterDS2)
                        End If

                        ' The output is closed here because Finally closes only the input.
                        RasterDS2.Close()

                        ' Logs with empty parameter and extra fields, since this tool takes only
                        ' an input and an output.
                        Call Win32Helper.LogOperation(sRoutine, sRasterIn, sRasterOut, ResourceLoader.hu(47213), "", "")
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' The only success exit.
                        Return 0
                    Else
                        ' The operation returned Nothing.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal, with its resource message appended.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Reports the exception and returns 1000098.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' The input is closed on every exit, including after the explicit Close on the success
            ' path.
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.hu(59183) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Fills depressions in the elevation raster sRasterIn through GridConstants.FillDepressions
    ''' and writes sRasterOut. The sequence, licence texts and return codes match FindNoFlowAreas.
    ''' </summary>
    Public Function FillDepressions( _
    ByVal sRasterIn As String, _
    ByVal sRasterOut As String) As Integer

        ' Routine and title resources belong to this tool.
        Dim sRoutine As String = ResourceLoader.hu(59224)
        Dim sBoilerplate As String = ResourceLoader.hu(59255)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Open raster dataset
            RasterDS1 = New RasterFile(sRasterIn)
            ' A Nothing handle is refused with 1.
            If (RasterDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(52820) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            '...and confirm the output raster doesn't exist yet
            If RasterFile.Exists(sRasterOut) Then
                ' An existing output raster is refused before the licence calls.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' The licence sequence is the same as in FindNoFlowAreas.
            Call LicenseManager.xx()

            ' The weighted sum must equal exactly 10; for example, entries 3, 3 and 1 give 10.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47138)
                bPrereqError = False
            Else
                ' The limited-or-refused decision works as in the other raster tools.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        ' Sets the flag that the Materialize step below reads.
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(49116)
                        bPrereqError = False
                    End If
                Else
                    bPrereqError = True
                End If
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Validate gates the operation.
                bPrereqError = OutputValidator.Validate(sRasterOut, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)

                    'Run "Fill Depressions" operation on Elevation Raster
                    Dim RasterDS2 As RasterFile = GridConstants.FillDepressions(RasterDS1, sRasterOut)
                    ' The input is released right after the operation and before the result is
                    ' tested.
                    RasterDS1.Close()

                    ' Success is decided only by GridConstants.FillDepressions returning a raster, not
                    ' by the results of Close or Materialize.
                    If (Not RasterDS2 Is Nothing) Then
                        ' Limited runs only.
                        If AppConstants._isLimited Then
                            Materializer.Materialize(RasterDS2)
                        End If

                        ' The output is closed here, since Finally does not touch it.
                        RasterDS2.Close()

                        ' Logs with empty parameters.
                        Call Win32Helper.LogOperation(sRoutine, sRasterIn, sRasterOut, ResourceLoader.hu(47213), "", "")
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' Success exit.
                        Return 0
                    Else
                        ' The operation returned Nothing.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Exception path, returning 1000098.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' Finally closes the input on every exit.
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            ' Prints the elapsed time in DEBUG builds only.
            System.Diagnostics.Debug.Print(ResourceLoader.hu(59288) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Derives a D8 flow-direction raster from the elevation raster sRasterIn through
    ''' D8Tables.FlowDirectionD8 and writes sRasterOut. Its output is the kind of raster that
    ''' FlowAccumulationD8 takes as input, and its checks and return codes match FindNoFlowAreas.
    ''' </summary>
    Public Function FlowDirectionD8( _
    ByVal sRasterIn As String, _
    ByVal sRasterOut As String) As Integer

        ' Routine and title resources belong to this tool.
        Dim sRoutine As String = ResourceLoader.hu(59329)
        Dim sBoilerplate As String = ResourceLoader.hu(59360)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Open raster dataset
            RasterDS1 = New RasterFile(sRasterIn)
            ' A Nothing handle is refused with 1.
            If (RasterDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(52820) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            '...and confirm the output raster doesn't exist yet
            If RasterFile.Exists(sRasterOut) Then
                ' An existing output raster is refused before the licence calls.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Same licence sequence as the other raster tools.
            Call LicenseManager.xx()

            ' The run is allowed only when the weighted sum of the three entries is 10.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47138)
                bPrereqError = False
            Else
                ' Limited mode is available only when _allowOverwrite is True.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        ' The shared flag is set for the Materialize step.
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(49116)
                        bPrereqError = False
                    End If
                Else
                    bPrereqError = True
                End If
            End If


            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Validate gates the operation.
                bPrereqError = OutputValidator.Validate(sRasterOut, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)

                    'Run "flow direction" operation on Elevation Raster
                    Dim RasterDS2 As RasterFile = D8Tables.FlowDirectionD8(RasterDS1, sRasterOut)
                    ' The input is closed once the operation has returned.
                    RasterDS1.Close()

                    ' Success is judged only by a non-Nothing result.
                    If (Not RasterDS2 Is Nothing) Then
                        ' A limited run passes the output through Materialize before Close.
                        If AppConstants._isLimited Then Materializer.Materialize(RasterDS2)

                        ' The output is closed here because Finally handles only the input.
                        RasterDS2.Close()

                        ' Logs with empty parameters.
                        Call Win32Helper.LogOperation(sRoutine, sRasterIn, sRasterOut, ResourceLoader.hu(47213), "", "")
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' Success exit.
                        Return 0
                    Else
                        ' The operation returned Nothing.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Exception path, returning 1000098.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' Finally closes the input.
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.hu(59395) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Computes D8 flow accumulation from the flow-direction raster sRasterIn through
    ''' D8Tables.FlowAccumulationD8 and writes sRasterOut. The input is expected to be a direction
    ''' raster, such as one from FlowDirectionD8, not an elevation raster. The checks and return
    ''' codes match the other raster tools.
    ''' </summary>
    Public Function FlowAccumulationD8( _
    ByVal sRasterIn As String, _
    ByVal sRasterOut As String) As Integer

        ' Routine and title resources belong to this tool.
        Dim sRoutine As String = ResourceLoader.hu(59436)
        Dim sBoilerplate As String = ResourceLoader.hu(59473)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Open raster dataset
            RasterDS1 = New RasterFile(sRasterIn)
            ' A Nothing handle is refused with 1.
            If (RasterDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(52820) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            '...and confirm the output raster doesn't exist yet
            If RasterFile.Exists(sRasterOut) Then
                ' An existing output raster is refused.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            ' Licence calls run only after the input checks.
            Call LicenseManager.xx()

            ' The same sum-equals-10 gate.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47138)
                bPrereqError = False
            Else
                ' Limited mode is used when _allowOverwrite allows it.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(49116)
                        bPrereqError = False
                    End If
                Else
                    bPrereqError = True
                End If
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Validate gates the operation.
                bPrereqError = OutputValidator.Validate(sRasterOut, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)

                    'Run "flow accumulation" operation on Flow Direction Raster
                    Dim RasterDS2 As RasterFile = D8Tables.FlowAccumulationD8(RasterDS1, sRasterOut)
                    ' The input is closed right after the operation.
                    RasterDS1.Close()

                    ' Success is decided only by D8Tables.FlowAccumulationD8 returning a raster.
                    If (Not RasterDS2 Is Nothing) Then
                        ' Limited runs only.
                        If AppConstants._isLimited Then
                            Materializer.Materialize(RasterDS2)
                        End If

                        ' The output is closed here.
                        RasterDS2.Close()

                        ' Logs with empty parameters.
                        Call Win32Helper.LogOperation(sRoutine, sRasterIn, sRasterOut, ResourceLoader.hu(47213), "", "")
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' Success exit.
                        Return 0
                    Else
                        ' The operation returned Nothing.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Exception path, returning 1000098.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' Finally closes the input.
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.hu(59514) & stpw.ElapsedMilliseconds)
        End Try

    End Function

    ''' <summary>
    ''' Runs the AngleTables.FlowDirectionDinf operation on the elevation raster sRasterIn and
    ''' writes the result to sRasterOut. The checks, licence sequence and return codes are the same
    ''' as in FindNoFlowAreas.
    ''' </summary>
    Public Function FlowDirectionDinf( _
    ByVal sRasterIn As String, _
    ByVal sRasterOut As String) As Integer

        ' Routine and title resources belong to this tool.
        Dim sRoutine As String = ResourceLoader.hu(59561)
        Dim sBoilerplate As String = ResourceLoader.hu(59596)

        Dim sPrereqErrMsg As String = String.Empty
        Dim bPrereqError As Boolean
        Dim stpw As New System.Diagnostics.Stopwatch

        Dim RasterDS1 As RasterFile = Nothing
        Try
            stpw.Reset()
            stpw.Start()

            'Open raster dataset
            RasterDS1 = New RasterFile(sRasterIn)
            ' A Nothing handle is refused with 1.
            If (RasterDS1 Is Nothing) Then
                Dim sMsg As String = ResourceLoader.hu(52820) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            '...and confirm the output raster doesn't exist yet
            If RasterFile.Exists(sRasterOut) Then
                ' An existing output raster is refused before any licence call.
                Dim sMsg As String = ResourceLoader.hu(47091) & Win32Helper.GetLineBreak()
                Call Win32Helper.ShowMessage(sMsg, sRoutine, False)
                Return 1
            End If

            Call LicenseManager.xx()

            ' The same weighted-sum gate as the other tools.
            Dim bCanRun As Boolean = (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10)
            If Not bCanRun Then
                Call LicenseManager.xw(ResourceLoader.hu(11074))
                sPrereqErrMsg = ResourceLoader.hu(47138)
                bPrereqError = False
            Else
                ' A failed check leads to limited mode when _allowOverwrite is True.
                If Not LicenseSupport.aam(LicenseSupport.zr()) Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True
                        bPrereqError = True
                    Else
                        sPrereqErrMsg = ResourceLoader.hu(49116)
                        bPrereqError = False
                    End If
                Else
                    bPrereqError = True
                End If
            End If

            'Finally, run operation if all the various prerequisites are met
            If bPrereqError Then
                ' Validate gates the operation.
                bPrereqError = OutputValidator.Validate(sRasterOut, sPrereqErrMsg)
                If bPrereqError Then
                    Dim sLogMsg As String = ResourceLoader.hu(47202)
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)

                    'Run operation on Elevation Raster
                    Dim RasterDS2 As RasterFile = AngleTables.FlowDirectionDinf(RasterDS1, sRasterOut)
                    ' The input is closed right after AngleTables.FlowDirectionDinf returns.
                    RasterDS1.Close()

                    ' Success is decided only by AngleTables.FlowDirectionDinf returning a raster. The
                    ' results of Materialize and Close are not tested.
                    If (Not RasterDS2 Is Nothing) Then
                        ' Limited runs pass the still-open output through Materialize.
                        If AppConstants._isLimited Then Materializer.Materialize(RasterDS2)

                        ' The output is closed here.
                        RasterDS2.Close()

                        ' Logs with empty parameters.
                        Call Win32Helper.LogOperation(sRoutine, sRasterIn, sRasterOut, ResourceLoader.hu(47213), "", "")
                        sLogMsg = ResourceLoader.hu(47222)
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        ' Success exit.
                        Return 0
                    Else
                        ' The operation returned Nothing.
                        sLogMsg = ResourceLoader.hu(47332) & sPrereqErrMsg
                        Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                        sLogMsg = ResourceLoader.hu(47241)
                        Call Win32Helper.ShowMessage(sLogMsg, "", False)
                        Return 1
                    End If
                Else
                    ' Validate refused the output name.
                    Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                    Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                    sLogMsg = ResourceLoader.hu(47241)
                    Call Win32Helper.ShowMessage(sLogMsg, "", False)
                    Return 1
                End If
            Else
                ' Licence refusal.
                Dim sLogMsg As String = ResourceLoader.hu(47332) & sPrereqErrMsg
                Call Win32Helper.ShowMessage(sLogMsg, sBoilerplate, True)
                sLogMsg = ResourceLoader.hu(47241)
                Call Win32Helper.ShowMessage(sLogMsg, "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Exception path, returning 1000098.
            Dim sMsg As String = ResourceLoader.hu(13527) & ex.Message & Win32Helper.GetLineBreak()
            Call Win32Helper.ShowMessage(sMsg, sBoilerplate, False)
            Return 1000098
        Finally
            ' Finally closes the input on every exit.
            If RasterDS1 IsNot Nothing Then RasterDS1.Close()
            stpw.Stop()
            System.GC.Collect()
            ' Prints the elapsed time in DEBUG builds only.
            System.Diagnostics.Debug.Print(ResourceLoader.hu(59637) & stpw.ElapsedMilliseconds)
        End Try

    End Function

End Class
End Namespace
