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
    End Module
End Namespace
