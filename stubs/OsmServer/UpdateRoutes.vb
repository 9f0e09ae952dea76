Imports System.Net

Public Module UpdateRoutes
    Public Function TryServe(server As LocalServer, ctx As HttpListenerContext) As Boolean
        Return False
    End Function
End Module
