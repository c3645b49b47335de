' Holds process-wide product settings: the product name and version strings, licence and
' size-limit messages shown to users, the GDAL pixel types accepted, and mutable flags and limits.
' LicenseSupport reads ProductName to name the application data subfolder that holds license.lic,
' and to identify the product when a licence seat is released. The RasterFile constructor compares
' each opened raster's projection text with _nullProjection. The fields are shared without
' locking, and each holds its language default (False, zero or Nothing) until it is assigned.
Namespace GeoData
    Friend Module AppConstants
        ''' <summary>
        ''' Changing this moves the licence file to another folder, so an existing license.lic would
        ''' no longer be found.
        ''' </summary>
        Public Const ProductName As String = "ET Surface"
        Public Const ProductVersion As String = "7.4"
        Public Const ReleaseDate As String = "30 March 2025"
        Friend _isRegistered As Boolean
        Public _isTrial As Boolean
        Friend _licenseUsage As ETSCommonApp.ETGuse
        Friend Const LicenseServerHelp As String = "1. License Server: - The name of the network computer that runs ET LicenseManager" &
                                    vbCrLf &
                                    "2. TCP Port - the port on which the License Server accepts incoming connections"
        Friend Const NoServerMessage As String = "Could not find a license server. Possible causes:" & vbCrLf & vbCrLf &
                                    "1. Network problem." & vbCrLf & vbCrLf & "2. Check Server name and TCP Port" & vbCrLf & vbCrLf &
                                    "3. ET LicenseManager is not running" & vbCrLf & vbCrLf &
                                    "Please contact your system administrator!"
        Friend Const NoLicenseMessage As String = "Could not obtain a license. Possible causes:" & vbCrLf & vbCrLf &
                                    "1. There is no license available." & vbCrLf & "2. All licenses are checked out" & vbCrLf &
                                    "3. The server is not licensed for this application or version." & vbCrLf & vbCrLf &
                                    "Please contact your system administrator!"
        Friend Const NoServerShortMessage As String = "Could not find a license server." & vbCrLf & vbCrLf & "Please contact your system administrator!"
        ''' <summary>
        ''' The three limit messages quote 100 and 300 features, but the counts are not enforced
        ''' here, so keep this text in step with whatever check shows it.
        ''' </summary>
        Friend Const LayerLimit100Message As String = "The selected layer has more than 100 features!!!" & vbCrLf &
                                            "With the unregistered software, this function has a restriction of 100 features in the layer to be processed." &
                                            vbCrLf & "The registered product does not have any restrictions. Select Help ==> About for registration information"
        Friend Const LayersLimit100Message As String =
                "One or more selected layers have more than 100 features!!!" & vbCrLf &
                "With the unregistered software this function has a restriction of 100 features in the layer to be processed." & vbCrLf &
                "The registered product does not have any restrictions. Select Help ==> About for registration information"
        Friend Const LayerLimit300Message As String = "The selected layer has more than 300 features!!!" & vbCrLf &
                                            "With the unregistered software this function has a restriction of 300 features in the layer to be processed." &
                                            vbCrLf & "The registered product does not have any restrictions. Select Help ==> About for registration information"
        Friend Const NotLicensedLabel As String = "Not Licensed - Limited output!!!"
        Friend Const InputLayerSizeMessage As String = "The input layer exceeds the size allowed for the unregistered software!!!"

        Friend Const InputDataSizeMessage As String = _
            "The input data exceeds the size allowed for the unregistered software!!! To check the capabilities of the function send sample data to support@symelia.com "

        ''' <summary>
        ''' Seven types: unsigned byte, signed and unsigned 16- and 32-bit integers, and 32- and
        ''' 64-bit floats; complex and other types are not listed.
        ''' </summary>
        Public _supportedDataTypes() As OSGeo.GDAL.DataType = {OSGeo.GDAL.DataType.GDT_Byte, OSGeo.GDAL.DataType.GDT_UInt16, OSGeo.GDAL.DataType.GDT_Int16, OSGeo.GDAL.DataType.GDT_UInt32, OSGeo.GDAL.DataType.GDT_Int32, OSGeo.GDAL.DataType.GDT_Float32, OSGeo.GDAL.DataType.GDT_Float64}

        Public _scaleFactor As Single
        ''' <summary>
        ''' RasterFile opens a raster whose projection text equals this value without a spatial
        ''' reference, the same way it opens one with empty projection text.
        ''' </summary>
        Public _nullProjection As String
        Friend _isLimited As Boolean
        Friend _limitCount As Integer
        Friend _maxFeatures As Integer
        Friend _maxSize As Integer
    End Module
End Namespace
