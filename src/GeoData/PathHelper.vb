Namespace GeoData
    Friend Module PathHelper
        ''' <summary>
        ''' A new, unused file name in the temp directory (Win32Helper's TempDirectory setting),
        ''' starting with sPrefix and ending with sExtension.
        ''' </summary>
        Friend Function GetTempFileName(ByVal sPrefix As String, ByVal sExtension As String) As String
            Dim sName As String = New String(sPrefix.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
            Return IO.Path.Combine(Win32Helper.GetSetting("TempDirectory"), sName & "_" & Guid.NewGuid().ToString("N") & sExtension)
        End Function
    End Module
End Namespace
