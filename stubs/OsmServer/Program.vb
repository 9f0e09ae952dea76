' Local stand-in for the outside servers that the program calls, listening on 127.0.0.1 only:
' Overpass (/api/interpreter), Nominatim (/reverse, /search), the businesses' websites, and the update
' server (/version.json and the zip it offers). Every answer is computed from the request and its data.
' Usage: mono OsmServer.exe <port> [<offeredVersion> <updateFolder>]
Imports System.Net

Module Program
    Sub Main(args As String())
        If args.Length < 1 Then
            Console.WriteLine("Usage: OsmServer.exe <port> [<offeredVersion> <updateFolder>]")
            Return
        End If
        Dim server = LocalServer.Start(Integer.Parse(args(0)),
                                       If(args.Length > 2, args(1), Nothing),
                                       If(args.Length > 2, args(2), Nothing))
        Console.WriteLine("OsmServer listening on " & server.BaseUrl)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

''' <summary>The listener: hands each request to the routes, each of which says whether it served it.</summary>
Public Class LocalServer
    Private ReadOnly _listener As New HttpListener()

    Public ReadOnly Property BaseUrl As String
    ''' <summary>The version that /version.json offers, and the folder its zip is made from (Nothing: none).</summary>
    Public ReadOnly Property UpdateVersion As String
    Public ReadOnly Property UpdateFolder As String

    Private Sub New(port As Integer, updateVersion As String, updateFolder As String)
        BaseUrl = $"http://127.0.0.1:{port}/"
        Me.UpdateVersion = updateVersion
        Me.UpdateFolder = updateFolder
    End Sub

    Public Shared Function Start(port As Integer, Optional updateVersion As String = Nothing, Optional updateFolder As String = Nothing) As LocalServer
        Dim server As New LocalServer(port, updateVersion, updateFolder)
        server._listener.Prefixes.Add(server.BaseUrl)
        server._listener.Start()
        Task.Run(AddressOf server.Listen)
        Return server
    End Function

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Async Function Listen() As Task
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Await _listener.GetContextAsync()
            Catch
                Return
            End Try
            Dim unused = Task.Run(Sub() Serve(ctx))
        End While
    End Function

    Private Sub Serve(ctx As HttpListenerContext)
        Try
            If Not (UpdateRoutes.TryServe(Me, ctx) OrElse OsmRoutes.TryServe(Me, ctx)) Then
                Reply(ctx, 404, "text/plain", "Not found")
            End If
        Catch ex As Exception
            Try
                Reply(ctx, 500, "text/plain", ex.Message)
            Catch
            End Try
        End Try
    End Sub

    Public Shared Sub Reply(ctx As HttpListenerContext, status As Integer, contentType As String, body As String)
        Reply(ctx, status, contentType, Text.Encoding.UTF8.GetBytes(body))
    End Sub

    Public Shared Sub Reply(ctx As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Class
