Namespace GeoData
    Friend Module LicenseSupport
        Friend Const LicenseSeed As String = "LICENSE_SEED_PLACEHOLDER"

        Public Const LicenseKeyLarge As String = "LICENSE_KEY_LARGE_PLACEHOLDER"
        Public Const LicenseKeySmall As String = "LICENSE_KEY_SMALL_PLACEHOLDER"

        ''' <summary>
        ''' Declared without New, so it stays Nothing until something assigns it.
        ''' </summary>
        Friend _lookupTable As Dictionary(Of Integer, Integer)

        Public Const LicenseKeyMedium As String = "LICENSE_KEY_MEDIUM_PLACEHOLDER"

        ''' <summary>
        ''' The machine licence file, in the user's application data folder. Nothing here writes it.
        ''' </summary>
        Friend Function GetLicFileName() As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                   AppConstants.ProductName, "license.lic")
        End Function

        Friend Function ReadLicense() As String
            If IO.File.Exists(GetLicFileName()) Then Return IO.File.ReadAllText(GetLicFileName()).Trim()
            Return String.Empty
        End Function

        ''' <summary>
        ''' The key stored in the licence file: its first line, or empty.
        ''' </summary>
        Friend Function GetLicenseKey() As String
            Dim sLic As String = ReadLicense()
            If sLic = "" Then Return String.Empty
            Return sLic.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)(0)
        End Function

        Friend Function GetKey() As String
            Return GetLicenseKey()
        End Function

        Friend Function GetMachineId() As String
            Return Environment.MachineName
        End Function

        Friend Function zr() As String
            Return GetMachineId()
        End Function

        ''' <summary>
        ''' A licence is valid only when the lookup table, filled from licence data, holds an entry
        ''' for it. No licence data is held here, so no licence passes.
        ''' </summary>
        Friend Function IsValidLicense(ByVal sLicense As String) As Boolean
            If _lookupTable Is Nothing OrElse String.IsNullOrEmpty(sLicense) Then Return False
            Return _lookupTable.ContainsKey(sLicense.GetHashCode())
        End Function

        Friend Function aam(ByVal sLicense As String) As Boolean
            Return IsValidLicense(sLicense)
        End Function

        Friend Function IsValid(ByVal sKey As String) As Boolean
            Return IsValidLicense(sKey)
        End Function

        Friend Function IsKeyValid(ByVal sKey As String) As Boolean
            Return IsValidLicense(sKey)
        End Function

        Friend Function IsActivated(ByVal sKey As String) As Boolean
            Return IsValidLicense(sKey)
        End Function

        Friend Function IsRegistered(ByVal sKey As String) As Boolean
            Return IsValidLicense(sKey)
        End Function

        Friend Function IsFullVersion(ByVal sKey As String) As Boolean
            Return IsValidLicense(sKey)
        End Function

        Friend Function CheckLicFile(ByVal sFile As String) As Boolean
            Return IO.File.Exists(sFile) AndAlso IsValidLicense(ReadLicense())
        End Function

        ''' <summary>
        ''' The licence level held, 0 without a licence.
        ''' </summary>
        Friend Function CurrentLevel() As Integer
            Return If(IsValidLicense(GetLicenseKey()), 1, 0)
        End Function

        Friend Function IsLevelLicensed(ByVal iLevel As Integer) As Boolean
            Return iLevel > 0
        End Function

        Friend Function hg2Bit() As Boolean
            Return Environment.Is64BitProcess
        End Function

        ''' <summary>
        ''' The licensed product version for this platform: valid only with a licence.
        ''' </summary>
        Friend Function ProductVersion(ByVal b64Bit As Boolean) As Boolean
            Return IsValidLicense(GetLicenseKey())
        End Function

        Friend Function CurrentAnalysisOutputFile() As String
            Return GetLicFileName()
        End Function

        Friend Function DoGDBWork(ByVal sFile As String) As Boolean
            Return CheckLicFile(sFile)
        End Function

        Friend Function getBufferDimension() As Integer
            Return BufferSettings.BufferSize
        End Function

        Friend Function bigRamOK(ByVal iBufferSize As Integer) As Boolean
            Return iBufferSize <= Win32Helper.BufferLimit
        End Function

        ''' <summary>
        ''' Hands the licence seat back to the server; True only when one was held and returned.
        ''' </summary>
        Friend Function ReleaseLicense() As Boolean
            Return LicenseServerStandIn.LicenseServer.Release(AppConstants.ProductName, GetMachineId())
        End Function
    End Module
End Namespace
