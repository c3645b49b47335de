' Exposes public entry points that return integer status codes: 0 for success, 1 for a reported
' failure and 1000098 when an exception is caught. ProjectFeatures opens the input layer, rejects
' an empty layer or an output that already exists, and takes the spatial reference of the
' reference dataset. It then settles the licence state, reprojects the input into a new layer,
' closes that layer and logs the run. The remaining methods set the progress option, pass a
' message on, store a temporary folder, and report or release the licence through LicenseSupport.
Imports GeoData

Namespace PelmeVik
Partial Public Class PrivoViaRun

    Public Function ProjectFeatures(ByVal sInDatasetName As String, ByVal sOutFeatureName As String, ByVal sReferenceDatasetName As String) As Integer
        Dim sCaption As String = "PrivoViaRun.ProjectFeatures()"
        Dim sTitle As String = "PrivoViaRun.ProjectFeatures - Project Features"

        Dim sError As String = String.Empty
        Dim bIsLicensed As Boolean
        Dim pStopWatch As New Stopwatch

        Dim pInf As GeoData.OgrLayerInfo = Nothing
        Try
            Dim pOutds As GeoData.OgrLayerInfo
            Dim bLicenseOk As Boolean

            pStopWatch.Reset()
            pStopWatch.Start()

            pInf = GeoData.OgrLayerInfo.OpenLayer(sInDatasetName, "", False)
            If pInf Is Nothing Then
                Call GeoData.Win32Helper.ShowMessage("Could not open input dataset: " & GeoData.Win32Helper.GetErrorText(),
                               sCaption, False)
                Return 1
            End If

            ' The argument 1 makes OGR count features even when that needs a full scan; an empty
            ' layer ends the run with 1.
            Dim lCount As Long = pInf.Layer.GetFeatureCount(1)
            If lCount = 0 Then
                Call GeoData.Win32Helper.ShowMessage("Empty layer: " & GeoData.Win32Helper.GetErrorText(),
                               sCaption, False)
                Return 1
            End If

            ' An existing output is never written over, and the run stops here before any licence
            ' work is done.
            If GeoData.OgrLayerInfo.OutputLayerExists(sOutFeatureName, GeoData.ResourceLoader.GetString(2077)) Then
                Call GeoData.Win32Helper.ShowMessage("Cannot create Output Layer: " & GeoData.Win32Helper.GetErrorText(),
                               sCaption, False)
                Return 1
            End If

            Dim pRefSpatialReference As OSGeo.OSR.SpatialReference = Nothing
            Dim pRefLayer As GeoData.LayerInfo

            ' Only the reference dataset's spatial reference is used; a dataset that cannot be
            ' opened and one without a spatial reference both end the run with 1.
            pRefLayer = GeoData.LayerInfo.Open(sReferenceDatasetName)
            If Not pRefLayer Is Nothing Then
                pRefSpatialReference = pRefLayer.SpatialReference
                If pRefSpatialReference Is Nothing Then
                    Call GeoData.Win32Helper.ShowMessage("Cannot find shape reference: " & GeoData.Win32Helper.GetErrorText(),
                                   sCaption, False)
                    Return 1
                End If
            Else
                Call GeoData.Win32Helper.ShowMessage("Cannot open reference dataset: " & GeoData.Win32Helper.GetErrorText(),
                               sCaption, False)
                Return 1
            End If

            '------------------------------------------------------------------
            'code for licensing
            '------------------------------------------------------------------

            Call GeoData.LicenseManager.Initialize()

            ' The registration is checked only when twice entry 5 plus entries 2 and 9 of the
            ' shared index table sum to 10. On the other branch bIsLicensed stays False whatever
            ' CheckLicense returns, and sError holds the message shown.
            If Not (2 * GeoData.LookupTables._secondaryIndexes(5) + GeoData.LookupTables._secondaryIndexes(2) + GeoData.LookupTables._secondaryIndexes(9)) = 10 Then

                bLicenseOk = GeoData.LicenseManager.CheckLicense(GeoData.ResourceLoader.GetString(11074))
                sError = "Could not determine license status"
                bIsLicensed = False

            Else

                '---------------------------------------------------------------------
                ' if we don't have a valid license check if the flag has been set to
                ' run a limited demo
                '---------------------------------------------------------------------
                If Not GeoData.LicenseSupport.IsRegistered(GeoData.LicenseSupport.GetLicenseKey()) Then
                    ' Without a registered key, a set _allowOverwrite lets the full projection
                    ' run; otherwise the run reports the limited-output message and returns 1.
                    If _allowOverwrite Then
                        bIsLicensed = True
                    Else
                        sError = "Not Licensed - Limited output!!!"
                        bIsLicensed = False
                    End If
                Else
                    bIsLicensed = True
                End If

            End If

            If bIsLicensed Then

                GeoData.Win32Helper.ShowMessage("Project Function",
                          sTitle, True)

                pOutds = GeoData.DensityRasterBuilder.ProjectLayer(pInf,
                                  sOutFeatureName,
                                  pRefSpatialReference)
                ' The layer is released before its data source, which closes the new output before
                ' the operation is logged.
                If (Not pOutds Is Nothing) Then
                    pOutds.Layer.Dispose()
                    pOutds.DataSource.Dispose()
                    GeoData.Win32Helper.LogOperation(sCaption,
                                  sInDatasetName,
                                  sOutFeatureName,
                                  "Project",
                                  "",
                                  sReferenceDatasetName)

                    GeoData.Win32Helper.ShowMessage("Done...",
                                   sTitle, True)
                    GeoData.Win32Helper.ShowMessage("",
                                   "", False)
                    Return 0
                Else
                    ' On a licensed run sError is still empty, so this message carries no detail.
                    GeoData.Win32Helper.ShowMessage("Error in the function: " & sError,
                               sTitle, True)
                    GeoData.Win32Helper.ShowMessage("",
                               "", False)
                    Return 1
                End If
            Else
                GeoData.Win32Helper.ShowMessage("Error in the function: " & sError,
                                   sTitle, True)
                GeoData.Win32Helper.ShowMessage("",
                               "", False)
                Return 1
            End If

        Catch ex As System.Exception
            GeoData.Win32Helper.ShowMessage("Internal Error: " & ex.Message & GeoData.Win32Helper.GetErrorText(),
                    sCaption, False)
            Return 1000098
        Finally
            If pInf IsNot Nothing Then pInf.DataSource.Dispose()
            pStopWatch.Stop()
            GC.Collect()
            Debug.Print("Run Time: " & pStopWatch.ElapsedMilliseconds)
        End Try


    End Function

    ''' <summary>
    ''' ProgressState copies this setting into its own field once, when that module is first used,
    ''' so a change made afterwards does not reach ShowProgress.
    ''' </summary>
    public function UseProgressDialog(bUse As Boolean) as Integer
        try
            if bUse Then
                GeoData.SettingsModule.Settings.useProgress = True
            else
                GeoData.SettingsModule.Settings.useProgress = False
            end if

            return 0
        Catch ex As Exception
            return 1000098
        end try
    end function

    ''' <summary>
    ''' Returns 0 whenever ShowMessage does not throw, whatever ShowMessage returns.
    ''' </summary>
    public function WriteLogEntry(sMessage As String, sFunction As String) as Integer
        try
            GeoData.Win32Helper.ShowMessage(sMessage, sFunction, False)

            return 0
        Catch ex As Exception
            return 1000098
        end try
    end function

    public function SetTempFolder(sPath As String) as integer
        Try

            Dim bStored As Boolean
            if My.Computer.FileSystem.DirectoryExists(sPath) then
                Dim dirInf As IO.DirectoryInfo
                dirInf = My.Computer.FileSystem.GetDirectoryInfo(sPath)
                ' Only the directory's read-only attribute is checked, not whether files can
                ' actually be written there.
                If (dirInf.Attributes AND IO.FileAttributes.ReadOnly ) > 0 Then
                    msgbox ("The selected folder is read only")
                    ' For a read-only or missing folder, the result of the user's folder choice
                    ' decides the return code.
                    bStored = GeoData.UserPrompt.SelectFolder()
                Else
                    bStored = GeoData.Win32Helper.SetSetting("TempDirectory", sPath)
                End If
            Else
                msgbox ("The selected folder does not exist")
                bStored = GeoData.UserPrompt.SelectFolder()
            End If

            If bStored then
                Return 0
            end If

            Return 1
        Catch ex As Exception
            Return 1000098
        end try
    end function

    public function IsLicensed() as integer

        try
            ' Returns 0 only when the first line of the licence file hashes to an entry in
            ' LicenseSupport's lookup table; a missing file or an unset table gives 1.
            if GeoData.LicenseSupport.IsRegistered(GeoData.LicenseSupport.GetLicenseKey()) Then
                Return 0
            end If

            Return 1
        Catch ex As Exception
            Return 1000098
        end try
    end function

    Public Function ReleaseLicense() As Integer
        Try

            If GeoData.LicenseSupport.ReleaseLicense() Then
                Return 0
            End If

            Return 1
        Catch ex As Exception
            Return 1000098
        End Try

    End Function

End Class
End Namespace
