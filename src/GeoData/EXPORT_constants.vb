Namespace GeoData
''' <summary>
''' Private, so these labels can be reached only inside this module.
''' </summary>
Friend Module EncodedLabels
    Private _firstLabel As String = ResourceLoader.GetString(10417)
    Private _secondLabel As String = ResourceLoader.GetString(10426)
    Private _thirdLabel As String = ResourceLoader.GetString(10433)
    Private _fourthLabel As String = ResourceLoader.GetString(10452)

    ''' <summary>
    ''' Loads the label tables: each primary index is the place of its primary label among the
    ''' secondary labels (-1 where it has none). The secondary indexes start at 0 until the licence
    ''' server answers.
    ''' </summary>
    Friend Sub Initialize()
        For i As Integer = 0 To LookupTables._primaryIndexes.Length - 1
            LookupTables._primaryIndexes(i) = Array.IndexOf(LookupTables._secondaryLabels, LookupTables._primaryLabels(i))
        Next
        Array.Clear(LookupTables._secondaryIndexes, 0, LookupTables._secondaryIndexes.Length)
    End Sub
End Module

Friend Module LookupTables
    '---- Tables / fields -----------------------------------------
    Friend _defaultName As String = ResourceLoader.GetString(9192)
    ''' <summary>
    ''' VB gives the upper index, so there are 21 slots (0 to 20), the same count as _primaryLabels.
    ''' </summary>
    Friend _primaryIndexes(20) As Integer
    ''' <summary>
    ''' 11 slots, indexes 0 to 10.
    ''' </summary>
    Friend _secondaryIndexes(10) As Integer
    ''' <summary>
    ''' 21 entries. Several resource ids repeat, so one label can appear at more than one position.
    ''' </summary>
    Friend _primaryLabels As String() = New String() {ResourceLoader.GetString(10511), ResourceLoader.GetString(10514), ResourceLoader.GetString(10517), ResourceLoader.GetString(10514), ResourceLoader.GetString(10520), ResourceLoader.GetString(10523), ResourceLoader.GetString(10526), ResourceLoader.GetString(10526), ResourceLoader.GetString(10529), ResourceLoader.GetString(10514), ResourceLoader.GetString(10511), ResourceLoader.GetString(10532), ResourceLoader.GetString(10511), ResourceLoader.GetString(10535), ResourceLoader.GetString(10514), ResourceLoader.GetString(10538), ResourceLoader.GetString(10511), ResourceLoader.GetString(10541), ResourceLoader.GetString(10532), ResourceLoader.GetString(10541), ResourceLoader.GetString(10538)}
    ''' <summary>
    ''' Also 21 entries. Both tables are loaded once, when the module is first used.
    ''' </summary>
    Friend _secondaryLabels As String() = New String() {ResourceLoader.GetString(10535), ResourceLoader.GetString(10526), ResourceLoader.GetString(10544), ResourceLoader.GetString(10529), ResourceLoader.GetString(10547), ResourceLoader.GetString(10514), ResourceLoader.GetString(10550), ResourceLoader.GetString(10517), ResourceLoader.GetString(10541), ResourceLoader.GetString(10553), ResourceLoader.GetString(10556), ResourceLoader.GetString(10526), ResourceLoader.GetString(10547), ResourceLoader.GetString(10559), ResourceLoader.GetString(10562), ResourceLoader.GetString(10511), ResourceLoader.GetString(10565), ResourceLoader.GetString(10568), ResourceLoader.GetString(10571), ResourceLoader.GetString(10541), ResourceLoader.GetString(10574)}

    ''' <summary>
    ''' The CRC-32 of the text, as eight hex digits.
    ''' </summary>
    Friend Function ComputeCode(ByVal sSource As String) As String
        Dim hash As Byte() = New Crc32Hash().ComputeHash(Text.Encoding.UTF8.GetBytes(sSource))
        Return BitConverter.ToString(hash).Replace("-", "")
    End Function

    ''' <summary>
    ''' The code that the licence data expects: the second line of the licence file, empty without
    ''' one.
    ''' </summary>
    Friend Function GetExpectedCode() As String
        Dim lines As String() = LicenseSupport.ReadLicense().Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        If lines.Length < 2 Then Return String.Empty
        Return lines(1)
    End Function
End Module
End Namespace
