Namespace GeoData
    ''' <summary>
    ''' Each member is a single bit, so values can be combined with Or and tested with And.
    ''' </summary>
    Friend Enum ModeFlags As Integer
        None = 0
        Bit0 = 1
        Bit1 = 2
        Bit2 = 4
        Bit3 = 8
        Bit4 = 16
        Bit5 = 32
        Bit6 = 64
    End Enum

    Friend Enum ProcessingMode As Integer
        Unspecified = 0
        Primary = 1
        Secondary = 2
    End Enum
End Namespace
