' Wraps a set of TIN operations from TinOperations (create, modify, clip, erase, project,
' difference and node extraction) as public functions that return 0 on success and a nonzero code
' otherwise. Each function follows the same path. It starts a stopwatch, validates its inputs and
' refuses an output name that already exists. It then runs a license gate built from
' LicenseManager, LookupTables and LicenseSupport, and only if that gate allows it does it pass
' the loaded inputs to the matching TinOperations routine. Feedback goes through
' Win32Helper.ShowMessage, and each success is recorded with Win32Helper.LogOperation. The
' constructor must run first because it fixes _allowOverwrite, which lets a machine without a
' valid license still run jobs in a limited form.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun
    ''' <summary>
    ''' Decides whether a machine that fails LicenseSupport.IsValidLicense may still run jobs in
    ''' limited form. It starts False, and only the constructor can set it True.
    ''' </summary>
    Dim _allowOverwrite As Boolean = False

    ''' <summary>
    ''' Fixes _allowOverwrite for the life of this instance. The code that LookupTables.ComputeCode
    ''' computes from sSource must match LookupTables.GetExpectedCode exactly; otherwise the flag
    ''' stays False and unlicensed jobs are refused. Passing bInit False skips
    ''' EncodedLabels.Initialize, which leaves that step to the caller.
    ''' </summary>
    Public Sub New(Optional ByVal bInit As Boolean = True, Optional ByVal sSource As String = "EE81EF21TE65OE85UH21")

        If bInit = True Then
            EncodedLabels.Initialize()
        End If
        ' A mismatch leaves the flag False silently: no message is shown and no exception is
        ' raised.
        If LookupTables.ComputeCode(sSource) = LookupTables.GetExpectedCode() Then _allowOverwrite = True


    End Sub

#Region "Create Tin function"
    ''' <summary>
    ''' Opens sInFeatureName with height field sZfield and passes it to TinOperations.CreateTin to
    ''' build sOutTinName. Returns 0 only when that call gives back a TIN. Every validation failure,
    ''' license refusal, Nothing result or caught exception returns 1.
    ''' </summary>
    Public Function CreateTin(sInFeatureName As String, sOutTinName As String, sZfield As String, sInterpolate As String) As Integer
        Dim sTitle As String = ResourceLoader.GetString(46909)

        Dim sMsgTitle As String = ResourceLoader.GetString(46928)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean
        ' Used for timing only. Finally prints the elapsed milliseconds on every exit, so early
        ' validation returns are timed as well.
        Dim swCreateTin As New Stopwatch


        ' Declared outside Try so Finally can reach it. It stays Nothing when opening fails, and
        ' Finally checks for that before disposing.
        Dim ipInputFeatureClass As OgrLayerInfo = Nothing
        Try
            swCreateTin.Reset()
            swCreateTin.Start()
            ipInputFeatureClass = OgrLayerInfo.Open(sInFeatureName, sZfield, False)
            ' A Nothing result means the layer could not be opened with this field. The job ends
            ' with code 1 before any other check runs.
            If ipInputFeatureClass Is Nothing Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            Dim lFeatureCount As Int64 = ipInputFeatureClass.Layer.GetFeatureCount(1)
            ' A zero count ends the job before the license gate runs, so an empty layer never
            ' reaches LicenseManager.
            If lFeatureCount = 0 Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            ' The job refuses to overwrite. If a TIN already exists under the output name it stops
            ' here, so this method never replaces existing output.
            If GridSettings.Exists(sOutTinName) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()

                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            ' The license gate starts here, after all input checks have passed, so bad input is
            ' always reported before any license refusal. Refresh is called before the lookup
            ' values and the license are read below.
            LicenseManager.Refresh()
            ' Twice entry 5 plus entry 2 plus entry 9 of LookupTables._secondaryIndexes must equal
            ' 10. For example, values 3, 2 and 2 give 6 + 2 + 2 = 10 and pass. Values 3, 2 and 3
            ' give 11 and lead to the refusing Else branch.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                ' Once the lookup check passes, a valid license for this machine's id allows the
                ' full job. Without one, _allowOverwrite decides between limited mode and refusal.
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        ' Sets the shared limited flag that is passed to TinOperations.CreateTin
                        ' below. Nothing in this class sets it back to False.
                        AppConstants._isLimited = True
                        bSkeletonsAllowed = True

                    Else
                        ' This reason is appended after message 47332 when the refusal is shown
                        ' below.
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                ' A failed lookup check is reported through LicenseManager.Report, and the job is
                ' refused with message 47138 as the reason.
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                sMsg = ResourceLoader.GetString(47138)
                bSkeletonsAllowed = False
            End If
            ' Removes every match of the pattern held in resource 3698 from sInterpolate. Both
            ' TinOperations and the log entry then receive the same cleaned value.
            sInterpolate = Text.RegularExpressions.Regex.Replace(sInterpolate, ResourceLoader.GetString(3698), "")

            ' Only this branch calls TinOperations. A Nothing result counts as failure and shows
            ' message 47332 followed by sMsg, which is still empty on a licensed run.
            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                ' Passes the shared flag's current value, which may have been set True above or by
                ' an earlier job.
                Dim ipTin As GridSettings = TinOperations.CreateTin(ipInputFeatureClass, sOutTinName, sZfield, sInterpolate, AppConstants._isLimited)
                If ipTin IsNot Nothing Then
                    ' The parameter field joins the height field and the cleaned interpolation
                    ' string with the separator from resource 10584. The last argument is empty
                    ' because there is no second input.
                    Win32Helper.LogOperation(sTitle, sInFeatureName, sOutTinName, ResourceLoader.GetString(47213), sZfield & ResourceLoader.GetString(10584) & sInterpolate, "")
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    ' Each job ends with this message shown with an empty title once its input checks
                    ' have passed, whether it then succeeds, fails or is refused.
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            ' Any exception from opening, the license calls or TinOperations ends here with code
            ' 1, the same code as a refusal. Callers cannot tell the two apart by return value.
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            Return 1
        Finally
            ' Releases the input data source whether the job succeeded, was refused or threw. It
            ' is skipped when opening failed and the variable is still Nothing.
            If ipInputFeatureClass IsNot Nothing Then ipInputFeatureClass.DataSource.Dispose()
            swCreateTin.Stop()
            ' Forces a collection on every exit path before the timing line is printed.
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(47347) & swCreateTin.ElapsedMilliseconds)
        End Try
    End Function

#End Region
#Region "Modify Tin function"
    ''' <summary>
    ''' Adds the features of sInFeatureName to the existing TIN sInTinName through
    ''' TinOperations.ModifyTin and writes the result as sOutTinName. Height and interpolation are
    ''' handled as in CreateTin. Returns 0 only when a TIN comes back, and 1 for validation
    ''' failures, refusals, Nothing results and caught exceptions.
    ''' </summary>
    Public Function ModifyTin(sInTinName As String, sInFeatureName As String, sOutTinName As String, sZfield As String, sInterpolate As String) As Integer
        Dim sTitle As String = ResourceLoader.GetString(42066)

        Dim sMsgTitle As String = ResourceLoader.GetString(47388)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean
        Dim swModifyTin As New Stopwatch


        Dim ipInputFeatureClassAdd As OgrLayerInfo = Nothing
        Try
            swModifyTin.Reset()
            swModifyTin.Start()

            ' First check if TIN exists
            Dim inputTin1 As New GridSettings
            ' Load both proves that the input TIN exists and fills inputTin1. The same object is
            ' used for the node count in the license gate and is passed to
            ' TinOperations.ModifyTin.
            Dim bcheck = inputTin1.Load(sInTinName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(45638) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            '**********************************
            ' Check if input feature class to be added exists
            '**********************************
            ipInputFeatureClassAdd = OgrLayerInfo.Open(sInFeatureName, sZfield, False)
            ' These are the same open and zero-count checks as in CreateTin, applied to the layer
            ' being added.
            If ipInputFeatureClassAdd Is Nothing Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(46949) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            Dim lFeatureCount As Int64 = ipInputFeatureClassAdd.Layer.GetFeatureCount(1)
            If lFeatureCount = 0 Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47018) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            ' The output name is checked only after both inputs, so input errors are reported
            ' first.
            If GridSettings.Exists(sOutTinName) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()

                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            LicenseManager.Refresh()
            ' The lookup sum is the same as in CreateTin; a failure is reported and refused with
            ' message 47138.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        Dim lTinNodesCount As Integer = inputTin1.Samples.Count
                        If lTinNodesCount > AppConstants._limitCount Then
                            sMsg = ResourceLoader.GetString(47409) & AppConstants._limitCount.ToString & ResourceLoader.GetString(47506)
                            bSkeletonsAllowed = False
                        End If
                        AppConstants._isLimited = True
                        bSkeletonsAllowed = True

                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                sMsg = ResourceLoader.GetString(47138)
                bSkeletonsAllowed = False
            End If
            ' Cleans sInterpolate the same way as CreateTin does.
            sInterpolate = Text.RegularExpressions.Regex.Replace(sInterpolate, ResourceLoader.GetString(3698), "")

            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                ' Receives the TIN loaded at the start and the open layer, along with the shared
                ' limited flag.
                Dim ipTin As GridSettings = TinOperations.ModifyTin(inputTin1, ipInputFeatureClassAdd, sOutTinName, sZfield, sInterpolate, AppConstants._isLimited)
                If ipTin IsNot Nothing Then
                    ' Unlike CreateTin's entry, this one appends the limited flag as text after a
                    ' second separator from resource 10584. For example, with field Z, separator
                    ' s, interpolation linear and flag True, the field reads Z s linear s True.
                    ' The added layer's name goes in the last argument.
                    Win32Helper.LogOperation(sTitle, sInTinName, sOutTinName, ResourceLoader.GetString(47213), sZfield & ResourceLoader.GetString(10584) & sInterpolate & ResourceLoader.GetString(10584) & AppConstants._isLimited, sInFeatureName)
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            ' Exceptions return 1 here, as in CreateTin.
            Return 1
        Finally
            ' Releases the added layer's data source on every exit once it has been opened.
            If ipInputFeatureClassAdd IsNot Nothing Then ipInputFeatureClassAdd.DataSource.Dispose()
            swModifyTin.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(47347) & swModifyTin.ElapsedMilliseconds)
        End Try
    End Function
#End Region

#Region "clip tin with polygons function"
    ''' <summary>
    ''' Passes TIN sInTinName and the polygon layer clipLayerName to TinOperations.ClipWithPolygons
    ''' to write sOutTinName. Returns 0 on success and 1 for validation failures, refusals or a
    ''' Nothing result. A caught exception returns 1000098, so callers can tell a thrown error from
    ''' a plain failure.
    ''' </summary>
    Public Function ClipTinWithPolygons(sInTinName As String, sOutTinName As String, clipLayerName As String) As Integer
        Dim sTitle As String = ResourceLoader.GetString(47539)

        Dim sMsgTitle As String = ResourceLoader.GetString(47578)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean
        Dim swClipTin As New Stopwatch


        Dim pClipPolygon As OgrLayerInfo = Nothing
        Try
            swClipTin.Reset()
            swClipTin.Start()

            'check if input Tin even exists
            Dim inputTin As New GridSettings
            ' The loaded TIN feeds both the node count in the license gate and the clip call.
            Dim bcheck = inputTin.Load(sInTinName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(45638) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            '**********************************
            ' Check if the input polygon layer does exist
            '**********************************
            pClipPolygon = OgrLayerInfo.Open(clipLayerName, "", False)
            ' The clip layer is opened with an empty field name. A Nothing result ends the job
            ' with message 47623.
            If pClipPolygon Is Nothing Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47623) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            ' The layer's driver name must equal the string in resource 2041 exactly. Any other
            ' driver is refused before the output check and the license gate.
            If pClipPolygon.DriverName <> ResourceLoader.GetString(2041) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47688) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            '**********************************
            ' Check if the Tin to be created already does exist or not
            '**********************************
            If GridSettings.Exists(sOutTinName) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            LicenseManager.Refresh()
            ' The lookup sum is the same as in CreateTin, but a failure here sets message 47749
            ' instead of 47138.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        Dim lTinNodesCount As Integer = inputTin.Samples.Count
                        If lTinNodesCount > AppConstants._limitCount Then
                            sMsg = ResourceLoader.GetString(47409) & AppConstants._limitCount.ToString & ResourceLoader.GetString(47506)
                            bSkeletonsAllowed = False
                        End If
                        AppConstants._isLimited = True
                        bSkeletonsAllowed = True

                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                sMsg = ResourceLoader.GetString(47749)
                bSkeletonsAllowed = False
            End If

            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                ' Takes the loaded TIN, the output name and the open clip layer. The limited flag
                ' is not among this call's arguments.
                Dim ipTin As GridSettings = TinOperations.ClipWithPolygons(inputTin, sOutTinName, pClipPolygon)
                If ipTin IsNot Nothing Then
                    ' Logs with an empty parameter field and the clip layer name as the last
                    ' argument.
                    Win32Helper.LogOperation(sTitle, sInTinName, sOutTinName, ResourceLoader.GetString(47213), "", clipLayerName)
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            ' A caught exception gives 1000098 here, unlike the 1 that CreateTin and ModifyTin
            ' return.
            Return 1000098
        Finally
            ' Releases the clip layer's data source on every exit once it has been opened.
            If pClipPolygon IsNot Nothing Then pClipPolygon.DataSource.Dispose()
            swClipTin.Stop()
            GC.Collect()
            ' The timing label comes from resource 47792, distinct from the one CreateTin and
            ' ModifyTin use.
            Debug.Print(ResourceLoader.GetString(47792) & swClipTin.ElapsedMilliseconds)
        End Try
    End Function

#End Region

#Region "Erase tin with polygons function"
    ''' <summary>
    ''' Passes TIN sInTinName and the polygon layer eraseLayerName to
    ''' TinOperations.EraseWithPolygons to write sOutTinName. The checks, messages, license gate and
    ''' return codes match ClipTinWithPolygons, including 1000098 for a caught exception.
    ''' </summary>
    Public Function EraseTinWithPolygons(sInTinName As String, sOutTinName As String, eraseLayerName As String) As Integer
        Dim sTitle As String = ResourceLoader.GetString(47841)

        Dim sMsgTitle As String = ResourceLoader.GetString(47882)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean
        Dim swEraseTin As New Stopwatch


        Dim pEraserPolygon As OgrLayerInfo = Nothing
        Try
            swEraseTin.Reset()
            swEraseTin.Start()


            'check if input Tin even exists
            Dim inputTin As New GridSettings
            ' The loaded TIN is used both for the node count and for the erase call.
            Dim bcheck = inputTin.Load(sInTinName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(45638) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            '**********************************
            ' Check if the input polygon layer does exist
            '**********************************
            pEraserPolygon = OgrLayerInfo.Open(eraseLayerName, "", False)
            If pEraserPolygon Is Nothing Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47623) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            ' The same exact driver-name test against resource 2041 as for clipping is applied
            ' before the output check.
            If pEraserPolygon.DriverName <> ResourceLoader.GetString(2041) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47688) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            '**********************************
            ' Check if the Tin to be created already does exist or not
            '**********************************
            If GridSettings.Exists(sOutTinName) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If


            LicenseManager.Refresh()
            ' A failed lookup check here is refused with message 47749, as in ClipTinWithPolygons.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        Dim lTinNodesCount As Integer = inputTin.Samples.Count
                        If lTinNodesCount > AppConstants._limitCount Then
                            sMsg = ResourceLoader.GetString(47409) & AppConstants._limitCount.ToString & ResourceLoader.GetString(47506)
                            bSkeletonsAllowed = False
                        End If
                        AppConstants._isLimited = True
                        bSkeletonsAllowed = True

                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                sMsg = ResourceLoader.GetString(47749)
                bSkeletonsAllowed = False
            End If

            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)

                ' As with clipping, the shared limited flag is not passed to this call.
                Dim ipTin As GridSettings = TinOperations.EraseWithPolygons(inputTin, sOutTinName, pEraserPolygon)
                If ipTin IsNot Nothing Then
                    ' Records the erase layer's name as the last argument, with an empty parameter
                    ' field.
                    Win32Helper.LogOperation(sTitle, sInTinName, sOutTinName, ResourceLoader.GetString(47213), "", eraseLayerName)
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            ' A caught exception returns 1000098.
            Return 1000098
        Finally
            ' Releases the erase layer's data source on every exit once it has been opened.
            If pEraserPolygon IsNot Nothing Then pEraserPolygon.DataSource.Dispose()
            swEraseTin.Stop()
            GC.Collect()
            ' The timing label comes from resource 47929.
            Debug.Print(ResourceLoader.GetString(47929) & swEraseTin.ElapsedMilliseconds)
        End Try
    End Function

#End Region

#Region "Project Tin function"
    ''' <summary>
    ''' Passes TIN sInTINName and the spatial reference of layer sRefLayerName to
    ''' TinOperations.Project to write sTinOut. It opens the reference through LayerInfo instead of
    ''' OgrLayerInfo and has no node-count limit. An unlicensed machine with _allowOverwrite set is
    ''' allowed to run it without AppConstants._isLimited being set.
    ''' </summary>
    Public Function ProjectTin(sInTINName As String, sTinOut As String, sRefLayerName As String) As Integer
        Dim sTitle As String = ResourceLoader.GetString(47980)

        Dim sMsgTitle As String = ResourceLoader.GetString(48001)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean
        Dim swProject As New Stopwatch

        Try
            swProject.Reset()
            swProject.Start()

            'check if input TIN even exists
            Dim pInTin As New GridSettings
            ' The output name is checked right after this load and before the reference layer, so
            ' this job's checks run in a different order from clip and erase.
            Dim bcheck = pInTin.Load(sInTINName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(45638) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            'Check if the output tin does already exist

            If GridSettings.Exists(sTinOut) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            '**********************************
            'Check if reference Layer exists
            '**********************************
            Dim pRefLayer As LayerInfo = LayerInfo.Open(sRefLayerName)
            ' Only the reference layer's spatial reference is used after this point. A Nothing
            ' layer ends the job with message 48024.
            If pRefLayer Is Nothing Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(48024) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            '**********************************
            ' Check if reference layer has coordinate system or not
            '**********************************
            Dim pRefSpatialReference = pRefLayer.SpatialReference
            ' A reference layer without a coordinate system gives this job nothing to use, so it
            ' is refused with message 48119 before the license gate.
            If pRefSpatialReference Is Nothing Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(48119) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            LicenseManager.Refresh()
            ' A failed lookup check sets message 47749 as the refusal reason.
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        ' This limited path runs without any count check and without setting
                        ' AppConstants._isLimited, unlike the limited branches of CreateTin,
                        ' ModifyTin and the polygon jobs.
                        bSkeletonsAllowed = True

                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                sMsg = ResourceLoader.GetString(47749)
                bSkeletonsAllowed = False
            End If

            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                ' Receives the spatial reference object, not the reference layer itself.
                Dim pTinOut As GridSettings = TinOperations.Project(pInTin, sTinOut, pRefSpatialReference)
                If pTinOut IsNot Nothing Then 'see if the operation worked fine
                    'write the operation log
                    Win32Helper.LogOperation(sTitle, sInTINName, sTinOut, ResourceLoader.GetString(47213), "", sRefLayerName)
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    ' On success the elapsed time is printed here with label 48263 while the
                    ' stopwatch still runs, and Finally prints it again with label 48320.
                    Debug.Print(ResourceLoader.GetString(48263) & swProject.ElapsedMilliseconds)

                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            ' A caught exception returns 1000098.
            Return 1000098
        Finally
            swProject.Stop()
            GC.Collect()
            Debug.Print(ResourceLoader.GetString(48320) & swProject.ElapsedMilliseconds)
        End Try
    End Function

#End Region

#Region "Tin Diff function"
    ''' <summary>
    ''' Passes TINs sInTinName and sDiffTinName to TinOperations.Difference to write sOutTinName.
    ''' Both inputs are loaded before the output name is checked, and each load failure has its own
    ''' message: 45638 for the first, 48407 for the second.
    ''' </summary>
    Public Function TinDifference(sInTinName As String, sDiffTinName As String, sOutTinName As String) As Integer
        Dim sTitle As String = ResourceLoader.GetString(48351)

        Dim sMsgTitle As String = ResourceLoader.GetString(48378)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean

        Dim swTinDifference As New Stopwatch


        Try
            swTinDifference.Reset()
            swTinDifference.Start()
            ' Both loaded TINs are used for the node limit and for the Difference call.
            Dim inputTin1 As New GridSettings
            'check if input TIN even exists
            Dim bcheck = inputTin1.Load(sInTinName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(45638) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            'check if difference TIN to be used even exists
            Dim differenceTin1 As New GridSettings
            bcheck = differenceTin1.Load(sDiffTinName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(48407) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            'Check if the output tin does already exist

            If GridSettings.Exists(sOutTinName) Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            LicenseManager.Refresh()
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        Dim lTin1NodesCount As Integer = inputTin1.Samples.Count
                        Dim lTin2NodesCount As Integer = differenceTin1.Samples.Count
                        ' In limited mode both TINs must stay within AppConstants._limitCount.
                        ' With a limit of 5000, inputs of 4000 and 6000 nodes are refused because
                        ' the second exceeds it. Inputs of 5000 and 5000 pass because the test is
                        ' strictly greater than.
                        If lTin1NodesCount > AppConstants._limitCount Or lTin2NodesCount > AppConstants._limitCount Then
                            sMsg = ResourceLoader.GetString(48476) & AppConstants._limitCount.ToString & ResourceLoader.GetString(47506)
                            bSkeletonsAllowed = False
                        Else
                            ' Both counts fit, so the job runs. AppConstants._isLimited is not set
                            ' here, and Difference takes no such flag.
                            bSkeletonsAllowed = True

                        End If
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                ' A failed lookup check is refused with message 47138.
                sMsg = ResourceLoader.GetString(47138)
                bSkeletonsAllowed = False
            End If

            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                ' Receives the first TIN, the second TIN and the output name.
                Dim ipOutputTin As GridSettings = TinOperations.Difference(inputTin1, differenceTin1, sOutTinName)
                If ipOutputTin IsNot Nothing Then 'see if the operation worked fine
                    'write the operation log
                    Win32Helper.LogOperation(sTitle, sInTinName, sOutTinName, ResourceLoader.GetString(47213), "", sDiffTinName)
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            ' A caught exception returns 1000098. Nothing needs disposing in Finally because both
            ' inputs are loaded TIN objects.
            Return 1000098
        Finally
            swTinDifference.Stop()
            GC.Collect()
            ' The timing label comes from resource 48575.
            Debug.Print(ResourceLoader.GetString(48575) & swTinDifference.ElapsedMilliseconds)
        End Try
    End Function

#End Region

#Region "TinNodes"
    ''' <summary>
    ''' Passes TIN sInTINName to TinOperations.ExtractNodes to write the feature layer
    ''' sOutFeatureName. bZ, False by default, is passed to that call and also recorded in the log
    ''' as text.
    ''' </summary>
    Public Function ExtractTinNodes(sInTINName As String, sOutFeatureName As String, Optional bZ As Boolean = False) As Integer
        Dim sTitle As String = ResourceLoader.GetString(48612)

        Dim sMsgTitle As String = ResourceLoader.GetString(48643)
        Dim sMsg As String = String.Empty
        Dim bSkeletonsAllowed As Boolean

        Dim swExtractTinNodes As New Stopwatch


        Try
            swExtractTinNodes.Reset()
            swExtractTinNodes.Start()

            'check if input TIN even exists
            Dim pInTin As New GridSettings
            ' The loaded TIN supplies the node count for the limit and is the input to
            ' ExtractNodes.
            Dim bcheck = pInTin.Load(sInTINName)
            If bcheck = False Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(45638) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If
            'check if out feature name does not exist

            If OgrLayerInfo.Exists(sOutFeatureName, ResourceLoader.GetString(2077)) Then
                ' The output here is a feature layer, so existence is tested with
                ' OgrLayerInfo.Exists and resource 2077 instead of GridSettings.Exists. An
                ' existing layer is never overwritten.
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47091) & Win32Helper.GetLineBreak()
                Win32Helper.ShowMessage(sMsg2, sTitle, False)
                Return 1
            End If

            LicenseManager.Refresh()
            If 2 * LookupTables._secondaryIndexes(5) + LookupTables._secondaryIndexes(2) + LookupTables._secondaryIndexes(9) = 10 Then
                If LicenseSupport.IsValidLicense(LicenseSupport.GetMachineId()) = False Then
                    If _allowOverwrite = True Then
                        Dim lTin1NodesCount As Integer = pInTin.Samples.Count
                        ' The comparison is strict. A TIN with exactly _limitCount nodes is still
                        ' allowed in limited mode, and one more node refuses the job with message
                        ' 48678.
                        If lTin1NodesCount > AppConstants._limitCount Then
                            sMsg = ResourceLoader.GetString(48678) & AppConstants._limitCount.ToString & ResourceLoader.GetString(47506)
                            bSkeletonsAllowed = False
                        Else
                            bSkeletonsAllowed = True

                        End If
                    Else
                        sMsg = ResourceLoader.GetString(47179)
                        bSkeletonsAllowed = False
                    End If
                Else
                    bSkeletonsAllowed = True
                End If
            Else
                Dim bReported As Boolean = LicenseManager.Report(ResourceLoader.GetString(11074))
                ' A failed lookup check is refused with message 47138.
                sMsg = ResourceLoader.GetString(47138)
                bSkeletonsAllowed = False
            End If

            If bSkeletonsAllowed = True Then
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47202)
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)

                ' Unlike the other jobs, the result is an open feature layer, which this method
                ' must release itself.
                Dim pFeatureClass As OgrLayerInfo = TinOperations.ExtractNodes(pInTin, sOutFeatureName, bZ)
                If pFeatureClass IsNot Nothing Then 'see if the operation worked fine
                    'release the output layer, then write the operation log
                    pFeatureClass.Layer.Dispose()
                    ' The layer is disposed before the data source that holds it. Both are
                    ' released before logging, so they are already closed even if LogOperation
                    ' throws.
                    pFeatureClass.DataSource.Dispose()
                    ' bZ.ToString puts True or False into the parameter field of the log entry.
                    Win32Helper.LogOperation(sTitle, sInTINName, sOutFeatureName, ResourceLoader.GetString(47213), bZ.ToString, "")
                    sMsg2 = ResourceLoader.GetString(47222)
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 0
                Else
                    sMsg2 = ResourceLoader.GetString(47332) & sMsg
                    Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                    sMsg2 = ResourceLoader.GetString(47241)
                    Win32Helper.ShowMessage(sMsg2, "", False)
                    Return 1
                End If
            Else
                Dim sMsg2 As String
                sMsg2 = ResourceLoader.GetString(47332) & sMsg
                Win32Helper.ShowMessage(sMsg2, sMsgTitle, True)
                sMsg2 = ResourceLoader.GetString(47241)
                Win32Helper.ShowMessage(sMsg2, "", False)
                Return 1
            End If

        Catch ex As Exception
            Dim sMsg2 As String
            sMsg2 = ResourceLoader.GetString(13527) & ex.Message & Win32Helper.GetLineBreak()
            Win32Helper.ShowMessage(sMsg2, sMsgTitle, False)
            ' A caught exception returns 1000098, as in the other jobs after ModifyTin.
            Return 1000098
        Finally
            swExtractTinNodes.Stop()
            GC.Collect()
            ' The timing label comes from resource 48759.
            Debug.Print(ResourceLoader.GetString(48759) & swExtractTinNodes.ElapsedMilliseconds)
        End Try
    End Function

#End Region
End Class
End Namespace
