' Stands in for the Overpass API (/api/interpreter), Nominatim (/reverse, /search) and the businesses'
' websites (/site/<name>), answering from town.json, a made-up town of OpenStreetMap elements.
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Module OsmRoutes
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Data As JObject = JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "town.json")))
    ''' <summary>How far /reverse looks for an address, in metres.</summary>
    Private Const ReverseRadius As Double = 150

    Public Function TryServe(server As LocalServer, ctx As HttpListenerContext) As Boolean
        Dim path = ctx.Request.Url.AbsolutePath
        Select Case path
            Case "/api/interpreter" : Interpreter(ctx)
            Case "/reverse" : Reverse(ctx)
            Case "/search" : Search(ctx)
            Case Else
                Return path.StartsWith("/site/") AndAlso Site(ctx, path.Substring(6))
        End Select
        Return True
    End Function

    ''' <summary>Overpass: the elements that carry one of the query's ["key"="value"] tags inside its poly: ring.</summary>
    Private Sub Interpreter(ctx As HttpListenerContext)
        Dim query = ctx.Request.QueryString("data")
        If ctx.Request.HttpMethod = "POST" Then
            Using reader As New IO.StreamReader(ctx.Request.InputStream)
                Dim field = reader.ReadToEnd().Split("&"c).FirstOrDefault(Function(p) p.StartsWith("data="))
                If field IsNot Nothing Then query = Uri.UnescapeDataString(field.Substring(5).Replace("+", " "))
            End Using
        End If
        Dim filters = Regex.Matches(If(query, ""), "\[""([^""]+)""=""([^""]+)""\]").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value).ToList()
        Dim poly = Regex.Match(If(query, ""), "poly:""([^""]+)""")
        If filters.Count = 0 OrElse Not poly.Success Then
            LocalServer.Reply(ctx, 400, "text/plain", "The query needs [""key""=""value""] filters and a poly:""lat lon ..."" ring.")
            Return
        End If
        Dim nums = poly.Groups(1).Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Double.Parse(s, Inv)).ToArray()
        Dim ring = Enumerable.Range(0, nums.Length \ 2).Select(Function(i) Tuple.Create(nums(2 * i), nums(2 * i + 1))).ToList()

        Dim found As New JArray()
        For Each el As JObject In Data("elements")
            Dim pos = Position(el)
            If CType(el("tags"), JObject).Properties().Any(Function(t) filters.Contains(t.Name & "=" & t.Value.ToString())) AndAlso
               Inside(pos.Item1, pos.Item2, ring) Then
                Dim copy = CType(el.DeepClone(), JObject)
                copy.Remove("site")
                ' A website of this server is stored as a path: it gets the host the request came to.
                For Each key In {"website", "contact:website"}
                    Dim site = CStr(copy("tags")(key))
                    If site IsNot Nothing AndAlso site.StartsWith("/") Then copy("tags")(key) = ctx.Request.Url.GetLeftPart(UriPartial.Authority) & site
                Next
                found.Add(copy)
            End If
        Next
        LocalServer.Reply(ctx, 200, "application/json", New JObject From {{"elements", found}}.ToString())
    End Sub

    ''' <summary>Nominatim reverse: the address of the nearest element with addr:* tags within ReverseRadius.</summary>
    Private Sub Reverse(ctx As HttpListenerContext)
        Dim lat = Double.Parse(ctx.Request.QueryString("lat"), Inv)
        Dim lon = Double.Parse(ctx.Request.QueryString("lon"), Inv)
        Dim nearest = Data("elements").Cast(Of JObject)().
            Where(Function(e) CType(e("tags"), JObject).Properties().Any(Function(t) t.Name.StartsWith("addr:"))).
            OrderBy(Function(e) Metres(lat, lon, Position(e))).FirstOrDefault()
        If nearest Is Nothing OrElse Metres(lat, lon, Position(nearest)) > ReverseRadius Then
            LocalServer.Reply(ctx, 200, "application/json", "{""error"":""Unable to geocode""}")
            Return
        End If
        Dim address As New JObject()
        Dim names = {"house_number", "road", "city", "postcode"}, tags = {"addr:housenumber", "addr:street", "addr:city", "addr:postcode"}
        For i = 0 To names.Length - 1
            If nearest("tags")(tags(i)) IsNot Nothing Then address(names(i)) = nearest("tags")(tags(i))
        Next
        LocalServer.Reply(ctx, 200, "application/json", New JObject From {{"address", address}}.ToString())
    End Sub

    ''' <summary>Nominatim search: the towns whose name q holds (or is part of), with their outline when polygon_geojson=1.</summary>
    Private Sub Search(ctx As HttpListenerContext)
        Dim q = If(ctx.Request.QueryString("q"), "").Trim()
        Dim hits As New JArray()
        For Each town As JObject In Data("towns")
            Dim name = town("name").ToString()
            If q = "" OrElse (q.IndexOf(name, StringComparison.OrdinalIgnoreCase) < 0 AndAlso name.IndexOf(q, StringComparison.OrdinalIgnoreCase) < 0) Then Continue For
            Dim geo = town("geojson")
            ' The first outer ring gives the centre point (its first point is also its last).
            Dim ring = If(geo("type").ToString() = "MultiPolygon", geo("coordinates")(0)(0), geo("coordinates")(0)).Skip(1)
            Dim hit As New JObject From {
                {"display_name", town("display_name")},
                {"lat", ring.Average(Function(c) CDbl(c(1))).ToString(Inv)},
                {"lon", ring.Average(Function(c) CDbl(c(0))).ToString(Inv)}}
            If ctx.Request.QueryString("polygon_geojson") = "1" Then hit("geojson") = geo
            hits.Add(hit)
        Next
        LocalServer.Reply(ctx, 200, "application/json", hits.ToString())
    End Sub

    ''' <summary>A business's website: its e-mail as a mailto: link and its phone as a tel: link.</summary>
    Private Function Site(ctx As HttpListenerContext, name As String) As Boolean
        Dim el = Data("elements").FirstOrDefault(Function(e) {CStr(e("tags")("website")), CStr(e("tags")("contact:website"))}.Contains("/site/" & name))
        If el Is Nothing Then Return False
        Dim title = WebUtility.HtmlEncode(el("tags")("name").ToString())
        Dim html As New Text.StringBuilder($"<!DOCTYPE html><html><head><meta charset=""utf-8""><title>{title}</title></head><body><h1>{title}</h1>")
        Dim email = CStr(el("site")("email")), phone = CStr(el("site")("phone"))
        If email IsNot Nothing Then html.Append($"<p>E-mail: <a href=""mailto:{email}"">{email}</a></p>")
        If phone IsNot Nothing Then html.Append($"<p>Phone: <a href=""tel:{phone.Replace(" ", "")}"">{WebUtility.HtmlEncode(phone)}</a></p>")
        html.Append("</body></html>")
        LocalServer.Reply(ctx, 200, "text/html; charset=utf-8", html.ToString())
        Return True
    End Function

    ''' <summary>(lat, lon) of a node, or of a way's center.</summary>
    Private Function Position(el As JToken) As Tuple(Of Double, Double)
        Dim p = If(el("center"), el)
        Return Tuple.Create(CDbl(p("lat")), CDbl(p("lon")))
    End Function

    ''' <summary>Point in polygon (ray casting); the ring's points are (lat, lon).</summary>
    Private Function Inside(lat As Double, lon As Double, ring As List(Of Tuple(Of Double, Double))) As Boolean
        Dim result = False
        Dim j = ring.Count - 1
        For i = 0 To ring.Count - 1
            Dim a = ring(i), b = ring(j)
            If (a.Item1 > lat) <> (b.Item1 > lat) AndAlso lon < (b.Item2 - a.Item2) * (lat - a.Item1) / (b.Item1 - a.Item1) + a.Item2 Then result = Not result
            j = i
        Next
        Return result
    End Function

    ''' <summary>Distance in metres, flat-earth: fine over a town.</summary>
    Private Function Metres(lat As Double, lon As Double, p As Tuple(Of Double, Double)) As Double
        Dim dy = (p.Item1 - lat) * 111320
        Dim dx = (p.Item2 - lon) * 111320 * Math.Cos(lat * Math.PI / 180)
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function
End Module
