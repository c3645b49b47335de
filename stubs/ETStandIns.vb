' Stand-ins for the maker's libraries ETParser64 and ETSCommonApp, which the project only declares:
' plain classes with exactly the members the project uses.
Namespace ETParser64
    Public Class ParserVariable
    End Class
End Namespace

Namespace ETSCommonApp
    Public Class ETGuse
    End Class
End Namespace
