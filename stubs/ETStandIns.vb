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

' PRIVALINCommonApp is the maker's common library, which PrivoViaRun.4.vb imports but does not use.
Namespace PRIVALINCommonApp
    Friend Module CommonAppStandIn
    End Module
End Namespace
