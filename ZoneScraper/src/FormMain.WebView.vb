' Sets up the form's embedded WebView2 map and sends zone data into it. InitWebViewAsync creates a
' browser environment with a user data folder under the temp path, loads the local map.html as a
' string, attaches the message and navigation handlers, and then sets _isWebViewReady. After each
' navigation completes, any existing zones are redrawn following a short delay. HandleSearchCity
' asks a Nominatim search endpoint for a city's boundary GeoJSON and passes it by script call to
' the zone currently being drawn.
Imports System.Net.Http
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq

Partial Public Class FormMain
    Inherits Form

    ' ═══════════════════════════════════════════════════════════════════════
    ' WEBVIEW2 INIT
    ' ═══════════════════════════════════════════════════════════════════════
    Private Async Sub InitWebViewAsync()
        Try
            Dim userDataDir = IO.Path.Combine(
                IO.Path.GetTempPath(), "ZoneScraperPro_WebView2")
            If Not IO.Directory.Exists(userDataDir) Then IO.Directory.CreateDirectory(userDataDir)
            ' Passing Nothing as the browser folder makes WebView2 use the installed runtime. The
            ' user data folder is created just before this call.
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userDataDir, Nothing)
            Await webView.EnsureCoreWebView2Async(env)

            Try
                ' This setting has its own Try so that a runtime lacking the property does not
                ' abort the whole initialisation.
                webView.CoreWebView2.Settings.IsGeneralAutofillEnabled = False
            Catch
            End Try

            Dim htmlPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "map.html")
            If Not IO.File.Exists(htmlPath) Then
                Throw New IO.FileNotFoundException("map.html not found: " & htmlPath)
            End If
            Dim html = IO.File.ReadAllText(htmlPath)
            webView.CoreWebView2.NavigateToString(html)
            AddHandler webView.CoreWebView2.WebMessageReceived, AddressOf WebView_MessageReceived
            AddHandler webView.CoreWebView2.NavigationCompleted, AddressOf WebView_NavigationCompleted

            ' _isWebViewReady becomes True only if every step above succeeds. Any exception leaves
            ' it unset and shows an error box instead.
            _isWebViewReady = True
            UpdateStatus(Loc.T("ready"))
        Catch ex As Exception
            MessageBox.Show(Loc.T("webview_error") & vbCrLf & ex.Message,
                            Loc.T("error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Sub WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' The 1.5-second wait gives the scripts in map.html time to start before zones are
        ' redrawn. When there are no zones, nothing is sent.
        Await System.Threading.Tasks.Task.Delay(1500)
        If _zones.Count > 0 Then
            RedrawAllZonesOnMap()
        End If
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════
    ' CITY SEARCH — Nominatim polygon
    ' ═══════════════════════════════════════════════════════════════════════
    Private Async Sub HandleSearchCity(cityName As String)
        ' A negative _drawingZoneIndex means no zone is being drawn, so there is nothing to apply
        ' a polygon to and the search is skipped.
        If String.IsNullOrWhiteSpace(cityName) OrElse _drawingZoneIndex < 0 Then Exit Sub
        UpdateStatus(Loc.TF("searching_city", cityName))
        Try
            Using http As New HttpClient(New HttpClientHandler With {
                .AutomaticDecompression = System.Net.DecompressionMethods.GZip Or System.Net.DecompressionMethods.Deflate
            })
                http.Timeout = TimeSpan.FromSeconds(15)
                http.DefaultRequestHeaders.Add("User-Agent", "ZoneScraperPro/1.0")
                ' The ZSP_NOMINATIM_URL environment variable, when set, replaces the public
                ' endpoint. The limit=1 and polygon_geojson=1 parameters request only the top
                ' match together with its outline.
                Dim url = If(Environment.GetEnvironmentVariable("ZSP_NOMINATIM_URL"), "https://nominatim.openstreetmap.org") & "/search?q=" &
                           Uri.EscapeDataString(cityName) & "&format=json&polygon_geojson=1&limit=1"
                Dim resp = Await http.GetAsync(url)
                ' A non-success status throws here and lands in the Catch, which reports the error
                ' and resets the status.
                resp.EnsureSuccessStatusCode()
                Dim json = Await resp.Content.ReadAsStringAsync()
                Dim arr = JArray.Parse(json)
                If arr.Count = 0 Then
                    MessageBox.Show(Loc.TF("city_not_found", cityName))
                    UpdateStatus(Loc.T("ready")) : Exit Sub
                End If
                Dim geojson = arr(0)("geojson")
                ' A match without a geojson field has no outline, so it cannot fill the zone.
                If geojson Is Nothing Then
                    MessageBox.Show(Loc.TF("no_polygon_for_city", cityName))
                    UpdateStatus(Loc.T("ready")) : Exit Sub
                End If
                Dim coords = geojson.ToString(Newtonsoft.Json.Formatting.None)
                ' Backslashes must be escaped before quotes, because reversing the order would
                ' double the backslash added in front of each quote. For example, it's becomes
                ' it\'s inside the single-quoted JS literal.
                coords = coords.Replace("\", "\\").Replace("'", "\'")
                ' Line breaks are stripped because a single-quoted JS string cannot span lines.
                coords = coords.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "")
                ExecuteJS("applyGeoJsonToZone(" & _drawingZoneIndex.ToString() & ", '" & coords & "')")
                UpdateStatus(Loc.TF("zone_loaded", cityName))
            End Using
        Catch ex As Exception
            MessageBox.Show(Loc.T("error") & ": " & ex.Message)
            UpdateStatus(Loc.T("ready"))
        End Try
    End Sub

End Class
