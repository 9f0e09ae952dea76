Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>The update server: /version.json offers server.UpdateVersion, and /update.zip is a zip of
''' server.UpdateFolder made on request. Without them it offers the program's own version, 1.0.0.</summary>
Public Module UpdateRoutes
    Public Function TryServe(server As LocalServer, ctx As HttpListenerContext) As Boolean
        Select Case ctx.Request.Url.AbsolutePath
            Case "/version.json"
                Dim answer As New JObject From {
                    {"version", If(server.UpdateVersion, "1.0.0")},
                    {"downloadUrl", $"http://{ctx.Request.Url.Authority}/update.zip"},
                    {"releaseNotes", If(server.UpdateFolder Is Nothing, "", "Files from " & server.UpdateFolder)}
                }
                LocalServer.Reply(ctx, 200, "application/json", answer.ToString())
            Case "/update.zip"
                If server.UpdateFolder Is Nothing Then Return False
                Dim zip = IO.Path.Combine(IO.Path.GetTempPath(), "OsmServer_" & Guid.NewGuid().ToString("N") & ".zip")
                IO.Compression.ZipFile.CreateFromDirectory(server.UpdateFolder, zip)
                Dim bytes = IO.File.ReadAllBytes(zip)
                IO.File.Delete(zip)
                LocalServer.Reply(ctx, 200, "application/zip", bytes)
            Case Else
                Return False
        End Select
        Return True
    End Function
End Module
