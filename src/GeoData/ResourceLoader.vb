Namespace GeoData
    ''' <summary>
    ''' Reads the code's own hidden strings by number. The store that holds them is not part of
    ''' this project, so each reader returns a placeholder that names the id, for example "#46909".
    ''' </summary>
    Friend Module ResourceLoader
        Friend Function GetString(ByVal id As Integer) As String
            Return "#" & id.ToString()
        End Function

        Friend Function GetText(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        Friend Function HCH(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        Friend Function LoadText(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        Friend Function hu(ByVal id As Integer) As String
            Return GetString(id)
        End Function
    End Module
End Namespace
