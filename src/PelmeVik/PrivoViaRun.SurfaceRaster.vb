' Wraps six operations on surface rasters: volume, cut/fill against a point layer, viewshed from
' observer points, contour lines, sampling features onto a raster as 3D points, and plan
' curvature. Each public function follows the same fixed order: open the inputs, reject a raster
' whose spatial reference is geographic, refuse an output that already exists, pass a licensing
' gate, and then hand the opened objects to a separate operation class. The result is an integer:
' 0 on success, 1 when a check or the operation fails, and 1000098 when an exception is caught.
' Each outcome goes to Win32Helper's log writers. The functions share the _allowOverwrite field
' and the AppConstants._isLimited flag, which the gate sets. Finally blocks close whatever was
' opened, force a garbage collection and print the elapsed time.
Imports GeoData
Imports OSGeo.OSR

Namespace PelmeVik
Partial Public Class PrivoViaRun

#Region "Raster functions"

    ''' <summary>
    ''' Computes a volume from the input raster at dLevel, optionally against a second raster
    ''' sAfterRaster, and writes the result to sRasterOut. It returns 0 only when every check passes
    ''' and RasterOperations.RasterVolume returns a raster.
    ''' </summary>
    Public Function RasterVolume(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal dLevel As Double, _
                                 Optional ByVal sOption As String = "", Optional ByVal sAfterRaster As String = "") As Integer
        ' sFunc is the log source for rejected inputs. sMsg is the log source for progress,
        ' success and failure of the operation itself.
        Dim sFunc As String = ResourceLoader.GetString(55667)
        Dim sMsg As String = ResourceLoader.GetString(55692)
        ' sRelFunc is appended to the failure log line. It stays empty unless the gate or the
        ' validation step assigns a reason, so an operation that fails after a passed gate logs
        ' the failure text alone.
        Dim sRelFunc As String = String.Empty
        Dim bOKRun As Boolean
        ' The stopwatch times the whole call. Its value is printed in Finally through Debug.Print,
        ' which only emits in debug builds.
        Dim sw As Stopwatch = New Stopwatch()
        ' Both rasters are declared outside Try as Nothing, so that Finally can tell which of them
        ' were actually opened before an early return or exception.
        Dim sm As RasterFile = Nothing
        Dim smAfter As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()
            sm = New RasterFile(sRasterIn)
            If sm Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            ' A raster with no spatial reference skips this test and is accepted. Only a reference
            ' for which IsGeographic returns a nonzero value is refused.
            Dim sp As SpatialReference = sm.SpatialReference
            If Not (sp Is Nothing) Then
                Dim iIsGeo As Integer
                iIsGeo = sp.IsGeographic()

                If iIsGeo <> 0 Then
                    Dim sExtraInfo = ResourceLoader.GetString(55306) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If

            ' Existing outputs are never overwritten. The call stops here, before any licensing
            ' work, and the existing file is left untouched.
            If RasterFile.IsFileExist(sRasterOut) Then
                Dim sExtraInfo = ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            ' sAfterRaster is optional. When it is empty, smAfter stays Nothing and is passed to the
            ' volume operation as Nothing. When it is given, its reference must be transformable
            ' from the input raster's reference, and the transformation object itself is not used
            ' afterwards.
            If sAfterRaster <> String.Empty Then
                smAfter = New RasterFile(sAfterRaster)
                Dim spAfter As SpatialReference = smAfter.SpatialReference
                Dim ct As CoordinateTransformation = Nothing
                Dim bIsOK As Boolean = CoordinateMatcher.CheckCoorTransform(sp, spAfter, ct)
                If Not bIsOK Then
                    Dim sExtraInfo = ResourceLoader.GetString(55719) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If
            ' CheckSpace is reached only after every input check has passed. Its result is not
            ' used to decide the run.
            Call LicenseManager.CheckSpace()

            Dim bCheck As Boolean
            ' The gate has three outcomes. If 2 × entry 5 plus entry 2 plus entry 9 of
            ' LookupTables._secondaryIndexes differs from 10, CheckValidation is invoked and the
            ' run is refused. For example, entries of 3, 2 and 2 give 6 + 2 + 2 = 10, so this
            ' branch is skipped. Otherwise, if ProductVersion rejects the hg2Bit value, the run
            ' proceeds in limited mode only when _allowOverwrite is set. In every other case it
            ' runs normally.
            If 10 <> 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) Then
                bCheck = LicenseManager.CheckValidation(ResourceLoader.GetString(11074))
                sRelFunc = ResourceLoader.GetString(47138)
                bOKRun = False
            Else
                If Not LicenseSupport.ProductVersion(LicenseSupport.hg2Bit()) Then
                    If _allowOverwrite Then
                        ' _isLimited is shared state and is only ever set to True in this file, so
                        ' once one call enters limited mode, later calls also see it set.
                        AppConstants._isLimited = True
                        bOKRun = True
                    Else
                        sRelFunc = ResourceLoader.GetString(49116)
                        bOKRun = False
                    End If
                Else
                    bOKRun = True
                End If
            End If

            If bOKRun Then
                ' Validate is consulted only when the gate passed. A False result takes the same
                ' failure path as a refused gate, with sRelFunc appended to the log line.
                bOKRun = OutputValidator.Validate(sRasterOut, sRelFunc)
            End If

            If bOKRun Then
                Win32Helper.subLogWriter(ResourceLoader.GetString(47202), sMsg, True)
                ' smAfter is Nothing when no after-raster was given. The input raster is closed
                ' straight after the operation, because the result is held in smOut.
                Dim smOut As RasterFile = RasterOperations.RasterVolume(sm, sRasterOut, sOption, dLevel, smAfter)
                sm.Close()

                ' A Nothing result means the operation produced no output, so the call returns 1
                ' even though every check passed.
                If Not (smOut Is Nothing) Then
                    If AppConstants._isLimited Then
                        ' In limited mode the output is handed to MsgToAnalyst while it is still
                        ' open, so this must stay before smOut.Close().
                        Call Materializer.MsgToAnalyst(smOut)
                    End If
                    smOut.Close()
                    ' The run log records the function, both paths and the parameters dLevel,
                    ' sOption and sAfterRaster, joined by the separator string 10584.
                    Win32Helper.subRunLogWriter(sFunc, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), _
                                 dLevel.ToString() + ResourceLoader.GetString(10584) + sOption.ToString() + ResourceLoader.GetString(10584) + sAfterRaster, "")
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47222), sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 0
                Else
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            ' Any exception, including one raised while opening inputs or from the operation, is
            ' logged with its message and the last Win32 error. The call then returns 1000098,
            ' which callers can tell apart from the ordinary failure code 1.
            Win32Helper.subLogWriter(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sMsg, False)
            Return 1000098
        Finally
            ' Finally runs on every exit, including the early Return 1 paths, so rasters opened
            ' before a failed check are still closed.
            If sm IsNot Nothing Then sm.Close()
            If smAfter IsNot Nothing Then smAfter.Close()
            sw.Stop()
            ' A full collection is forced on every call, whichever path returned.
            GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.GetString(55895) & sw.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Computes cut/fill from the input raster against a point layer whose elevation values come
    ''' from sElField, and writes a raster to sRasterOut. The layer is checked before the raster is
    ''' opened, so a bad layer fails without touching the raster.
    ''' </summary>
    Public Function RasterCutFill(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                                  ByVal sLayerIn As String, ByVal sElField As String) As Integer
        Dim sFunc As String = ResourceLoader.GetString(55930)
        Dim sMsg As String = ResourceLoader.GetString(55957)
        Dim sRelFunc As String = String.Empty
        Dim bOKRun As Boolean
        Dim sw As Stopwatch = New Stopwatch()
        Dim pt As OgrLayerInfo = Nothing
        Dim sm As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            ' The layer is opened with sElField as its field argument, and the same field name is
            ' passed again to the operation later.
            pt = OgrLayerInfo.Open(sLayerIn, sElField, False)
            If pt Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(55988) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            ' The driver name must match resource 2041 exactly, and this comparison is
            ' case-sensitive. The layer-name test below instead compares upper-cased values, so it
            ' rejects a name that equals resource 2092 in any casing.
            If pt.DriverName <> ResourceLoader.GetString(2041) Then
                Dim sExtraInfo = ResourceLoader.GetString(56055)
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            If pt.LayerName.ToUpper() = ResourceLoader.GetString(2092).ToUpper() Then
                Dim sExtraInfo = ResourceLoader.GetString(56106)
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            ' Passing 1 asks OGR to compute the count even when that is expensive. An empty layer
            ' is rejected before any raster work starts.
            Dim lPointFeatureCount As Long = pt.Layer.GetFeatureCount(1)
            If lPointFeatureCount = 0 Then
                Dim sExtraInfo = ResourceLoader.GetString(56157) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            ' The raster opens only after all layer checks pass. If a later check fails, Finally
            ' still disposes the layer's data source.
            sm = New RasterFile(sRasterIn)
            If sm Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            Dim sp As SpatialReference = sm.SpatialReference
            If Not (sp Is Nothing) Then
                Dim iIsGeo As Integer
                iIsGeo = sp.IsGeographic()

                If iIsGeo <> 0 Then
                    Dim sExtraInfo As String = ResourceLoader.GetString(55306) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If

            If RasterFile.IsFileExist(sRasterOut) Then
                Dim sExtraInfo = ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            ' The input checks are complete at this point, and the licensing gate below is the
            ' same as in RasterVolume.
            Call LicenseManager.CheckSpace()

            Dim bCheck As Boolean
            ' Same three-way gate as RasterVolume, with the same refusal messages 47138 and 49116.
            If 10 <> 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) Then
                bCheck = LicenseManager.CheckValidation(ResourceLoader.GetString(11074))
                sRelFunc = ResourceLoader.GetString(47138)
                bOKRun = False
            Else
                If Not LicenseSupport.ProductVersion(LicenseSupport.hg2Bit()) Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True
                        bOKRun = True
                    Else
                        sRelFunc = ResourceLoader.GetString(49116)
                        bOKRun = False
                    End If
                Else
                    bOKRun = True
                End If
            End If

            If bOKRun Then
                ' The output must pass Validate as well as the earlier existence check before the
                ' operation runs.
                bOKRun = OutputValidator.Validate(sRasterOut, sRelFunc)
            End If

            If bOKRun Then
                Win32Helper.subLogWriter(ResourceLoader.GetString(47202), sMsg, True)
                ' Both the opened layer and the field name go to the operation. The raster is
                ' closed right after, and the layer stays open until Finally.
                Dim smOut As RasterFile = RasterOperations.RasterCutFill(sm, sRasterOut, pt, sElField)
                sm.Close()

                ' No output means the run failed after passing every check, and the call returns
                ' 1.
                If Not (smOut Is Nothing) Then
                    smOut.Close()
                    ' For cut/fill the run log receives the field name and the layer path in the
                    ' two parameter slots.
                    Win32Helper.subRunLogWriter(sFunc, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), sElField, sLayerIn)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47222), sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 0
                Else
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.subLogWriter(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sMsg, False)
            Return 1000098
        Finally
            ' Only the layer's data source is disposed here. Finally handles the layer in every
            ' exit path, whether the call succeeded, failed a check or threw.
            If pt IsNot Nothing Then pt.DataSource.Dispose()
            If sm IsNot Nothing Then sm.Close()
            sw.Stop()
            GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.GetString(56228) & sw.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Computes a viewshed over the input raster from the observer points in sLayerIn and writes a
    ''' raster. The optional parameters default to 0, False and 1.0 (dRadio), and they reach
    ''' ViewshedRunner in a different order from this signature.
    ''' </summary>
    Public Function RasterViewshed(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal sLayerIn As String, _
                                   Optional ByVal sOffsetFieldName As String = "", Optional ByVal dOffB As Double = 0.0, _
                                   Optional ByVal dCutOff As Double = 0.0, Optional ByVal bCurv As Boolean = False, _
                                   Optional ByVal dRefraction As Double = 0.0, Optional ByVal dRadio As Double = 1.0) As Integer

        Dim sFunc As String = ResourceLoader.GetString(56265)
        Dim sMsg As String = ResourceLoader.GetString(56294)
        Dim sRelFunc As String = String.Empty
        Dim bOKRun As Boolean
        Dim sw As Stopwatch = New Stopwatch()
        Dim obsPt As OgrLayerInfo = Nothing
        Dim sm As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            ' The offset field name may be empty, which is its default. It only affects how the
            ' layer is opened and is not passed to ViewshedRunner directly.
            obsPt = OgrLayerInfo.Open(sLayerIn, sOffsetFieldName, False)
            If obsPt Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(46949) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            ' The observer layer's driver is compared against resource 2030, which is a different
            ' string from the one cut/fill requires.
            If obsPt.DriverName <> ResourceLoader.GetString(2030) Then
                Dim sExtraInfo = ResourceLoader.GetString(56325)
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            ' An observer layer with no features is refused here, before the raster is opened.
            Dim lPointFeatureCount As Long = obsPt.Layer.GetFeatureCount(1)
            If lPointFeatureCount = 0 Then
                Dim sExtraInfo = ResourceLoader.GetString(47018) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            sm = New RasterFile(sRasterIn)
            If sm Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            ' A raster with no spatial reference skips the geographic test, as in the other
            ' functions.
            Dim sp As SpatialReference = sm.SpatialReference
            If Not (sp Is Nothing) Then
                Dim iIsGeo As Integer
                iIsGeo = sp.IsGeographic()

                If iIsGeo <> 0 Then
                    Dim sExtraInfo As String = ResourceLoader.GetString(55306) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If

            If RasterFile.IsFileExist(sRasterOut) Then
                Dim sExtraInfo = ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            Call LicenseManager.CheckSpace()

            Dim bCheck As Boolean
            ' Same gate structure as RasterVolume, but the refusal reasons come from 47749 and
            ' 47179 instead of 47138 and 49116.
            If 10 <> 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) Then
                bCheck = LicenseManager.CheckValidation(ResourceLoader.GetString(11074))
                sRelFunc = ResourceLoader.GetString(47749)
                bOKRun = False
            Else
                If Not LicenseSupport.ProductVersion(LicenseSupport.hg2Bit()) Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True
                        bOKRun = True
                    Else
                        sRelFunc = ResourceLoader.GetString(47179)
                        bOKRun = False
                    End If
                Else
                    bOKRun = True
                End If
            End If

            ' There is no OutputValidator.Validate step here, so the output is guarded only by the
            ' earlier existence check.
            If bOKRun Then
                Win32Helper.subLogWriter(ResourceLoader.GetString(47202), sMsg, True)
                ' The argument order is dOffB, bCurv, dRefraction, dRadio, dCutOff, while the
                ' signature order is dOffB, dCutOff, bCurv, dRefraction, dRadio. Keep them aligned
                ' when changing either side. The input raster is not closed here but in Finally.
                Dim smOut As RasterFile = ViewshedRunner.Viewshed(obsPt, sm, sRasterOut, dOffB, bCurv, dRefraction, dRadio, dCutOff)

                If Not (smOut Is Nothing) Then
                    If AppConstants._isLimited Then
                        ' Limited mode passes the still-open viewshed output to MsgToAnalyst
                        ' before closing it.
                        Call Materializer.MsgToAnalyst(smOut)
                    End If
                    smOut.Close()
                    ' The run log parameter string lists the offset field, dOffB, dCutOff, bCurv,
                    ' dRefraction and dRadio in signature order, separated by 10584.
                    Win32Helper.subRunLogWriter(sFunc, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), _
                                 sOffsetFieldName + ResourceLoader.GetString(10584) + _
                                 dOffB.ToString() + ResourceLoader.GetString(10584) + dCutOff.ToString() + ResourceLoader.GetString(10584) + bCurv.ToString() + ResourceLoader.GetString(10584) + _
                                 dRefraction.ToString() + ResourceLoader.GetString(10584) + dRadio.ToString(), sLayerIn)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47222), sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 0
                Else
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.subLogWriter(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sMsg, False)
            Return 1000098
        Finally
            ' Finally releases the observer layer's data source and the raster on every exit path.
            If obsPt IsNot Nothing Then obsPt.DataSource.Dispose()
            If sm IsNot Nothing Then sm.Close()
            sw.Stop()
            GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.GetString(56372) & sw.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Traces contour lines from the input raster, starting at dBaseValue and spaced by dInterval,
    ''' into a vector output named sOutFeatureName. iSmooth and bZ are passed through unchanged to
    ''' BufferSettings.RasterContours.
    ''' </summary>
    Public Function InterplolateContoursRaster(ByVal sRasterIn As String, ByVal sOutFeatureName As String, _
                                               ByVal dBaseValue As Double, ByVal dInterval As Double, _
                                               Optional ByVal iSmooth As Integer = 0, Optional ByVal bZ As Boolean = False) As Integer
        Dim sFunc As String = ResourceLoader.GetString(56411)
        Dim sMsg As String = ResourceLoader.GetString(56464)
        Dim sRelFunc As String = String.Empty
        Dim bOKRun As Boolean
        Dim sw As Stopwatch = New Stopwatch()
        Dim sm As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            sm = New RasterFile(sRasterIn)
            If sm Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            Dim sp As SpatialReference = sm.SpatialReference
            If Not (sp Is Nothing) Then
                Dim iIsGeo As Integer
                iIsGeo = sp.IsGeographic()

                If iIsGeo <> 0 Then
                    Dim sExtraInfo As String = ResourceLoader.GetString(55306) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If

            ' The output is a vector dataset, so its existence is checked through OgrLayerInfo
            ' with resource 2077 as the format argument rather than through RasterFile.
            If OgrLayerInfo.IsFileExist(sOutFeatureName, ResourceLoader.GetString(2077)) Then
                Dim sExtraInfo = ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            Call LicenseManager.CheckSpace()

            Dim bCheck As Boolean
            ' Same gate as the viewshed path, including its refusal messages.
            If 10 <> 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) Then
                bCheck = LicenseManager.CheckValidation(ResourceLoader.GetString(11074))
                sRelFunc = ResourceLoader.GetString(47749)
                bOKRun = False
            Else
                If Not LicenseSupport.ProductVersion(LicenseSupport.hg2Bit()) Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True
                        bOKRun = True
                    Else
                        sRelFunc = ResourceLoader.GetString(47179)
                        bOKRun = False
                    End If
                Else
                    bOKRun = True
                End If
            End If

            If bOKRun Then
                Win32Helper.subLogWriter(ResourceLoader.GetString(47202), sMsg, True)
                ' There is no Validate step for this vector output. The raster stays open through
                ' the call and is closed only in Finally.
                Dim VectorMgr As OgrLayerInfo = BufferSettings.RasterContours(sm, sOutFeatureName, dBaseValue, dInterval, iSmooth, bZ)
                If Not VectorMgr Is Nothing Then
                    ' The layer is released before the data source that holds it, and both are
                    ' released before logging success.
                    VectorMgr.Layer.Dispose()
                    VectorMgr.DataSource.Dispose()
                    ' The run log records dBaseValue, dInterval, iSmooth and bZ in that order.
                    Win32Helper.subRunLogWriter(sFunc, sRasterIn, sOutFeatureName, ResourceLoader.GetString(47213), _
                                 dBaseValue.ToString() + ResourceLoader.GetString(10584) + _
                                 dInterval.ToString() + ResourceLoader.GetString(10584) + _
                                 iSmooth.ToString() + ResourceLoader.GetString(10584) + _
                                 bZ.ToString(), "")

                    Win32Helper.subLogWriter(ResourceLoader.GetString(47222), sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 0
                Else
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.subLogWriter(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sMsg, False)
            Return 1000098
        Finally
            ' Only the input raster needs closing here, because the contour output was already
            ' released on the success path.
            If sm IsNot Nothing Then sm.Close()
            sw.Stop()
            GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.GetString(56531) & sw.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Samples the features of sInFeatureName against the raster sInRasterName at intervals of
    ''' sampleDistance and writes them as 3D points to a vector output. Unlike the other functions,
    ''' the feature layer is the first argument and the raster the third.
    ''' </summary>
    Public Function FeaturesTo3DRaster(ByVal sInFeatureName As String, ByVal sOutFeatureName As String, _
                                       ByVal sInRasterName As String, ByVal sampleDistance As Double) As Integer
        Dim sFunc As String = ResourceLoader.GetString(56594)
        Dim sMsg As String = ResourceLoader.GetString(56631)
        Dim sRelFunc As String = String.Empty
        Dim bOKRun As Boolean
        Dim sw As Stopwatch = New Stopwatch()
        Dim pt As OgrLayerInfo = Nothing
        Dim sm As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            ' The input layer is opened with no field name, and no driver check follows, so any
            ' layer OGR can open is accepted as long as it has features.
            pt = OgrLayerInfo.Open(sInFeatureName, String.Empty, False)
            If pt Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(46949) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            Dim lPointFeatureCount As Long = pt.Layer.GetFeatureCount(1)
            If lPointFeatureCount = 0 Then
                Dim sExtraInfo = ResourceLoader.GetString(47018) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            ' A failure to open this raster logs message 56684 instead of the 52820 used by the
            ' other functions.
            sm = New RasterFile(sInRasterName)
            If sm Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(56684) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            Dim sp As SpatialReference = sm.SpatialReference
            If Not (sp Is Nothing) Then
                Dim iIsGeo As Integer
                iIsGeo = sp.IsGeographic()

                If iIsGeo <> 0 Then
                    Dim sExtraInfo As String = ResourceLoader.GetString(55306) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If

            ' Existence is checked the same way as for the contour output, because the result is a
            ' vector dataset.
            If OgrLayerInfo.IsFileExist(sOutFeatureName, ResourceLoader.GetString(2077)) Then
                Dim sExtraInfo = ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            Call LicenseManager.CheckSpace()

            ' Holds the raster's cell count for the limited-mode size check below.
            Dim lFreePoints As Integer
            Dim bCheck As Boolean
            ' Same first and last branches as the other gates. In the limited branch, this
            ' function does not set _isLimited but caps the raster size instead.
            If 10 <> 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) Then
                bCheck = LicenseManager.CheckValidation(ResourceLoader.GetString(11074))
                sRelFunc = ResourceLoader.GetString(47749)
                bOKRun = False
            Else
                If Not LicenseSupport.ProductVersion(LicenseSupport.hg2Bit()) Then
                    If _allowOverwrite Then
                        ' Limited mode only allows a raster whose Width × Height stays within
                        ' AppConstants._maxFeatures. For example, a 2000 × 3000 raster gives
                        ' 6,000,000 cells, which is refused when the cap is lower. A count exactly
                        ' equal to the cap is allowed.
                        lFreePoints = sm.Width * sm.Height
                        If lFreePoints > AppConstants._maxFeatures Then
                            ' The refusal reason embeds the cap between resources 56773 and 56860,
                            ' so the log shows the limit that was exceeded.
                            sRelFunc = ResourceLoader.GetString(56773) + AppConstants._maxFeatures.ToString() + ResourceLoader.GetString(56860)
                            bOKRun = False
                        Else
                            bOKRun = True
                        End If
                    Else
                        sRelFunc = ResourceLoader.GetString(47179)
                        bOKRun = False
                    End If
                Else
                    bOKRun = True
                End If
            End If

            If bOKRun Then
                Win32Helper.subLogWriter(ResourceLoader.GetString(47202), sMsg, True)
                ' The raster is not closed right after the operation, as in the volume, cut/fill
                ' and curvature paths, but in Finally.
                Dim ptOut As OgrLayerInfo = DensityRasterBuilder.FeaturesTo3DPoints(pt, sOutFeatureName, sm, sampleDistance)
                If Not (ptOut Is Nothing) Then
                    ' The output layer is disposed before its data source, matching the contour
                    ' path.
                    ptOut.Layer.Dispose()
                    ptOut.DataSource.Dispose()
                    ' The run log records sampleDistance, and the raster path goes in the last
                    ' slot.
                    Win32Helper.subRunLogWriter(sFunc, sInFeatureName, sOutFeatureName, ResourceLoader.GetString(47213), _
                                 sampleDistance.ToString(), sInRasterName)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47222), sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 0
                Else
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.subLogWriter(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sMsg, False)
            Return 1000098
        Finally
            ' Both the input layer's data source and the raster are released here on every exit,
            ' including after a successful run.
            If pt IsNot Nothing Then pt.DataSource.Dispose()
            If sm IsNot Nothing Then sm.Close()
            sw.Stop()
            GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.GetString(56875) & sw.ElapsedMilliseconds)
        End Try
    End Function

    ''' <summary>
    ''' Derives a plan-curvature raster from sRasterIn into sRasterOut, with no user parameters. The
    ''' third argument to RasterOperations.PlanCurvature is the fixed resource 57004.
    ''' </summary>
    Public Function RasterPlanCurvature(ByVal sRasterIn As String, ByVal sRasterOut As String) As Integer
        Dim sFunc As String = ResourceLoader.GetString(56922)
        Dim sMsg As String = ResourceLoader.GetString(56961)
        Dim sRelFunc As String = String.Empty
        Dim bOKRun As Boolean
        Dim sw As Stopwatch = New Stopwatch()
        Dim sm As RasterFile = Nothing
        Try
            sw.Reset()
            sw.Start()

            sm = New RasterFile(sRasterIn)
            If sm Is Nothing Then
                Dim sExtraInfo = ResourceLoader.GetString(52820) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If

            Dim sp As SpatialReference = sm.SpatialReference
            ' As elsewhere, only a reference that IsGeographic reports as geographic is refused,
            ' and a missing reference passes.
            If Not (sp Is Nothing) Then
                Dim iIsGeo As Integer
                iIsGeo = sp.IsGeographic()

                If iIsGeo <> 0 Then
                    Dim sExtraInfo = ResourceLoader.GetString(55306) + Win32Helper.GetLastErrorMessage()
                    Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                    Return 1
                End If
            End If

            If RasterFile.IsFileExist(sRasterOut) Then
                Dim sExtraInfo = ResourceLoader.GetString(47091) + Win32Helper.GetLastErrorMessage()
                Win32Helper.subLogWriter(sExtraInfo, sFunc, False)
                Return 1
            End If
            Call LicenseManager.CheckSpace()

            Dim bCheck As Boolean
            ' Same gate as RasterVolume. The added parentheses do not change the sum.
            If 10 <> (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9)) Then
                bCheck = LicenseManager.CheckValidation(ResourceLoader.GetString(11074))
                sRelFunc = ResourceLoader.GetString(47138)
                bOKRun = False
            Else
                If Not LicenseSupport.ProductVersion(LicenseSupport.hg2Bit()) Then
                    If _allowOverwrite Then
                        AppConstants._isLimited = True
                        bOKRun = True
                    Else
                        sRelFunc = ResourceLoader.GetString(49116)
                        bOKRun = False
                    End If
                Else
                    bOKRun = True
                End If
            End If

            If bOKRun Then
                ' This assigns the same result as assigning Validate's return directly, and a
                ' False result leads to the shared failure log.
                If OutputValidator.Validate(sRasterOut, sRelFunc) Then
                    bOKRun = True
                Else
                    bOKRun = False
                End If
            End If

            If bOKRun Then
                Win32Helper.subLogWriter(ResourceLoader.GetString(47202), sMsg, True)
                Dim smOut As RasterFile = RasterOperations.PlanCurvature(sm, sRasterOut, ResourceLoader.GetString(57004))
                ' The input raster is closed once the operation returns, and Finally closes it
                ' again if set.
                sm.Close()

                If Not (smOut Is Nothing) Then
                    If AppConstants._isLimited Then
                        Call Materializer.MsgToAnalyst(smOut)
                    End If
                    smOut.Close()
                    ' Plan curvature has no parameters, so both parameter slots in the run log are
                    ' empty strings.
                    Win32Helper.subRunLogWriter(sFunc, sRasterIn, sRasterOut, ResourceLoader.GetString(47213), "", "")
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47222), sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 0
                Else
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                    Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                    Return 1
                End If
            Else
                Win32Helper.subLogWriter(ResourceLoader.GetString(47332) + sRelFunc, sMsg, True)
                Win32Helper.subLogWriter(ResourceLoader.GetString(47241), "", False)
                Return 1
            End If
        Catch ex As Exception
            Win32Helper.subLogWriter(ResourceLoader.GetString(13527) + ex.Message + Win32Helper.GetLastErrorMessage(), sMsg, False)
            Return 1000098
        Finally
            ' Finally closes the raster, forces collection and prints the elapsed time for every
            ' exit path.
            If sm IsNot Nothing Then sm.Close()
            sw.Stop()
            GC.Collect()
            System.Diagnostics.Debug.Print(ResourceLoader.GetString(57013) & sw.ElapsedMilliseconds)
        End Try
    End Function

#End Region

End Class
End Namespace
