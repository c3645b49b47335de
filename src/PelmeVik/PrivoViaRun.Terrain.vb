' Runs raster tools for the PrivoViaRun class: reclassifying a raster by value ranges, writing
' raster cell values into a vector layer's field, converting a raster to polygons, aggregating
' cells by an integer factor, and deriving slope, aspect and hillshade surfaces. Most methods
' follow the same path: open the input, refuse an existing output, run the licence tests, validate
' the output path, then hand the opened objects to RasterOperations or RasterAggregator before
' closing, logging and echoing the outcome. A single bSuccess flag carries the licence and path
' results forward, and each method returns 0 on success, 1 on a refused or failed step, and
' 1000098 when an exception is caught. The methods share the class field _allowOverwrite and the
' shared values AppConstants._isLimited and LookupTables._secondaryIndexes. Each Finally block
' closes the input and forces a garbage collection on every exit path.
Imports System.IO

Imports OSGeo.OGR
Imports OSGeo.OSR
Imports OSGeo.GDAL

Imports ETSCommonApp
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

#Region "Class level variables"

#End Region 'Class level variables

#Region "Raster methods"

   ''' <summary>
   ''' Reclassifies sRasterIn into the new raster sRasterOut using the ranges in sReclassFile. It
   ''' returns 0 on success, 1 on any refused or failed step, and 1000098 when an exception is
   ''' caught. The input is checked first, then the output name, the reclass file, the licence and
   ''' the output path, so a run that cannot succeed stops before any licence prompt.
   ''' </summary>
   Public Function ReclassifyRaster(
                              ByVal sRasterIn As String,
                              ByVal sRasterOut As String,
                              ByVal sReclassFile As String,
                              ByVal bNoData As Boolean
                              ) As Int32
      '*******************************************************************************
      'Purpose: Reclassify Raster Values
      '*******************************************************************************
      Dim sFunctionName As String = "ReclassifyRaster"
      ' Progress and outcome messages go to this target. Validation failures before the licence
      ' check go to sFunctionName instead.
      Dim sHistoryOutput As String = "codeHistory"
      ' Holds the reason for a refused step until the final failure message. It stays empty when
      ' the licence and path checks pass but the operation itself returns Nothing.
      Dim sFailureNotes As String = String.Empty

      ' Starts False and is set only by the licence branches and the output path check. When it is
      ' False, the reclassification never runs.
      Dim bSuccess As Boolean

      ' Times the whole call, early returns included, because it is stopped and printed in
      ' Finally.
      Dim swFunctionTimer As New Stopwatch()


      ' Declared outside Try so Finally can close it on every path. It is still Nothing if the
      ' constructor throws.
      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Open raster layers
         '---------------------------------------------------------------------

         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check file overwrite callers
         '---------------------------------------------------------------------
         If RasterFile.RasterExists(sRasterOut) Then
            ' An existing output is never replaced. The run stops with 1 before the reclass file
            ' is read or any licence prompt appears.
            sFailureNotes = "Output raster already exists, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If
         '---------------------------------------------------------------------
         'Create the recode table
         '---------------------------------------------------------------------
         Dim xCellSize As Double = oRasterFcIn.Bands(0).dXCellSize
         ' The interval table takes the first band's cell size as its base value; the binning
         ' itself follows the ranges of the reclass file alone.
         Dim oBinObject As New IntervalCollection(xCellSize)

         ' A False result means the ranges could not be loaded. The run then ends before the
         ' licence check.
         Dim bResult As Boolean = oBinObject.ReadReclassFile(sReclassFile)
         If Not bResult Then
            sFailureNotes = "Failed to read reclass file, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' The first licence test is an arithmetic check on three entries of
         ' LookupTables._secondaryIndexes, read right after CheckLicense runs. If the sum is not
         ' 10, the warning is shown and the run is refused, whatever the user answers.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47138)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' With an invalid key, the run continues only when _allowOverwrite is set, and then in
            ' limited mode. Setting AppConstants._isLimited makes the finished output pass through
            ' Materializer.Materialize further down.
            If _allowOverwrite Then
               AppConstants._isLimited = True
               bSuccess = True
            Else
               ' Without _allowOverwrite, an invalid key refuses the run. The reason comes from a
               ' resource string and ends up in the failure message.
               sFailureNotes = ResourceLoader.GetString(49116)
               bSuccess = False
            End If
         Else
            ' Both tests passed. The shared limited flag is not touched on this branch, so it
            ' keeps whatever value it already had.
            bSuccess = True
         End If

         If bSuccess Then
            ' sFailureNotes is handed to the validator. Whatever it holds afterwards is appended
            ' to the failure message when the path is rejected.
            If OutputValidator.ValidateOutputPath(sRasterOut, sFailureNotes) Then
               bSuccess = True
            Else
               bSuccess = False
            End If
         End If

         If bSuccess Then
            '---------------------------------------------------------------------
            'Make the raster
            '---------------------------------------------------------------------
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            Dim oRasterOut As RasterFile

            ' Writes sRasterOut from the opened input and the interval table, with bNoData
            ' forwarded unchanged. A Nothing result is the only failure signal this method gets
            ' from the operation.
            oRasterOut = RasterOperations.ReclassRasterByRanges(oRasterFcIn, sRasterOut, oBinObject, bNoData)

            ' The input layer is closed as soon as the operation returns, whether or not it
            ' produced an output. Finally still calls Close on the same object.
            oRasterFcIn.CloseRasterLayer()

            If Not oRasterOut Is Nothing Then
               ' Runs when this call or an earlier one set the shared limited flag. The output
               ' must still be open for this step, so it comes before CloseRasterLayer.
               If AppConstants._isLimited Then
                  Materializer.Materialize(oRasterOut)
               End If

               oRasterOut.CloseRasterLayer()

               ' The log records input, output, a status string from resources, and the parameters
               ' joined as reclass file and NoData flag, for example "bins.txt, True".
               Call Win32Helper.LogOperation(sFunctionName, sRasterIn, sRasterOut,
                                       ResourceLoader.GetString(47213),
                                       sReclassFile & ", " & bNoData.ToString(),
                                       "")

               ' On success, a completion line goes to the history target and a closing line to
               ' the caller before 0 is returned.
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            ' Reached when the checks passed but the operation returned Nothing. sFailureNotes is
            ' then usually empty, so only the resource prefix is shown.
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         ' Reached when bSuccess is False. The failure prefix is joined with the licence or path
         ' reason gathered above.
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         ' Any exception, including one thrown while opening the input or reading the reclass
         ' file, is echoed with its message and mapped to 1000098. This lets callers tell it apart
         ' from an ordinary refusal with 1.
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         Return 1000098

      Finally
         ' Finally also runs after every Return inside Try. Close is called here even on the
         ' success path, where CloseRasterLayer already ran.
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         ' Forces collection after every run, success or failure, so GDAL/OGR wrappers that were
         ' not closed explicitly have their finalizers queued before the next tool opens the same
         ' files.
         System.GC.Collect()

         ' Debug.Print is compiled only into debug builds, so release builds report no timing.
         System.Diagnostics.Debug.Print("ReclassifyRaster Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

   ''' <summary>
   ''' Writes the value of the raster cell under each feature of sLayerIn into field sFieldName of
   ''' that same layer, in place. There is no output file, so no existence or path check is made. On
   ''' the limited licence path, a feature-count cap is applied instead of materializing. Returns 0,
   ''' 1 or 1000098 like the other tools.
   ''' </summary>
   Public Function ExtractRasterValues(
                              ByVal sLayerIn As String,
                              ByVal sRasterIn As String,
                              ByVal sFieldName As String
                              ) As Int32
      '*******************************************************************************
      'Purpose: Extract values of SRC raster data cells into DEST vector points
      '*******************************************************************************
      Dim sFunctionName As String = "ExtractRasterValues"
      Dim sHistoryOutput As String = "codeHistory"
      Dim sFailureNotes As String = String.Empty

      Dim bSuccess As Boolean

      Dim swFunctionTimer As New Stopwatch()


      ' Both handles live outside Try so Finally can release them. The vector is opened first, so
      ' an empty layer is rejected without touching the raster.
      Dim oVectorFcIn As OgrLayerInfo = Nothing
      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Open raster and vector layers
         '---------------------------------------------------------------------
         oVectorFcIn = OgrLayerInfo.OpenFeatureClass(sLayerIn, String.Empty, True)
         If oVectorFcIn Is Nothing Then
            sFailureNotes = "Failed to open vector layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         ' A force value of 1 makes OGR count features even when that means scanning the layer, so
         ' the zero test below sees a real count.
         Dim lInFeats As Int64 = oVectorFcIn.Layer.GetFeatureCount(1)

         ' An empty layer has nothing to write to. The run stops with 1 before the raster is
         ' opened or the licence checked.
         If lInFeats = 0 Then
            sFailureNotes = "No features in layer to process, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' Same licence arithmetic as the other tools. This tool reads its refusal texts from
         ' different resource strings.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47749)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' On this limited path the tool sets no shared flag and instead allows at most 100
            ' features. For example, a layer of 100 features passes, while 101 is refused with the
            ' "not recommended" note.
            If _allowOverwrite Then
               '---------------------------------------------------------------------
               'Limit the number of features to process
               '---------------------------------------------------------------------
               Dim lMaxNumfeatures As Int64 = oVectorFcIn.Layer.GetFeatureCount(0)
               If lMaxNumfeatures > 100 Then
                  sFailureNotes = "More than 100 random points is not recommended, "
                  bSuccess = False
               Else
                  bSuccess = True
               End If
            Else
               ' Without _allowOverwrite, an invalid key refuses the run with a resource message.
               sFailureNotes = ResourceLoader.GetString(47179)
               bSuccess = False
            End If
         Else
            bSuccess = True
         End If

         ' The extraction runs only when one of the licence branches set bSuccess. There is no
         ' output path to validate for an in-place update.
         If bSuccess Then
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            ' Returns True only when the cell values were written. On False the run ends with
            ' return code 1.
            Dim bResult As Boolean = RasterOperations.ExtractRasterCellValue(oVectorFcIn, oRasterFcIn, sFieldName)

            '---------------------------------------------------------------------
            'This just saves and writes the attribute table in the feature class
            '---------------------------------------------------------------------
            If bResult Then
               ' Order matters: the layer is released before its data source. Disposing an OGR
               ' data source is what writes pending changes to disk.
               oVectorFcIn.Layer.Dispose()
               oVectorFcIn.DataSource.Dispose()

               ' The output slot of the log is empty because the layer is updated in place. The
               ' field name and the raster path go in the two parameter slots.
               Call Win32Helper.LogOperation(sFunctionName, sLayerIn, "",
                                    ResourceLoader.GetString(47213),
                                    sFieldName,
                                    sRasterIn)

               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            ' ExtractRasterCellValue returned False. sFailureNotes is still empty on this path, so
            ' the message is just the resource prefix.
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         ' Reached for a licence refusal or a layer over the 100-feature cap. The stored note is
         ' appended to the failure prefix.
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         ' Exceptions from opening either layer or from the extraction all end here with 1000098.
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         Return 1000098

      Finally
         ' Disposes the vector data source on every path, then closes the raster. On the success
         ' path the data source was already disposed above.
         If oVectorFcIn IsNot Nothing Then oVectorFcIn.DataSource.Dispose()
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         ' GC.Collect only queues finalizers and does not wait for them, since
         ' WaitForPendingFinalizers is not called.
         System.GC.Collect()

         System.Diagnostics.Debug.Print("ExtractRasterValues Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

   ''' <summary>
   ''' Converts a raster to a polygon feature layer named sOutFeatureName through
   ''' RasterOperations.RasterToPolygons. The input's data type must be in
   ''' AppConstants._supportedDataTypes. The output name is checked with FeatureLayerExists together
   ''' with a second argument read from resources. Returns 0, 1 or 1000098 like the other tools.
   ''' </summary>
   Public Function RasterToPolygons(
                              ByVal sRasterIn As String,
                              ByVal sOutFeatureName As String
                              ) As Int32
      '*******************************************************************************
      'Purpose: Will Convert integer or floating point raster to polygons
      '*******************************************************************************
      Dim sFunctionName As String = "RasterToPolygons"
      Dim sHistoryOutput As String = "codeHistory"
      Dim sFailureNotes As String = String.Empty

      Dim bSuccess As Boolean

      Dim swFunctionTimer As New Stopwatch()

      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Open raster layer
         '---------------------------------------------------------------------

         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check datatype
         '---------------------------------------------------------------------
         Dim eDataType As DataType = oRasterFcIn.DataType
         ' Data types not in the shared supported list stop the run with 1 before any licence
         ' check.
         If Not AppConstants._supportedDataTypes.Contains(eDataType) Then
            sFailureNotes = "Can not process raster datatype, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check vector overwrite callers
         '---------------------------------------------------------------------
         If OgrLayerInfo.FeatureLayerExists(sOutFeatureName, ResourceLoader.GetString(2077)) Then
            ' An existing feature layer of that name is never replaced. The run stops before the
            ' licence prompt.
            sFailureNotes = "Output raster already exists, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' Same licence arithmetic as the other tools. A failed sum shows the warning and refuses
         ' the run.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47138)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' With an invalid key and _allowOverwrite set, the shared limited flag is set. This
            ' method never reads that flag afterwards, so the polygons are written the same way as
            ' in a full run.
            If _allowOverwrite Then
               AppConstants._isLimited = True
               bSuccess = True
            Else
               sFailureNotes = ResourceLoader.GetString(49116)
               bSuccess = False
            End If
         Else
            bSuccess = True
         End If

         ' No output path validation happens before this block. Only the licence result decides
         ' whether the conversion runs.
         If bSuccess Then
            '---------------------------------------------------------------------
            'Make the vector
            '---------------------------------------------------------------------
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            Dim oVectorFcOut As OgrLayerInfo

            ' A Nothing result counts as failure. Otherwise the returned layer and data source are
            ' disposed below to write the new layer out.
            oVectorFcOut = RasterOperations.RasterToPolygons(oRasterFcIn, sOutFeatureName)

            ' The input layer is closed straight after the conversion, before the result is
            ' checked.
            oRasterFcIn.CloseRasterLayer()

            If Not oVectorFcOut Is Nothing Then
               '---------------------------------------------------------------------
               'Close up shop for the feature class and layer
               '   this just saves and writes the attribute table in the feature class
               '---------------------------------------------------------------------
               oVectorFcOut.Layer.Dispose()
               ' The data source is disposed after its layer, which commits the new polygon
               ' features.
               oVectorFcOut.DataSource.Dispose()

               ' No parameters beyond input and output are logged, so both parameter slots are
               ' empty.
               Call Win32Helper.LogOperation(sFunctionName, sRasterIn, sOutFeatureName,
                                      ResourceLoader.GetString(47213),
                                      "",
                                      "")

               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            ' The conversion returned Nothing after passing the licence test, so the message
            ' carries only the resource prefix.
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         ' Reached on a licence refusal, with the stored reason appended.
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         ' Exceptions from opening, type checking or conversion all map to 1000098.
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         Return 1000098

      Finally
         ' Only the input is closed here. The output wrapper is disposed on the success path
         ' alone.
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         System.GC.Collect()

         System.Diagnostics.Debug.Print("RasterToPolygons Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

   ''' <summary>
   ''' Builds a raster with larger cells by passing cellFactor and the parsed options to
   ''' RasterAggregator.AggregateRaster. The options are parsed before the input is opened, and
   ''' unknown option text does not stop the run. Limited-mode outputs are materialized like those
   ''' of the other raster tools. Returns 0, 1 or 1000098.
   ''' </summary>
   Public Function AggregateRaster(
                            ByVal sRasterIn As String,
                            ByVal sOutRasterName As String,
                            ByVal cellFactor As Int32,
                            Optional ByVal aggregationType As String = "Sum",
                            Optional ByVal extentHandlingType As String = "Expand",
                            Optional ByVal ignoreNoData As Boolean = True
                            ) As Int32
      '*******************************************************************************
      'Purpose: Increase raster pixel size
      'by an integer factor
      '*******************************************************************************
      Dim sFunctionName As String = "AggregateRaster"
      Dim sHistoryOutput As String = "codeHistory"
      Dim sFailureNotes As String = String.Empty

      Dim bSuccess As Boolean

      Dim swFunctionTimer As New Stopwatch()


      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Aggregation and extent handling options
         '---------------------------------------------------------------------
         Dim eAggType As RasterAggregation
         ' The option text is uppercased first, so "mean", "Mean" and "MEAN" all select Mean. A
         ' Nothing aggregationType throws here and ends in the 1000098 path.
         Select Case aggregationType.ToUpper
            Case "SUM"
               eAggType = RasterAggregation.Sum
            ' The resource strings are compared against the uppercased input, so they match only
            ' if their own text is uppercase. The English words are accepted either way.
            Case ResourceLoader.GetString(54879), "MINIMUM"
               eAggType = RasterAggregation.Minimum
            Case ResourceLoader.GetString(54901), "MAXIMUM"
               eAggType = RasterAggregation.Maximum
            Case "MEAN"
               eAggType = RasterAggregation.Mean
            Case "MEDIAN"
               eAggType = RasterAggregation.Median
            ' Unknown text such as "avg" only produces a notice and falls back to Sum. The notes
            ' are cleared so the notice is not repeated in a later failure message.
            Case Else
               sFailureNotes = "Unrecognized aggregation type, " & Win32Helper.SysCrLf()
               Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
               sFailureNotes = String.Empty
               eAggType = RasterAggregation.Sum
         End Select

         Dim eExtentType As RasterExtentHandling
         ' Only EXPAND and TRUNCATE are recognised. Anything else, for example "clip", echoes a
         ' notice and falls back to Expand with the notes cleared.
         Select Case extentHandlingType.ToUpper
            Case "EXPAND"
               eExtentType = RasterExtentHandling.Expand
            Case "TRUNCATE"
               eExtentType = RasterExtentHandling.Truncate
            Case Else
               sFailureNotes = "Unrecognized extent handling type, " & Win32Helper.SysCrLf()
               Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
               sFailureNotes = String.Empty
               eExtentType = RasterExtentHandling.Expand
         End Select

         '---------------------------------------------------------------------
         'Open raster layer
         '---------------------------------------------------------------------

         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check file overwrite callers
         '---------------------------------------------------------------------
         If RasterFile.RasterExists(sOutRasterName) Then
            ' An existing output raster is never replaced. The run stops with 1 before the licence
            ' prompt.
            sFailureNotes = "Output raster already exists, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' Same licence arithmetic as the other tools. The refusal texts here use the same
         ' resource IDs as ExtractRasterValues.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47749)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' With an invalid key and _allowOverwrite set, the run continues with the shared
            ' limited flag set. The output is then materialized below.
            If _allowOverwrite Then
               AppConstants._isLimited = True
               bSuccess = True
            Else
               sFailureNotes = ResourceLoader.GetString(47179)
               bSuccess = False
            End If
         Else
            bSuccess = True
         End If

         If bSuccess Then
            ' The validator receives sFailureNotes. Whatever it holds afterwards is shown if the
            ' path is rejected.
            If OutputValidator.ValidateOutputPath(sOutRasterName, sFailureNotes) Then
               bSuccess = True
            Else
               bSuccess = False
            End If
         End If

         If bSuccess Then
            '---------------------------------------------------------------------
            'Make the output raster
            '---------------------------------------------------------------------
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            Dim oRasterOut As RasterFile = Nothing

            ' cellFactor and ignoreNoData are passed through without any check here. The
            ' aggregator receives the parsed enums, not the original strings.
            oRasterOut = RasterAggregator.AggregateRaster(oRasterFcIn, sOutRasterName, cellFactor, eAggType, eExtentType, ignoreNoData)

            If Not oRasterOut Is Nothing Then
               ' Limited mode materializes the output while it is still open, before
               ' CloseRasterLayer.
               If AppConstants._isLimited Then
                  Materializer.Materialize(oRasterOut)
               End If

               oRasterOut.CloseRasterLayer()

               ' Logs the factor and the parsed aggregation, for example "3, Mean". The extent
               ' option and the NoData flag are not logged.
               Call Win32Helper.LogOperation(sFunctionName, sRasterIn, sOutRasterName,
                                 ResourceLoader.GetString(47213),
                                 cellFactor.ToString() & ", " & eAggType.ToString(),
                                 "")

               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            ' The aggregator returned Nothing. Unlike the other raster tools, the input is not
            ' closed early here and is closed only in Finally.
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         ' Reached on a licence or path refusal, with the stored reason appended to the failure
         ' prefix.
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         ' Exceptions, including one from a Nothing option string, are reported and mapped to
         ' 1000098.
         Return 1000098

      Finally
         ' Closes the input on every path, which is the only place this method closes it.
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         System.GC.Collect()

         System.Diagnostics.Debug.Print("AggregateRaster Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

   ''' <summary>
   ''' Derives a slope raster from an elevation raster through RasterOperations.SlopeRasterToDisk,
   ''' forwarding bDegrees unchanged. Inputs in a geographic coordinate system are refused. An input
   ''' with no spatial reference passes that test. Returns 0, 1 or 1000098.
   ''' </summary>
   Public Function RasterSlope(
                              ByVal sRasterIn As String,
                              ByVal sRasterOut As String,
                              ByVal bDegrees As Boolean
                              ) As Int32
      '*******************************************************************************
      'Purpose: Wrapper around GDAL raster derivative to generate a slope surface
      '*******************************************************************************
      Dim sFunctionName As String = "RasterSlope"
      ' Unlike the other tools, messages for this one go to a target named after the function
      ' rather than to codeHistory.
      Dim sHistoryOutput As String = "RasterSlope"
      Dim sFailureNotes As String = String.Empty

      Dim bSuccess As Boolean

      Dim swFunctionTimer As New Stopwatch()

      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Open raster layer
         '---------------------------------------------------------------------

         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check on the layer type
         '---------------------------------------------------------------------
         Dim oSpatialReference As OSGeo.OSR.SpatialReference = oRasterFcIn.SpatialReference
         ' A raster without a spatial reference skips the test and is processed as if it were
         ' projected.
         If oSpatialReference IsNot Nothing Then
            Dim iIsGeographic As Integer = oSpatialReference.IsGeographic()
            ' OSR IsGeographic returns non-zero for latitude/longitude systems, whose degree units
            ' do not match elevation units in metres or feet. A WGS 84 lat/long raster, for
            ' example, returns 1 and stops the run.
            If iIsGeographic <> 0 Then
               sFailureNotes = "Geographic projection is not allowed, " & Win32Helper.SysCrLf()
               Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
               Return 1
            End If
         End If

         '---------------------------------------------------------------------
         'Check file overwrite callers
         '---------------------------------------------------------------------
         If RasterFile.RasterExists(sRasterOut) Then
            ' An existing output is never replaced. The check comes after the projection test and
            ' before the licence prompt.
            sFailureNotes = "Output raster already exists, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' Same licence arithmetic as the other tools. A failed sum shows the warning and refuses
         ' the run.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47138)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' With an invalid key and _allowOverwrite set, the shared limited flag is set so the
            ' output is materialized below.
            If _allowOverwrite Then
               AppConstants._isLimited = True
               bSuccess = True
            Else
               sFailureNotes = ResourceLoader.GetString(49116)
               bSuccess = False
            End If
         Else
            bSuccess = True
         End If

         If bSuccess Then
            ' The validator may put its reason in sFailureNotes, which the failure message then
            ' shows.
            If OutputValidator.ValidateOutputPath(sRasterOut, sFailureNotes) Then
               bSuccess = True
            Else
               bSuccess = False
            End If
         End If

         If bSuccess Then
            '---------------------------------------------------------------------
            'Make the slope raster 
            '---------------------------------------------------------------------
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            Dim oRasterFcOut As RasterFile
            ' A Nothing result is the only failure signal from the slope operation.
            oRasterFcOut = RasterOperations.SlopeRasterToDisk(oRasterFcIn, sRasterOut, bDegrees)

            ' The input layer is closed before the output is checked or materialized.
            oRasterFcIn.CloseRasterLayer()

            If Not oRasterFcOut Is Nothing Then
               If AppConstants._isLimited Then
                  Materializer.Materialize(oRasterFcOut)
               End If

               oRasterFcOut.CloseRasterLayer()

               ' Logs the degrees flag as the text "True" or "False".
               Call Win32Helper.LogOperation(sFunctionName, sRasterIn, sRasterOut,
                                       ResourceLoader.GetString(47213),
                                       bDegrees.ToString(),
                                       "")

               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            ' The slope operation returned Nothing, so only the resource prefix is shown.
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         ' Exceptions map to 1000098 and are echoed to the function-named target.
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         Return 1000098

      Finally
         ' Closes the input even when CloseRasterLayer already ran above.
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         System.GC.Collect()

         System.Diagnostics.Debug.Print("RasterSlope Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

   ''' <summary>
   ''' Derives an aspect raster through RasterOperations.AspectRasterToDisk, with the same
   ''' projection, existence, licence and path checks as RasterSlope. The operation takes no
   ''' options. Returns 0, 1 or 1000098.
   ''' </summary>
   Public Function RasterAspect(
                              ByVal sRasterIn As String,
                              ByVal sRasterOut As String
                              ) As Int32
      '*******************************************************************************
      'Purpose: Wrapper around GDAL raster derivative to generate an aspect surface
      '*******************************************************************************
      Dim sFunctionName As String = "RasterAspect"
      Dim sHistoryOutput As String = "codeHistory"
      Dim sFailureNotes As String = String.Empty

      Dim bSuccess As Boolean

      Dim swFunctionTimer As New Stopwatch()

      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Open raster layer
         '---------------------------------------------------------------------
         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check on the layer type
         '---------------------------------------------------------------------
         Dim oSpatialReference As OSGeo.OSR.SpatialReference = oRasterFcIn.SpatialReference
         ' A missing spatial reference lets the input through. A geographic one stops the run with
         ' 1 before the output check.
         If oSpatialReference IsNot Nothing Then
            Dim iIsGeographic As Integer = oSpatialReference.IsGeographic()
            If iIsGeographic <> 0 Then
               sFailureNotes = "Geographic projection is not allowed, " & Win32Helper.SysCrLf()
               Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
               Return 1
            End If
         End If

         '---------------------------------------------------------------------
         'Check file overwrite callers
         '---------------------------------------------------------------------
         If RasterFile.RasterExists(sRasterOut) Then
            ' An existing output stops the run before any licence prompt.
            sFailureNotes = "Output raster already exists, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' Same licence arithmetic as the other tools. A failed sum shows the warning and refuses
         ' the run.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47138)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' With an invalid key and _allowOverwrite set, the shared limited flag is set for the
            ' materialize step below.
            If _allowOverwrite Then
               AppConstants._isLimited = True
               bSuccess = True
            Else
               sFailureNotes = ResourceLoader.GetString(49116)
               bSuccess = False
            End If
         Else
            bSuccess = True
         End If

         If bSuccess Then
            If OutputValidator.ValidateOutputPath(sRasterOut, sFailureNotes) Then
               bSuccess = True
            Else
               bSuccess = False
            End If
         End If

         If bSuccess Then
            '---------------------------------------------------------------------
            'Make the aspect raster 
            '---------------------------------------------------------------------
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            Dim oRasterFcOut As RasterFile
            ' Returns the written aspect raster, or Nothing, which is treated as failure.
            oRasterFcOut = RasterOperations.AspectRasterToDisk(oRasterFcIn, sRasterOut)

            oRasterFcIn.CloseRasterLayer()

            If Not oRasterFcOut Is Nothing Then
               ' Single-line If: the output is materialized only in limited mode, and before the
               ' close on the next line.
               If AppConstants._isLimited Then Materializer.Materialize(oRasterFcOut)

               oRasterFcOut.CloseRasterLayer()

               ' Aspect has no options, so both parameter slots of the log are empty.
               Call Win32Helper.LogOperation(sFunctionName, sRasterIn, sRasterOut,
                                       ResourceLoader.GetString(47213),
                                       "",
                                       "")

               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         Return 1000098

      Finally
         ' Closes the input on every exit path, after any early return.
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         System.GC.Collect()

         System.Diagnostics.Debug.Print("RasterAspect Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

   ''' <summary>
   ''' Renders a hillshade from an elevation raster lit from azimuth dAz and altitude dAlt. Both
   ''' angles are forwarded unchanged to RasterOperations.HillShadeRasterToDisk with no range check
   ''' here. The checks match RasterSlope. Returns 0, 1 or 1000098.
   ''' </summary>
   Public Function RasterHillshade(
                              ByVal sRasterIn As String,
                              ByVal sRasterOut As String,
                              ByVal dAz As Double,
                              ByVal dAlt As Double
                              ) As Int32
      '*******************************************************************************
      'Purpose: Wrapper around GDAL raster derivative to generate a hillshade surface
      '*******************************************************************************
      Dim sFunctionName As String = "RasterHillshade"
      Dim sHistoryOutput As String = "codeHistory"
      Dim sFailureNotes As String = String.Empty

      Dim bSuccess As Boolean

      Dim swFunctionTimer As New Stopwatch()

      Dim oRasterFcIn As RasterFile = Nothing
      Try

         swFunctionTimer.Reset()
         swFunctionTimer.Start()

         '---------------------------------------------------------------------
         'Open raster layer
         '---------------------------------------------------------------------
         oRasterFcIn = New RasterFile(sRasterIn)
         If oRasterFcIn Is Nothing Then
            sFailureNotes = "Failed to open raster layer, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check on the layer type
         '---------------------------------------------------------------------
         Dim oSpatialReference As OSGeo.OSR.SpatialReference = oRasterFcIn.SpatialReference
         ' A missing spatial reference lets the input through. Only a geographic one is refused.
         If oSpatialReference IsNot Nothing Then
            Dim iIsGeographic As Integer = oSpatialReference.IsGeographic()
            If iIsGeographic <> 0 Then
               sFailureNotes = "Geographic projection is not allowed, " & Win32Helper.SysCrLf()
               Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
               Return 1
            End If
         End If

         '---------------------------------------------------------------------
         'Check file overwrite callers
         '---------------------------------------------------------------------
         If RasterFile.RasterExists(sRasterOut) Then
            ' An existing output stops the run before any licence prompt.
            sFailureNotes = "Output raster already exists, " & Win32Helper.SysCrLf()
            Call Win32Helper.EchoMsgtoCaller(sFailureNotes, sFunctionName, False)
            Return 1
         End If

         '---------------------------------------------------------------------
         'Check the license
         '---------------------------------------------------------------------
         Call LicenseManager.CheckLicense()
         ' Same licence arithmetic as the other tools. A failed sum shows the warning and refuses
         ' the run.
         If Not (2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10) Then
            Dim bLicenseMsgOk As Boolean = LicenseManager.ShowLicenseWarning(ResourceLoader.GetString(11074))
            sFailureNotes = ResourceLoader.GetString(47138)
            bSuccess = False
         ElseIf Not LicenseSupport.IsKeyValid(LicenseSupport.GetLicenseKey()) Then
            ' With an invalid key and _allowOverwrite set, the shared limited flag is set for the
            ' materialize step below.
            If _allowOverwrite Then
               AppConstants._isLimited = True
               bSuccess = True
            Else
               sFailureNotes = ResourceLoader.GetString(49116)
               bSuccess = False
            End If
         Else
            bSuccess = True
         End If

         If bSuccess Then
            If OutputValidator.ValidateOutputPath(sRasterOut, sFailureNotes) Then
               bSuccess = True
            Else
               bSuccess = False
            End If
         End If

         If bSuccess Then
            '---------------------------------------------------------------------
            'Make the hillshade raster 
            '---------------------------------------------------------------------
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47202), sHistoryOutput, True)

            Dim oRasterFcOut As RasterFile
            ' Any angle values reach the operation as given. A Nothing result is treated as
            ' failure.
            oRasterFcOut = RasterOperations.HillShadeRasterToDisk(oRasterFcIn, sRasterOut, dAz, dAlt)

            oRasterFcIn.CloseRasterLayer()

            If Not oRasterFcOut Is Nothing Then
               If AppConstants._isLimited Then Materializer.Materialize(oRasterFcOut)

               oRasterFcOut.CloseRasterLayer()

               ' Logs the angles as azimuth then altitude; dAz 315 and dAlt 45 give "315, 45".
               ' Double.ToString uses the current culture, so 22.5 may appear as "22,5".
               Call Win32Helper.LogOperation(sFunctionName, sRasterIn, sRasterOut,
                                       ResourceLoader.GetString(47213),
                                       dAz.ToString() & ", " & dAlt.ToString(),
                                       "")

               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47222), sHistoryOutput, True)
               Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
               Return 0
            End If

            ' The hillshade operation returned Nothing, so only the resource prefix is shown.
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
            Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
            Return 1
         End If

         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47332) & sFailureNotes, sHistoryOutput, True)
         Call Win32Helper.EchoMsgtoCaller(ResourceLoader.GetString(47241), "", False)
         Return 1

      Catch ExceptionError As Exception
         Call Win32Helper.EchoMsgtoCaller("Unexpected exception error: " & ExceptionError.Message & Win32Helper.SysCrLf(), sHistoryOutput, False)
         Return 1000098

      Finally
         ' Closes the input on every path, including the early returns from the projection and
         ' output checks.
         If oRasterFcIn IsNot Nothing Then oRasterFcIn.Close()
         swFunctionTimer.Stop()

         System.GC.Collect()

         System.Diagnostics.Debug.Print("RasterHillshade Elapsed Time (Ms): " & swFunctionTimer.ElapsedMilliseconds)

      End Try

   End Function

#End Region 'Raster methods

End Class
End Namespace
