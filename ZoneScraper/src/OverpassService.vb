Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Finds the places of the chosen categories inside a zone through the Overpass API, asking each
''' server of its list in turn until one answers.
''' </summary>
Public Class OverpassService
    ''' <summary>Public Overpass interpreters; the environment variable ZSP_OVERPASS_URLS (URLs separated by ";") replaces them.</summary>
    Private Shared ReadOnly DefaultServers As String() = {
        "https://overpass-api.de/api/interpreter",
        "https://overpass.kumi.systems/api/interpreter",
        "https://overpass.private.coffee/api/interpreter"
    }
    ''' <summary>Overpass's own limit, in seconds; the client waits a little longer.</summary>
    Private Const QueryTimeout As Integer = 90

    Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(QueryTimeout + 30)}

    ''' <summary>
    ''' coords are the zone's points (Item1 = longitude, Item2 = latitude). Each element comes once,
    ''' in the first of categories whose tags it carries.
    ''' </summary>
    Public Async Function SearchInPolygonAsync(coords As List(Of Tuple(Of Double, Double)), categories As List(Of CategoryData), token As CancellationToken) As Task(Of List(Of PlaceResult))
        Dim inv = CultureInfo.InvariantCulture
        Dim poly = String.Join(" ", coords.Select(Function(c) c.Item2.ToString(inv) & " " & c.Item1.ToString(inv)))
        Dim query As New Text.StringBuilder($"[out:json][timeout:{QueryTimeout}];(")
        For Each tag In categories.SelectMany(Function(c) c.ParsedTags)
            For Each kind In {"node", "way", "relation"}
                query.Append($"{kind}[""{tag.Key}""=""{tag.Value}""](poly:""{poly}"");")
            Next
        Next
        query.Append(");out center tags;")

        Dim env = Environment.GetEnvironmentVariable("ZSP_OVERPASS_URLS")
        Dim servers = If(String.IsNullOrWhiteSpace(env), DefaultServers, env.Split({";"c}, StringSplitOptions.RemoveEmptyEntries))
        Dim failures As New List(Of String)()
        Dim json As String = Nothing
        For Each url In servers
            token.ThrowIfCancellationRequested()
            Try
                ' The form is encoded by hand: FormUrlEncodedContent refuses values over about 65,000
                ' characters, which a city outline repeated for every tag soon reaches.
                Using content As New StringContent("data=" & WebUtility.UrlEncode(query.ToString()), Text.Encoding.UTF8, "application/x-www-form-urlencoded")
                    Using response = Await Http.PostAsync(url, content, token)
                        If response.IsSuccessStatusCode Then
                            json = Await response.Content.ReadAsStringAsync()
                            Exit For
                        End If
                        failures.Add(Loc.TF("overpass_server_returned", url, CInt(response.StatusCode)))
                    End Using
                End Using
            Catch ex As OperationCanceledException When Not token.IsCancellationRequested
                ' The client's own timeout; a cancelled token goes on to the caller.
                failures.Add(Loc.TF("overpass_timeout", url))
            Catch ex As HttpRequestException
                failures.Add(Loc.TF("overpass_network_error", url, ex.GetBaseException().Message))
            End Try
        Next
        If json Is Nothing Then Throw New Exception(Loc.T("overpass_all_failed") & Environment.NewLine & String.Join(Environment.NewLine, failures))

        Dim elements As JArray
        Try
            elements = CType(JObject.Parse(json)("elements"), JArray)
        Catch ex As Exception
            Throw New Exception(Loc.TF("parse_error", ex.Message), ex)
        End Try

        Dim results As New List(Of PlaceResult)()
        Dim seen As New HashSet(Of String)()
        For Each el In elements
            Dim tags = TryCast(el("tags"), JObject)
            If tags Is Nothing OrElse Not seen.Add(el("type").ToString() & "/" & el("id").ToString()) Then Continue For
            Dim cat = categories.FirstOrDefault(Function(c) c.ParsedTags.Any(Function(t) CStr(tags(t.Key)) = t.Value))
            If cat Is Nothing Then Continue For
            Dim pos = If(el("center"), el)
            results.Add(New PlaceResult With {
                .Id = CLng(el("id")),
                .Latitude = CDbl(pos("lat")),
                .Longitude = CDbl(pos("lon")),
                .Name = FirstTag(tags, "name"),
                .Brand = FirstTag(tags, "brand"),
                .[Operator] = FirstTag(tags, "operator"),
                .Address = String.Join(" ", {FirstTag(tags, "addr:housenumber"), FirstTag(tags, "addr:street")}.Where(Function(s) s <> "")),
                .City = FirstTag(tags, "addr:city"),
                .PostalCode = FirstTag(tags, "addr:postcode"),
                .Phone = FirstTag(tags, "phone", "contact:phone"),
                .Email = FirstTag(tags, "email", "contact:email"),
                .Website = FirstTag(tags, "website", "contact:website"),
                .OpeningHours = FirstTag(tags, "opening_hours"),
                .Category = cat.CategoryKey,
                .CategoryDisplay = cat.LocalizedName,
                .CategoryColor = cat.Color,
                .CategoryIcon = cat.Icon
            })
        Next
        Return results
    End Function

    ''' <summary>The value of the first of keys that the tags hold, else "".</summary>
    Private Shared Function FirstTag(tags As JObject, ParamArray keys As String()) As String
        Return If(keys.Select(Function(k) CStr(tags(k))).FirstOrDefault(Function(v) Not String.IsNullOrWhiteSpace(v)), "")
    End Function
End Class
