' Builds an MQSERIES object inside a shared function, then lets it go out of scope.
Imports System.Web.Services
Imports MQ

Namespace wsSyvodex
Public Class wsSyvodex

    ''' <summary>
    ''' With no Return statement, the implicit Object result is always Nothing.
    ''' </summary>
    Public Shared Function ConsultaSyvodex()

        Dim q As New MQSERIES

    End Function

End Class
End Namespace
