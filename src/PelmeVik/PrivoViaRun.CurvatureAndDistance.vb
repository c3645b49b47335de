' Wraps raster curvature, Euclidean distance, direction and allocation, weighted Voronoi
' allocation, and cost distance and cost allocation runs in one shared sequence of checks. Each
' method returns 0 on success, 1 on a checked failure and 1000098 when an exception is caught.
' Every method opens its input (a raster for curvature, an OGR layer for the rest) and refuses an
' output path that already exists. It then runs the same license gate, hands the opened input to
' RasterOperations, EuclideanTools, DensityRasterBuilder or FlowTables, and closes the raster that
' comes back. The gate can set the shared AppConstants._isLimited flag, which later decides
' whether Materializer.DeleteMemOutput runs on the result. Successful runs are recorded through
' Win32Helper.ProcessHistoryUpdate, and every Finally block releases the input, forces a garbage
' collection and prints the elapsed time.
Option Explicit On
Imports System.Text
Imports ETSCommonApp
Imports OSGeo.OGR
Imports OSGeo.OSR
Imports OSGeo.GDAL
Imports GeoData

Namespace PelmeVik
    Partial Public Class PrivoViaRun

#Region "Raster Curvature"

        ''' <summary>
        ''' Returns 0 when the curvature raster was produced and closed, 1 when a check, the license
        ''' gate, output validation or the computation stops the run, and 1000098 when an exception
        ''' is caught.
        ''' </summary>
        Public Function RasterProfileCurvature(ByVal sRasterIn As String, ByVal sRasterOut As String) As Integer
            'Profile - Curvature in the direction of the maximum slope.
            Dim sFunRunName As String = "RasterProfileCurvature"
            ' Early input checks log under the plain name in sFunRunName, while progress and
            ' result messages use this bracketed form.
            Dim sLogFnName As String = "[RasterProfileCurvature]"
            Dim sMsg As String = String.Empty
            ' Gate flag: it starts False and must survive both the license branch and
            ' ValidateOutput before any computation happens.
            Dim bPoly As Boolean

            ' The stopwatch is stopped in Finally, so the printed time covers every exit path,
            ' including early returns and exceptions.
            Dim osw As New Stopwatch

            ' Declared outside the Try so the Finally block can close it whichever Return is
            ' taken.
            Dim poRasterDSRaster As RasterFile = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Open rasterdataset
                poRasterDSRaster = New RasterFile(sRasterIn)

                If poRasterDSRaster Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Check if Input is Projected
                Dim iIsGeographic As Integer = 0
                ' When the raster carries no spatial reference, the geographic check is skipped
                ' and the run continues as if the raster were projected.
                Dim poSpatRefRasterIn As SpatialReference = poRasterDSRaster.SpatialReference
                If Not poSpatRefRasterIn Is Nothing Then
                    ' Any nonzero IsGeographic result means geographic, and the run stops.
                    iIsGeographic = poSpatRefRasterIn.IsGeographic()
                    If iIsGeographic Then
                        Call Win32Helper.LogMessage("Input raster is in geographic coordinate system. Projected coordinate system is required." & Win32Helper.GetLineBreak(), sFunRunName, False)
                        Return 1
                    End If
                End If

                'Output check
                If RasterFile.PathExists(sRasterOut) = True Then
                    ' An existing output path always stops the run with 1; nothing here overwrites
                    ' or deletes an existing file.
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                ' Called on every run, before the lookup-table test below reads
                ' LookupTables._secondaryIndexes.
                Call LicenseManager.BoundaryInitialize()

                ' Index 5 counts twice and the total must be exactly 10. For example, values 3, 2
                ' and 2 at indexes 5, 2 and 9 give 2*3+2+2 = 10 and pass, while any other total
                ' shows the license error and blocks the run with message 47138.
                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47138)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    ' With an invalid license, the run goes on in limited mode only when
                    ' _allowOverwrite is True; otherwise it is blocked with message 49116.
                    If _allowOverwrite = True Then
                        ' Shared state: nothing in this file clears AppConstants._isLimited, so
                        ' once set it stays True for every later run in the same process.
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(49116)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                ' Output validation runs only after the license gate passed. A False result blocks
                ' the run, and sMsg, passed in here, is what the failure log appends afterwards.
                If bPoly Then
                    If OutputValidator.ValidateOutput(sRasterOut, sMsg) Then
                        bPoly = True
                    Else
                        bPoly = False
                    End If
                End If

                If bPoly Then
                    ' The start-of-run message is logged only once every check has passed.
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' The resource string 57156 in the third argument is the only thing that
                    ' differs from the call in RasterGeneralCurvature, which passes 57320.
                    poRasterOut = RasterOperations.Curvature(poRasterDSRaster, sRasterOut, ResourceLoader.GetString(57156))
                    ' The input dataset is closed as soon as the computation returns, before the
                    ' output is handled; Finally still calls Close on the same object.
                    Call poRasterDSRaster.CloseDS()

                    ' A Nothing result skips history and falls through to the failure log below
                    ' with a return of 1.
                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            ' In limited mode the result goes through DeleteMemOutput before it is
                            ' closed; with a valid license this step is skipped.
                            Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        ' The output dataset is closed before the history entry and the success
                        ' messages are written.
                        poRasterOut.CloseDS()

                        ' Both parameter strings are empty because curvature takes no settings
                        ' besides the two paths.
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        ' Returning here still runs the Finally block, which closes the input,
                        ' stops the timer and collects garbage.
                        Return 0
                    End If

                    ' On this path sMsg holds whatever the license branch or ValidateOutput left
                    ' in it, and it may be the empty string it started as.
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                ' Reached when the license gate or output validation set bPoly to False; sMsg then
                ' carries the license message or the validation message.
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                ' Any exception inside the Try ends here, and the distinct code 1000098 lets
                ' callers tell it apart from the ordinary failure code 1.
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' Runs after every Return as well, so an input opened before an early failure is
                ' still closed.
                If poRasterDSRaster IsNot Nothing Then poRasterDSRaster.Close()
                osw.Stop()
                ' A full garbage collection is forced on every call, successful or not, after the
                ' native datasets have been closed.
                System.GC.Collect()
                ' Debug.Print is compiled only into debug builds, so release builds record no
                ' timing.
                System.Diagnostics.Debug.Print("RasterProfileCurvature: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

        ''' <summary>
        ''' Follows the same steps and return codes as RasterProfileCurvature; only the resource
        ''' string handed to RasterOperations.Curvature differs.
        ''' </summary>
        Public Function RasterGeneralCurvature(ByVal sRasterIn As String, ByVal sRasterOut As String) As Integer
            'Average of profile and tangential curvature in the direction of maximum slope, multiplied by -1
            Dim sFunRunName As String = "RasterGeneralCurvature"
            Dim sLogFnName As String = "[RasterGeneralCurvature]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            Dim poRasterDSRaster As RasterFile = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Open rasterdataset
                poRasterDSRaster = New RasterFile(sRasterIn)

                If poRasterDSRaster Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(52820) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Check if Input is Projected
                Dim iIsGeographic As Integer = 0
                Dim poSpatRefRasterIn As SpatialReference = poRasterDSRaster.SpatialReference
                If Not poSpatRefRasterIn Is Nothing Then
                    ' IsGeographic returns an Integer, and any nonzero value converts to True in
                    ' the If below.
                    iIsGeographic = poSpatRefRasterIn.IsGeographic()
                    If iIsGeographic Then
                        Call Win32Helper.LogMessage("Input raster is in geographic coordinate system. Projected coordinate system is required." & Win32Helper.GetLineBreak(), sFunRunName, False)
                        Return 1
                    End If
                End If

                'Output check
                If RasterFile.PathExists(sRasterOut) = True Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                ' Same weighted test as the profile method: 2 times index 5 plus indexes 2 and 9
                ' must equal 10, or the run is blocked with message 47138.
                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47138)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(49116)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                If bPoly Then
                    ' As in the profile method, a False validation blocks the run and the failure
                    ' log appends sMsg.
                    If OutputValidator.ValidateOutput(sRasterOut, sMsg) Then
                        bPoly = True
                    Else
                        bPoly = False
                    End If
                End If

                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' Resource string 57320 selects this variant inside
                    ' RasterOperations.Curvature; every other argument matches the profile call.
                    poRasterOut = RasterOperations.Curvature(poRasterDSRaster, sRasterOut, ResourceLoader.GetString(57320))
                    ' The input is closed here and again by Close in Finally, the same order as in
                    ' the profile method.
                    Call poRasterDSRaster.CloseDS()

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' The input raster is closed on every exit, including the early returns for a
                ' geographic input or an existing output.
                If poRasterDSRaster IsNot Nothing Then poRasterDSRaster.Close()
                osw.Stop()
                System.GC.Collect()
                System.Diagnostics.Debug.Print("RasterGeneralCurvature: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

#End Region

#Region "Euclidean Distance and Allocation"

        ''' <summary>
        ''' The public name keeps its spelling as callers use it, while logs and history record
        ''' "EuclideanDistance". It returns 0 on success, 1 on a checked failure and 1000098 on an
        ''' exception.
        ''' </summary>
        Public Function EucledeanDistance(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double) As Integer
            'Calculates the Euclidean Distance Raster from Features
            Dim sFunRunName As String = "EuclideanDistance"
            Dim sLogFnName As String = "[EuclideanDistance]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            ' Held outside the Try so Finally can dispose its data source on every exit.
            Dim oETSVecInFC As OgrLayerInfo = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Check input layers
                Dim lInFeatureCount As Long
                ' An empty field name is passed because distance needs no attribute from the
                ' features.
                oETSVecInFC = OgrLayerInfo.OpenInFC(sInFeatureName, String.Empty, False)
                If oETSVecInFC Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                ' The argument 1 is OGR's force flag, so the count is computed even when the
                ' driver cannot report it cheaply.
                lInFeatureCount = oETSVecInFC.Layer.GetFeatureCount(1)

                ' A layer with zero features stops the run with 1 before any output or license
                ' work is done.
                If lInFeatureCount = 0 Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Output check
                If RasterFile.PathExists(sOutRasterName) = True Then
                    ' Same rule as the curvature methods: an existing output path is never
                    ' overwritten and the run returns 1.
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                ' The test is the same as for curvature, but the distance tools log messages 47749
                ' and 47179 instead of 47138 and 49116.
                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47749)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                ' Unlike the curvature methods, there is no OutputValidator step: passing the
                ' license gate leads straight to the computation.
                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' The cell size goes through unchanged; this method does no range check of its
                    ' own on zero or negative values.
                    poRasterOut = EuclideanTools.EuclideanDistance(oETSVecInFC, sOutRasterName, dCellSize)

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        ' dCellSize.ToString() follows the current culture, so a cell size of 2.5
                        ' is recorded as "2,5" where the comma is the decimal separator.
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString(), "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' In OGR a layer belongs to its data source, so disposing DataSource is how the
                ' opened input is released.
                If oETSVecInFC IsNot Nothing Then oETSVecInFC.DataSource.Dispose()
                osw.Stop()
                System.GC.Collect()
                System.Diagnostics.Debug.Print("EuclideanDistance: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

        ''' <summary>
        ''' Same structure and return codes as EucledeanDistance; only the tool called and the names
        ''' used in logs and history differ.
        ''' </summary>
        Public Function EucledeanDirection(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double) As Integer
            'Calculates the Euclidean Direction Raster from Features
            Dim sFunRunName As String = "EuclideanDirection"
            Dim sLogFnName As String = "[EuclideanDirection]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            Dim oETSVecInFC As OgrLayerInfo = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Check input layers
                Dim lInFeatureCount As Long
                ' As with distance, no attribute field is requested when the layer is opened.
                oETSVecInFC = OgrLayerInfo.OpenInFC(sInFeatureName, String.Empty, False)
                If oETSVecInFC Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                lInFeatureCount = oETSVecInFC.Layer.GetFeatureCount(1)

                If lInFeatureCount = 0 Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Output check
                If RasterFile.PathExists(sOutRasterName) = True Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47749)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' Uses the same layer and cell size as the distance call, and a Nothing result
                    ' falls through to the failure log.
                    poRasterOut = EuclideanTools.EuclideanDirection(oETSVecInFC, sOutRasterName, dCellSize)

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        ' The history entry records only the cell size as its parameter, formatted
                        ' with the current culture.
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString(), "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' Disposing the data source here also covers the early return for an empty layer.
                If oETSVecInFC IsNot Nothing Then oETSVecInFC.DataSource.Dispose()
                osw.Stop()
                System.GC.Collect()
                System.Diagnostics.Debug.Print("EuclideanDirection: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

        ''' <summary>
        ''' Works like EucledeanDistance, but opens the layer with the caller's value field and
        ''' records that field in history.
        ''' </summary>
        Public Function EucledeanAllocation(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sValueField As String) As Integer
            'Calculates the Euclidean Allocation from Features
            Dim sFunRunName As String = "EuclideanAllocation"
            Dim sLogFnName As String = "[EuclideanAllocation]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            Dim oETSVecInFC As OgrLayerInfo = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Check input layers
                Dim lInFeatureCount As Long
                ' sValueField is given to OpenInFC only; the allocation call below receives the
                ' layer and the cell size but not the field name.
                oETSVecInFC = OgrLayerInfo.OpenInFC(sInFeatureName, sValueField, False)
                If oETSVecInFC Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                ' The count includes every feature, whether or not it has a value in sValueField.
                lInFeatureCount = oETSVecInFC.Layer.GetFeatureCount(1)

                If lInFeatureCount = 0 Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Output check
                If RasterFile.PathExists(sOutRasterName) = True Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47749)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' Whatever this call needs from the value field must come through the layer
                    ' opened above.
                    poRasterOut = EuclideanTools.EuclideanAllocation(oETSVecInFC, sOutRasterName, dCellSize)

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Call Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        ' Parameters are joined with resource string 10584 between them; a cell
                        ' size of 30 and field ZONE give "30", then 10584, then "ZONE".
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString() & ResourceLoader.GetString(10584) & sValueField, "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' The input is released here after every outcome, including a Nothing result or an
                ' exception.
                If oETSVecInFC IsNot Nothing Then oETSVecInFC.DataSource.Dispose()
                osw.Stop()
                System.GC.Collect()
                System.Diagnostics.Debug.Print("EuclideanAllocation: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

        ''' <summary>
        ''' dCutoff is optional and defaults to 0 when omitted, and that 0 is passed on unchanged
        ''' and written to history.
        ''' </summary>
        Public Function WeightedVoronoiAllocation(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sValueField As String, ByVal sWeightField As String, Optional ByVal dCutoff As Double = 0) As Integer
            'Calculates Weighted Voronoi Allocation from Features
            Dim sFunRunName As String = "WeightedVoronoiAllocation"
            Dim sLogFnName As String = "[WeightedVoronoiAllocation]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            Dim oETSVecInFC As OgrLayerInfo = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Check input layers
                Dim lInFeatureCount As Long
                ' The layer is opened with the value field, while the weight field is passed by
                ' name to the builder below.
                oETSVecInFC = OgrLayerInfo.OpenInFC(sInFeatureName, sValueField, False)
                If oETSVecInFC Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                ' Zero features end the run with 1 before the license gate is evaluated.
                lInFeatureCount = oETSVecInFC.Layer.GetFeatureCount(1)

                If lInFeatureCount = 0 Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Output check
                If RasterFile.PathExists(sOutRasterName) = True Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47749)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' Argument order differs from the Euclidean tools: the weight field comes
                    ' before the cell size, and the cutoff comes last.
                    poRasterOut = DensityRasterBuilder.WeightedVoronoiAllocation(oETSVecInFC, sOutRasterName, sWeightField, dCellSize, dCutoff)

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Call Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        ' Records cell size, value field, weight field and cutoff in that order;
                        ' 25, ZONE, W and 0 give "25", "ZONE", "W" and "0" with resource string
                        ' 10584 between each pair.
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString() & ResourceLoader.GetString(10584) & sValueField & ResourceLoader.GetString(10584) & sWeightField & ResourceLoader.GetString(10584) & dCutoff.ToString(), "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' The timing printed below covers opening, counting, the license gate and the
                ' build.
                If oETSVecInFC IsNot Nothing Then oETSVecInFC.DataSource.Dispose()
                osw.Stop()
                System.GC.Collect()
                System.Diagnostics.Debug.Print("WeightedVoronoiAllocation: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

        ''' <summary>
        ''' Returns 0 when the cost distance raster was built and closed, 1 on a checked or
        ''' computational failure, and 1000098 on an exception.
        ''' </summary>
        Public Function CostDistanceSource(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sWeightField As String, Optional ByVal dCutoff As Double = 0) As Integer
            Dim sFunRunName As String = "CostDistanceSource"
            Dim sLogFnName As String = "[CostDistanceSource]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            Dim oETSVecInFC As OgrLayerInfo = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Check input layers
                Dim lInFeatureCount As Long
                ' Here the weight field is the one requested when the layer is opened; no value
                ' field is involved.
                oETSVecInFC = OgrLayerInfo.OpenInFC(sInFeatureName, sWeightField, False)
                If oETSVecInFC Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                ' The forced count guards the computation, so an empty layer never reaches
                ' FlowTables.
                lInFeatureCount = oETSVecInFC.Layer.GetFeatureCount(1)

                If lInFeatureCount = 0 Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Output check
                If RasterFile.PathExists(sOutRasterName) = True Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47749)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' Only the layer, path, cell size and cutoff are passed; the weight field
                    ' reaches the computation only through the layer opened with it.
                    poRasterOut = FlowTables.CostDistanceSource(oETSVecInFC, sOutRasterName, dCellSize, dCutoff)

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        ' History lists cell size, weight field and cutoff, separated by resource
                        ' string 10584.
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString() & ResourceLoader.GetString(10584) & sWeightField & ResourceLoader.GetString(10584) & dCutoff.ToString(), "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                ' The data source is disposed even when the layer was opened but a later check
                ' returned early.
                If oETSVecInFC IsNot Nothing Then oETSVecInFC.DataSource.Dispose()
                osw.Stop()
                System.GC.Collect()
                System.Diagnostics.Debug.Print("CostDistanceSource: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

        ''' <summary>
        ''' Combines both fields: the value field is used when opening the layer, and the weight
        ''' field is handed by name to the computation.
        ''' </summary>
        Public Function CostAllocationSource(ByVal sInFeatureName As String, ByVal sOutRasterName As String, ByVal dCellSize As Double, ByVal sValueField As String, ByVal sWeightField As String, Optional ByVal dCutoff As Double = 0) As Integer
            Dim sFunRunName As String = "CostAllocationSource"
            Dim sLogFnName As String = "[CostAllocationSource]"
            Dim sMsg As String = String.Empty
            Dim bPoly As Boolean

            Dim osw As New Stopwatch

            Dim oETSVecInFC As OgrLayerInfo = Nothing
            Try
                osw.Reset()
                osw.Start()

                'Check input layers
                Dim lInFeatureCount As Long
                ' Unlike CostDistanceSource, the layer is opened with sValueField rather than the
                ' weight field.
                oETSVecInFC = OgrLayerInfo.OpenInFC(sInFeatureName, sValueField, False)
                If oETSVecInFC Is Nothing Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                lInFeatureCount = oETSVecInFC.Layer.GetFeatureCount(1)

                If lInFeatureCount = 0 Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                'Output check
                If RasterFile.PathExists(sOutRasterName) = True Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak(), sFunRunName, False)
                    Return 1
                End If

                Dim bLicMsg As Boolean
                Call LicenseManager.BoundaryInitialize()

                If (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) <> 10 Then
                    bLicMsg = LicenseManager.ShowLicenseError(ResourceLoader.GetString(11074))
                    sMsg = ResourceLoader.GetString(47749)
                    bPoly = False
                ElseIf Not LicenseSupport.IsValidLicense(LicenseSupport.ReadLicense()) Then
                    If _allowOverwrite = True Then
                        AppConstants._isLimited = True
                        bPoly = True
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bPoly = False
                    End If
                Else
                    bPoly = True
                End If

                If bPoly Then
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47202), sLogFnName, True)

                    Dim poRasterOut As RasterFile
                    ' As in the weighted Voronoi call, the weight field is passed before the cell
                    ' size, and the cutoff defaults to 0 when omitted.
                    poRasterOut = FlowTables.CostAllocationSource(oETSVecInFC, sOutRasterName, sWeightField, dCellSize, dCutoff)

                    If Not poRasterOut Is Nothing Then
                        If AppConstants._isLimited = True Then
                            Materializer.DeleteMemOutput(poRasterOut)
                        End If

                        Call poRasterOut.CloseDS()

                        ' Uses the same four-part history string as WeightedVoronoiAllocation:
                        ' cell size, value field, weight field and cutoff.
                        Call Win32Helper.ProcessHistoryUpdate(sFunRunName, sInFeatureName, sOutRasterName, ResourceLoader.GetString(47213), dCellSize.ToString() & ResourceLoader.GetString(10584) & sValueField & ResourceLoader.GetString(10584) & sWeightField & ResourceLoader.GetString(10584) & dCutoff.ToString(), "")

                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47222), sLogFnName, True)
                        Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                        Return 0
                    End If

                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                    Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If

                Call Win32Helper.LogMessage(ResourceLoader.GetString(47332) & sMsg, sLogFnName, True)
                Call Win32Helper.LogMessage(ResourceLoader.GetString(47241), "", False)
                Return 1

            Catch ex As Exception
                Call Win32Helper.LogMessage(ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak(), sLogFnName, False)
                Return 1000098
            Finally
                If oETSVecInFC IsNot Nothing Then oETSVecInFC.DataSource.Dispose()
                osw.Stop()
                System.GC.Collect()
                ' The elapsed time is read after the stopwatch stops and after the forced
                ' collection, and it is printed in debug builds only.
                System.Diagnostics.Debug.Print("CostAllocationSource: MILLISECONDS = " & osw.ElapsedMilliseconds)
            End Try

        End Function

#End Region

    End Class
End Namespace
