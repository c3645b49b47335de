Namespace GeoData
    Friend Module Win32Helper
        ''' <summary>
        ''' 4194304 bytes is 4 MiB (4 × 1024 × 1024).
        ''' </summary>
        Public Const BufferLimit As Integer = 4194304
        Public ErrorCount As Integer
        Private Const DefaultOffset As Integer = 50

        Declare Function GetWindowRect Lib "user32.dll" Alias "GetWindowRect"(ByVal hWnd As Integer,
                                                         ByRef rect As WindowRect) As Integer

        Private Declare Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow"() As Integer

        Public DefaultDelay As Integer = 2000

        ''' <summary>
        ''' The field order Left, Top, Right, Bottom matches the Win32 RECT layout that
        ''' GetWindowRect fills.
        ''' </summary>
        Public Structure WindowRect
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

    End Module
End Namespace
