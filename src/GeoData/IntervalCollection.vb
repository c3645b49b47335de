Namespace GeoData
    Partial Friend Class IntervalCollection
        ''' <summary>
        ''' Reads a reclass file into the entries: one range per line, "low high new" (a value from low
        ''' to high becomes new) or "value new" (one value), the numbers apart by blanks, commas,
        ''' colons or semicolons. Blank lines and lines starting with # are skipped. False when the
        ''' file cannot be read, a line does not hold two or three numbers, or no range was read.
        ''' </summary>
        Friend Function ReadReclassFile(ByVal sPath As String) As Boolean
            If Not IO.File.Exists(sPath) Then Return False
            For Each sLine As String In IO.File.ReadAllLines(sPath)
                sLine = sLine.Trim()
                If sLine = "" OrElse sLine.StartsWith("#") Then Continue For
                Dim parts As String() = sLine.Split(New Char() {" "c, vbTab, ","c, ":"c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim d(parts.Length - 1) As Double
                For i As Integer = 0 To parts.Length - 1
                    If Not Double.TryParse(parts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d(i)) Then Return False
                Next
                If d.Length = 2 Then
                    _entries.Add(New RangeEntry(d(0), d(0), d(1)))
                ElseIf d.Length = 3 Then
                    _entries.Add(New RangeEntry(Math.Min(d(0), d(1)), Math.Max(d(0), d(1)), d(2)))
                Else
                    Return False
                End If
            Next
            Return _entries.Count > 0
        End Function
    End Class
End Namespace
