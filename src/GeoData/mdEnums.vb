' ModeFlags gives seven single-bit values that combine with Or. Its aliases share bits, so Before
' and Below, Start and AtStart, End and AtEnd, and After and Over cannot be told apart once set.
' ProcessingMode is a plain ordinal list.
Namespace GeoData
    Friend Enum ModeFlags As Integer
        None = 0
        Bit0 = 1
        Bit1 = 2
        Bit2 = 4
        Bit3 = 8
        Bit4 = 16
        Bit5 = 32
        Bit6 = 64
        Undefined = None
        Before = Bit0
        Below = Bit0
        Start = Bit1
        AtStart = Bit1
        Between = Bit2
        [End] = Bit3
        AtEnd = Bit3
        After = Bit4
        Over = Bit4
        Left = Bit5
        Right = Bit6
    End Enum

    Friend Enum ProcessingMode As Integer
        Unspecified = 0
        Primary = 1
        Secondary = 2
        Parallel = 3
        Coincided = 4
        Intersected = 5
    End Enum
End Namespace
