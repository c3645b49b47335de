Namespace GeoData
    Friend Module BufferSettings
        ''' <summary>
        ''' 2560 * 1024 bytes is 2.5 MiB, which is below BufferLimit's 4 MiB.
        ''' </summary>
        Private _bufferSize As Integer = 2560 * 1024

        Friend ReadOnly Property BufferSize() As Integer
            Get
                Return _bufferSize
            End Get
        End Property
    End Module
End Namespace
