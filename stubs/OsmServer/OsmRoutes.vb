Imports System.Net

Public Module OsmRoutes
    Public Function TryServe(server As LocalServer, ctx As HttpListenerContext) As Boolean
        Return False
    End Function
End Module
