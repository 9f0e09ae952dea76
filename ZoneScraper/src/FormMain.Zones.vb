Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class FormMain
    Inherits Form

    ' Messages from the page (map.html), posted as JSON objects:
    '   {"type":"polygon","index":i,"coords":[[lng,lat],...]}   a drawn ring or a city outline
    '   {"type":"cancelled","index":i}                          Escape pressed while drawing
    '   {"type":"error","index":i,"message":"..."}              an outline the page could not read
    '   {"type":"marker","id":n}                                a click on a result's marker
    ' Functions of the page the host calls: showZones(zones), showResults(results),
    ' startDrawing(index, color), finishDrawing(), cancelDrawing(), zoomToZone(index),
    ' clearZone(index), showLoading(show, text), applyGeoJsonToZone(index, geojsonText).

    Private Const CardW As Integer = 316, CardH As Integer = 112

    ''' <summary>
    ''' Adds a zone to the open map, saves it, appends it to the list, makes it the active zone and
    ''' rebuilds every card.
    ''' </summary>
    Private Sub BtnAddZone_Click(sender As Object, e As EventArgs)
        If _currentMap Is Nothing Then
            MessageBox.Show(Loc.T("create_map_first"))
            Return
        End If
        ' A map's first zone is free; each further one needs the licence.
        If _zones.Count > 0 AndAlso Not CheckLicense("unlimited_zones") Then Return

        ' The zone's name number, colour slot and sort order all come from the current count; with
        ' two zones present, the new one gets name number 3, colour index 2 and SortOrder 2.
        Dim zone As New ZoneData With {
            .MapId = _currentMap.Id,
            .Name = Loc.TF("zone_default_name", _zones.Count + 1),
            .Color = ZoneColors.GetColor(_zones.Count),
            .SortOrder = _zones.Count}
        _db.SaveZone(zone)
        _zones.Add(zone)
        _activeZoneIndex = _zones.Count - 1
        RefreshZoneCards()
    End Sub

    ''' <summary>Rebuilds one card per zone in the sidebar's zone list.</summary>
    Private Sub RefreshZoneCards()
        pnlZoneList.Controls.Clear()
        ' When the list is scrolled, AutoScrollPosition.Y is negative, so adding it keeps the
        ' rebuilt cards at the same scrolled place; each card sits 118 pixels below the one before
        ' it, at 8, 126, 244 and so on.
        Dim y = 8 + pnlZoneList.AutoScrollPosition.Y
        For i = 0 To _zones.Count - 1
            pnlZoneList.Controls.Add(BuildZoneCard(i, y))
            y += CardH + 6
        Next
    End Sub

    ''' <summary>
    ''' The card's handlers capture both i and zone, so after the list changes, every card must be
    ''' rebuilt through RefreshZoneCards or the buttons would act on the wrong position.
    ''' </summary>
    Private Function BuildZoneCard(i As Integer, y As Integer) As Panel
        Dim zone = _zones(i)
        ' This is read once, when the card is built, so every change to _drawingZoneIndex is
        ' followed by RefreshZoneCards, as EndDrawing does.
        Dim drawing = (_drawingZoneIndex = i)
        Dim card As New Panel With {.Location = New Point(8, y), .Size = New Size(CardW, CardH), .BackColor = ColCard, .Cursor = Cursors.Hand}

        Dim state As String
        If drawing Then
            state = Loc.T("drawing_in_progress")
        ElseIf zone.HasPolygon Then
            ' The "0.##" format drops trailing zeros, so 3.50 shows as "3.5" and 12 shows as "12".
            state = $"{zone.Coordinates.Count} pts · {zone.AreaKm2.ToString("0.##")} km²"
        Else
            state = Loc.T("no_zone_drawn")
        End If

        AddHandler card.Paint, Sub(s, ev)
                                   Dim g = ev.Graphics
                                   g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                   ' The border is highlighted only on the card whose index
                                   ' matches _activeZoneIndex.
                                   Using pen As New Pen(If(_activeZoneIndex = i, ColAccent, ColBorder), 1)
                                       DrawRoundedRect(g, pen, New Rectangle(0, 0, card.Width - 1, card.Height - 1), 6)
                                   End Using
                                   Dim zoneCol = ColorTranslator.FromHtml(zone.Color)
                                   Using b As New SolidBrush(zoneCol)
                                       g.FillEllipse(b, 10, 11, 10, 10)
                                   End Using
                                   Using f As New Font("Segoe UI", 9.5F, FontStyle.Bold), b As New SolidBrush(ColText)
                                       g.DrawString(zone.Name, f, b, 26, 7)
                                   End Using
                                   Using f As New Font("Segoe UI", 8), b As New SolidBrush(If(drawing, ColAccent, ColMuted))
                                       g.DrawString(state, f, b, 10, 30)
                                   End Using
                                   ' The result count sits at the card's right edge.
                                   Using f As New Font("Segoe UI", 7.5F)
                                       ' Results may be Nothing; the ?. and If together show 0 in
                                       ' that case.
                                       Dim chip = Loc.TF("places_count", If(zone.Results?.Count, 0))
                                       ' This right-aligns the chip; if the text measures 60
                                       ' pixels, it starts at 316 - 60 - 22 = 234.
                                       DrawChip(g, f, chip, ColGreen, card.Width - CInt(g.MeasureString(chip, f).Width) - 22, 8)
                                   End Using
                               End Sub
        ' Rebuilding all cards moves the highlighted border from the old active card to this one.
        AddHandler card.Click, Sub(s, ev)
                                   _activeZoneIndex = i
                                   RefreshZoneCards()
                               End Sub

        ' Row 1: draw (or finish / cancel while drawing), search, zoom, city outline.
        If drawing Then
            ' Finish only calls the page; the card leaves drawing mode only when the page's reply
            ' reaches WebView_MessageReceived.
            card.Controls.Add(MakeCardBtnFixed(ICO_CHECK & " " & Loc.T("finish"), ColGreen, 8, 52, 72, Sub() ExecuteJS("finishDrawing()")))
            card.Controls.Add(MakeCardBtnFixed(ICO_CROSS & " " & Loc.T("cancel"), ColRed, 84, 52, 72,
                Sub()
                    ExecuteJS("cancelDrawing()")
                    ' Cancel resets the host state at once, without waiting for the page's
                    ' "cancelled" message.
                    EndDrawing(Loc.T("drawing_cancelled"))
                End Sub))
        Else
            card.Controls.Add(MakeCardBtnFixed(ICO_PENCIL & " " & Loc.T(If(zone.HasPolygon, "redraw", "draw")), ColAccent, 8, 52, 72,
                Sub()
                    _drawingZoneIndex = i
                    _activeZoneIndex = i
                    ' Serializing the colour turns it into a quoted, escaped JavaScript string,
                    ' giving for example startDrawing(2, "#ff0000").
                    ExecuteJS($"startDrawing({i}, {JsonConvert.SerializeObject(zone.Color)})")
                    UpdateStatus(Loc.TF("draw_instructions", zone.Name))
                    RefreshZoneCards()
                End Sub))
            card.Controls.Add(MakeCardBtnFixed(ICO_SEARCH & " " & Loc.T("search"), ColText, 84, 52, 72, Sub() SearchSingleZone(i)))
        End If
        card.Controls.Add(MakeCardBtnFixed(ICO_TARGET & " " & Loc.T("zoom"), ColText, 160, 52, 60, Sub() ExecuteJS($"zoomToZone({i})")))
        card.Controls.Add(MakeCardBtnFixed(ICO_GLOBE & " " & Loc.T("search_city"), ColText, 224, 52, 84,
            Sub()
                ' If the box is dismissed or left blank, nothing happens. Otherwise this zone is
                ' set as the drawing target, because HandleSearchCity exits when that index is
                ' negative and sends the index to the page.
                Dim city = InputBox(Loc.T("city_prompt"), Loc.T("city_title"))
                If String.IsNullOrWhiteSpace(city) Then Return
                _drawingZoneIndex = i
                HandleSearchCity(city)
            End Sub))

        ' Row 2: show/hide, clear the polygon, delete.
        card.Controls.Add(MakeCardBtnFixed(If(zone.IsVisible, ICO_EYE, ICO_NO), ColText, 8, 80, 48,
            Sub()
                ' Both the card list and the map are rebuilt, because RedrawAllZonesOnMap sends
                ' only visible zones.
                zone.IsVisible = Not zone.IsVisible
                _db.SaveZone(zone)
                RefreshZoneCards()
                RedrawAllZonesOnMap()
            End Sub))
        card.Controls.Add(MakeCardBtnFixed(Loc.T("clear_zone_btn"), ColMuted, 60, 80, 198,
            Sub()
                ' The page removes the outline through clearZone, so the whole map does not need
                ' to be redrawn here.
                zone.Coordinates = Nothing
                zone.AreaKm2 = 0
                _db.SaveZone(zone)
                ExecuteJS($"clearZone({i})")
                RefreshZoneCards()
            End Sub))
        card.Controls.Add(MakeCardBtnFixed(ICO_TRASH, ColRed, 262, 80, 46, Sub() DeleteZone(i)))
        Return card
    End Function

    ''' <summary>Asks, then removes the zone with its results from the list, the database and the map.</summary>
    Private Sub DeleteZone(i As Integer)
        ' The zone is read before RemoveAt so that its Id is still available for the database and
        ' the result cleanup.
        Dim zone = _zones(i)
        If MessageBox.Show(Loc.TF("delete_zone_confirm", zone.Name), Loc.T("confirm"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Indexes after this zone shift, so a drawing in progress is dropped.
        If _drawingZoneIndex >= 0 Then ExecuteJS("cancelDrawing()")
        ' Both indexes go back to -1, even when the deleted zone was neither active nor being
        ' drawn.
        _drawingZoneIndex = -1
        _activeZoneIndex = -1
        _zones.RemoveAt(i)
        _db.DeleteZone(zone.Id)
        ' Results that belong to the zone are dropped; the tabs, filter and map are then refreshed
        ' from the shortened list.
        _allResults.RemoveAll(Function(p) p.ZoneId = zone.Id)
        RefreshZoneCards()
        RefreshDrawerTabs()
        ApplyFilter()
        RedrawAllZonesOnMap()
    End Sub

    ''' <summary>
    ''' Only drawing mode ends here; the active zone stays selected.
    ''' </summary>
    Private Sub EndDrawing(status As String)
        _drawingZoneIndex = -1
        UpdateStatus(status)
        RefreshZoneCards()
    End Sub

    ''' <summary>Sends the visible drawn zones and the filtered results to the page.</summary>
    Private Sub RedrawAllZonesOnMap()
        ' Each zone's index is captured before filtering, so the page gets positions in _zones;
        ' for example, with zones 0 and 2 visible, it gets indexes 0 and 2, matching those used by
        ' zoomToZone, clearZone and the page's messages.
        Dim zones = _zones.Select(Function(z, i) New With {.index = i, .zone = z}).
            Where(Function(x) x.zone.IsVisible AndAlso x.zone.HasPolygon).
            Select(Function(x) New With {.index = x.index, .name = x.zone.Name, .color = x.zone.Color,
                                         .coords = x.zone.Coordinates.Select(Function(c) {c.Item1, c.Item2})})
        ' Markers come from the filtered results, not from _allResults.
        Dim results = _filteredResults.Select(Function(r) New With {.id = r.Id, .name = r.DisplayName, .color = r.CategoryColor, .lat = r.Latitude, .lng = r.Longitude})
        ExecuteJS("showZones(" & JsonConvert.SerializeObject(zones) & ")")
        ExecuteJS("showResults(" & JsonConvert.SerializeObject(results) & ")")
    End Sub

    ''' <summary>Area of a [lng, lat] ring in km², on a plane scaled at its mean latitude.</summary>
    Private Shared Function RingAreaKm2(ring As List(Of Tuple(Of Double, Double))) As Double
        ' The shoelace sum is in square degrees. Each degree of latitude spans k·r ≈ 111.2 km, and
        ' longitude is scaled by the cosine of the mean latitude. For example, a 1°×1° square with
        ' corners at 0° and 1° gives 1 × 111.2² × cos 0.5° ≈ 12,364 km².
        Dim k = Math.PI / 180, r = 6371.0088
        Dim sum = 0.0
        For j = 0 To ring.Count - 1
            ' Mod wraps the last vertex back to the first, so the ring does not need a repeated
            ' closing point; if one is present, that pair adds 0. An empty ring makes Average
            ' throw.
            Dim a = ring(j), b = ring((j + 1) Mod ring.Count)
            sum += a.Item1 * b.Item2 - b.Item1 * a.Item2
        Next
        Return Math.Abs(sum) / 2 * (k * r) ^ 2 * Math.Cos(ring.Average(Function(c) c.Item2) * k)
    End Function

    Private Sub WebView_MessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim msg = JObject.Parse(e.WebMessageAsJson)
        ' Any other message type is ignored.
        Select Case CStr(msg("type"))
            Case "polygon"
                Try
                    ' A bad index or bad coordinates throw here, and the Catch below ends drawing
                    ' with a read-error status.
                    Dim zone = _zones(CInt(msg("index")))
                    ' Each [lng, lat] pair becomes a Tuple with the longitude as Item1 and the
                    ' latitude as Item2, the order RingAreaKm2 expects.
                    zone.Coordinates = msg("coords").Select(Function(p) Tuple.Create(CDbl(p(0)), CDbl(p(1)))).ToList()
                    zone.AreaKm2 = RingAreaKm2(zone.Coordinates)
                    _db.SaveZone(zone)
                    EndDrawing(Loc.TF("zone_defined", zone.Coordinates.Count))
                    RedrawAllZonesOnMap()
                Catch ex As Exception
                    EndDrawing(Loc.T("polygon_read_error") & ": " & ex.Message)
                End Try
            Case "cancelled"
                EndDrawing(Loc.T("drawing_cancelled"))
            Case "error"
                EndDrawing(Loc.T("polygon_read_error") & ": " & CStr(msg("message")))
            Case "marker"
                ' FirstOrDefault gives Nothing when no loaded result has this id, and that is
                ' passed on as is.
                Dim id = CLng(msg("id"))
                ShowDetailPopup(_allResults.FirstOrDefault(Function(p) p.Id = id))
        End Select
    End Sub

End Class
