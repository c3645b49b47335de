Namespace GeoData
    Friend Module BufferSettings
        ''' <summary>
        ''' 2560 * 1024 bytes is 2.5 MiB, which is below BufferLimit's 4 MiB.
        ''' </summary>
        Private _bufferSize As Integer = 2560 * 1024
    End Module
End Namespace
