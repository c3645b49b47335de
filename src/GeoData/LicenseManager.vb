Namespace GeoData
    ''' <summary>
    ''' The licence client. Every member asks the licence server for a seat of this product and
    ''' sets LookupTables._secondaryIndexes from its answer; a refusal clears them, so the jobs'
    ''' weighted sum stays short of 10. The members that report show their message to the caller.
    ''' </summary>
    Friend Module LicenseManager
        Friend Function Refresh() As Boolean
            Dim bGranted As Boolean = LicenseServerStandIn.LicenseServer.Checkout(AppConstants.ProductName,
                                            AppConstants.ProductVersion, LicenseSupport.GetMachineId())
            For i As Integer = 0 To LookupTables._secondaryIndexes.Length - 1
                LookupTables._secondaryIndexes(i) = If(bGranted, LookupTables._primaryIndexes(i), 0)
            Next
            AppConstants._isRegistered = bGranted
            Return bGranted
        End Function

        ''' <summary>
        ''' Reports that no licence was had, then asks again.
        ''' </summary>
        Friend Function Report(Optional ByVal sMsg As String = "") As Boolean
            Win32Helper.ShowMessage(sMsg & AppConstants.NoLicenseMessage, AppConstants.ProductName, False)
            Return Refresh()
        End Function

        ''' <summary>
        ''' Sets the limits of the unregistered mode, as its messages give them, then asks the server.
        ''' </summary>
        Friend Function SetLicFlags() As Boolean
            AppConstants._limitCount = 100
            AppConstants._maxFeatures = 300
            Return Refresh()
        End Function

        Friend Function xx() As Boolean
            Return Refresh()
        End Function

        Friend Function xw(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function Initialize() As Boolean
            Return SetLicFlags()
        End Function

        Friend Function CheckLicense(Optional ByVal sMsg As String = "") As Boolean
            Return Refresh()
        End Function

        Friend Function BoundaryInitialize() As Boolean
            Return SetLicFlags()
        End Function

        Friend Function CheckFeature(Optional ByVal sMsg As String = "") As Boolean
            Return Refresh()
        End Function

        Friend Function CheckSpace() As Boolean
            Return Refresh()
        End Function

        Friend Function CheckValidation(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function DisplayCurrentAnalysisParameters() As Boolean
            Return Refresh()
        End Function

        Friend Function Notify(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function PriorLicenseCheck(Optional ByVal sMsg As String = "") As Boolean
            Return SetLicFlags()
        End Function

        Friend Function SetRequiredLevel() As Boolean
            Return SetLicFlags()
        End Function

        Friend Function ShowLicenseError(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function ShowLicenseWarning(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function ShowLimitNotice(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function TestAnalysisType(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function Validate(Optional ByVal sMsg As String = "") As Boolean
            Return Report(sMsg)
        End Function

        Friend Function Verify() As Boolean
            Return Refresh()
        End Function
    End Module
End Namespace
