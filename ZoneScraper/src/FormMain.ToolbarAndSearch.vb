' Toolbar and search handlers for the main form: removing duplicate places, exporting places to
' CSV, cleaning up on close, and searching zone polygons for places. Places are held in two lists
' that must stay in step, the global _allResults and each zone's own Results, and the database is
' rewritten per zone after any change. A search runs the polygon query, then fills missing
' addresses, then enriches contacts for places with a website, tags each place with its zone, and
' swaps it in for that zone's old places. The shared _searchCts allows only one search at a time:
' starting a new one cancels the previous.
Imports System.Net.Http
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports ClosedXML.Excel

Partial Public Class FormMain
    Inherits Form

    ' ========== TOOLBAR HANDLERS ==========
    Private Sub BtnDuplicates_Click(sender As Object, e As EventArgs)
        ' With nothing loaded, only the status bar is updated and no dialog is shown.
        If _allResults.Count = 0 Then
            UpdateStatus(Loc.T("duplicates_none"))
            Return
        End If

        ' Find duplicates based on DisplayName + City (case-insensitive)
        Dim duplicates = New List(Of PlaceResult)
        ' Maps each normalized key to the first place seen with it, so the first occurrence is
        ' kept and every later match is marked as a duplicate. For example, "Café " in "Lyon" and
        ' "café" in "LYON" both give the key "café|lyon", so the second one is removed.
        Dim seen = New Dictionary(Of String, PlaceResult)()

        For Each result In _allResults
            Dim key = result.DisplayName.ToLower().Trim() & "|" & result.City.ToLower().Trim()
            If seen.ContainsKey(key) Then
                ' Stops the same object from being queued twice when it appears more than once in
                ' _allResults.
                If Not duplicates.Contains(result) Then
                    duplicates.Add(result)
                End If
            Else
                seen(key) = result
            End If
        Next

        If duplicates.Count = 0 Then
            MessageBox.Show(Loc.T("duplicates_none"), Loc.T("duplicates_title"))
            Return
        End If

        Dim answer = MessageBox.Show(Loc.TF("duplicates_remove", duplicates.Count), Loc.T("duplicates_title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If answer <> DialogResult.Yes Then Return

        For Each d In duplicates
            _allResults.Remove(d)
            ' The place is also removed from its zone's list so both collections agree. A place
            ' whose zone no longer exists is only dropped from _allResults.
            Dim zone = _zones.FirstOrDefault(Function(z) z.Id = d.ZoneId)
            zone?.Results?.Remove(d)
        Next

        ' Every zone with a list is saved again, not only the zones that lost places.
        For Each z In _zones
            If z.Results IsNot Nothing Then _db.SaveResultsForZone(z.Id, z.Results)
        Next

        ' The zone cards and drawer tabs show per-zone counts, which changed too.
        RefreshZoneCards()
        RefreshDrawerTabs()
        ApplyFilter()
        RedrawAllZonesOnMap()
        UpdateStatus(Loc.TF("duplicates_found", duplicates.Count))
    End Sub

    Private Sub BtnCsvExport_Click(sender As Object, e As EventArgs)
        ' Export requires the "csv" license check to pass before anything else happens.
        If Not CheckLicense("csv") Then Return
        If _allResults.Count = 0 Then
            MessageBox.Show(Loc.T("no_results_to_export"))
            Return
        End If

        Dim exportList = _filteredResults
        ' The user is asked only when the filter has narrowed the list without emptying it. Yes
        ' exports the filtered places, No exports all of them, and Cancel aborts. For example, 40
        ' of 120 places shown brings up the prompt, but a filter matching 0 places exports all 120
        ' without asking.
        If _filteredResults.Count <> _allResults.Count AndAlso _filteredResults.Count > 0 Then
            Dim answer = MessageBox.Show(Loc.TF("export_filtered", _filteredResults.Count) & vbCrLf & vbCrLf & Loc.TF("export_all", _allResults.Count), "CSV", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If answer = DialogResult.No Then
                exportList = _allResults
            ElseIf answer = DialogResult.Cancel Then
                Return
            End If
        Else
            exportList = _allResults
        End If

        Using dlg As New SaveFileDialog()
            dlg.Filter = "CSV (*.csv)|*.csv"
            ' Gives a timestamped default name so repeated exports do not suggest the same file.
            dlg.FileName = "ZoneScraperPro_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"
            If dlg.ShowDialog() = DialogResult.OK Then
                Try
                    ' False overwrites any existing file instead of appending to it. Encoding.UTF8
                    ' writes a byte-order mark, which helps spreadsheet programs detect accented
                    ' text.
                    Using writer As New IO.StreamWriter(dlg.FileName, False, System.Text.Encoding.UTF8)
                        ' The header order must match the order of the fields written for each row
                        ' below.
                        writer.WriteLine("Name,Category,Address,City,PostalCode,Phone,Email,Website,Zone,Status,Notes,Lat,Lng")
                        For Each r In exportList
                            ' Coordinates use the invariant culture so the decimal separator is
                            ' always a dot. A culture-specific comma would split a coordinate
                            ' across two columns.
                            writer.WriteLine(CsvEscape(r.DisplayName) & "," &
                                CsvEscape(r.CategoryDisplay) & "," &
                                CsvEscape(r.Address) & "," &
                                CsvEscape(r.City) & "," &
                                CsvEscape(r.PostalCode) & "," &
                                CsvEscape(r.Phone) & "," &
                                CsvEscape(r.Email) & "," &
                                CsvEscape(r.Website) & "," &
                                CsvEscape(r.ZoneName) & "," &
                                CsvEscape(r.Status) & "," &
                                CsvEscape(r.Notes) & "," &
                                r.Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," &
                                r.Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        Next
                    End Using
                    UpdateStatus("CSV: " & dlg.FileName)
                Catch ex As Exception
                    MessageBox.Show(Loc.T("error") & ": " & ex.Message)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Null and empty values become empty fields. Values are quoted only when they contain a comma,
    ''' a quote or a line break, and inner quotes are doubled, so 5" screen becomes "5"" screen".
    ''' </summary>
    Private Function CsvEscape(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then
            Return """" & value.Replace("""", """""") & """"
        End If
        Return value
    End Function

    ' ========== SEARCH ==========
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The base call raises the FormClosing event before the cleanup steps below run.
        MyBase.OnFormClosing(e)
        ' Errors here are swallowed so a failed save or cancel cannot block the form from closing.
        Try
            SaveCategoryStates()
        Catch
        End Try
        Try
            ' A running search is cancelled before the database is disposed on the next lines.
            _searchCts?.Cancel()
            _searchCts?.Dispose()
        Catch
        End Try
        webView?.Dispose()
        _db?.Dispose()
    End Sub

    Private Async Sub BtnSearchAll_Click(sender As Object, e As EventArgs)
        If _currentMap Is Nothing OrElse _zones.Count = 0 Then
            MessageBox.Show(Loc.T("create_map_first"))
            Return
        End If

        Dim zonesWithPolygon = _zones.Where(Function(z) z.HasPolygon).ToList()
        If zonesWithPolygon.Count = 0 Then
            MessageBox.Show(Loc.T("draw_polygon_first"))
            Return
        End If

        Dim categories = GetEnabledCategories()
        If categories.Count = 0 Then
            MessageBox.Show(Loc.T("no_categories"))
            Return
        End If

        ' Cancelling the old source makes any earlier search stop at its next token check. The
        ' local copy lets the Finally block tell whether this run is still the newest one.
        _searchCts?.Cancel()
        _searchCts = New System.Threading.CancellationTokenSource()
        Dim searchCts = _searchCts
        Dim token = _searchCts.Token
        btnSearchAll.Enabled = False
        ShowLoading(True, Loc.T("searching"))

        Try
            For i = 0 To zonesWithPolygon.Count - 1
                Dim zone = zonesWithPolygon(i)
                ' Cancellation is checked before each zone, in addition to inside the service
                ' calls.
                token.ThrowIfCancellationRequested()
                ShowLoading(True, Loc.TF("search_zone_progress", i + 1, zonesWithPolygon.Count, zone.Name))

                Dim results = Await _overpassService.SearchInPolygonAsync(zone.Coordinates, categories, token)

                Dim missingCount = results.Where(Function(p) String.IsNullOrEmpty(p.Address)).Count()
                If missingCount > 0 Then
                    ShowLoading(True, Loc.TF("geocoding_progress", zone.Name, missingCount))
                    ' No progress callback is passed, so the loader keeps showing the geocoding
                    ' message until this step finishes.
                    Await _nominatimService.FillMissingAddressesAsync(results, token, Nothing)
                End If

                ' Contact enrichment runs only when at least one place has a website.
                If results.Where(Function(p) Not String.IsNullOrEmpty(p.Website)).Count() > 0 Then
                    ShowLoading(True, Loc.TF("enriching_contacts", zone.Name))
                    Await _enrichmentService.EnrichContactsAsync(results, token, Sub(done, total) ShowLoading(True, Loc.TF("enriching_progress", done, total)))
                End If

                ' Tagging each place with its zone is what lets RemoveAll, duplicate removal and
                ' the zone lookup match places back to their zone.
                For Each result In results
                    result.ZoneId = zone.Id
                    result.ZoneName = zone.Name
                    result.ZoneColor = zone.Color
                Next

                ' Each zone's places replace its own in the global list, so a cancelled or
                ' failed run keeps the previous places of the zones it did not reach.
                _allResults.RemoveAll(Function(p) p.ZoneId = zone.Id)
                zone.Results = results
                _db.SaveResultsForZone(zone.Id, results)
                _allResults.AddRange(results)

                ' Waits 500 ms between zones but not after the last one. The delay also observes
                ' the token, so a cancel during the pause ends the run.
                If i < zonesWithPolygon.Count - 1 Then
                    Await Task.Delay(500, token)
                End If
            Next

            ' The cards, tabs, filter, map and saved state are refreshed only once, after every
            ' zone has completed.
            RefreshZoneCards()
            RefreshDrawerTabs()
            ApplyFilter()
            RedrawAllZonesOnMap()
            SaveCurrentState()
            UpdateStatus(Loc.TF("search_results", _allResults.Count, zonesWithPolygon.Count))
        Catch ex As OperationCanceledException
            UpdateStatus(Loc.T("cancelled"))
        Catch ex As Exception
            MessageBox.Show(Loc.T("error") & ": " & ex.Message)
            UpdateStatus(Loc.T("error") & ": " & ex.Message)
        Finally
            ' A search cancelled by a newer one leaves the loader and the button to that one.
            If _searchCts Is searchCts Then
                ShowLoading(False, "")
                btnSearchAll.Enabled = True
            End If
        End Try
    End Sub

    Private Async Sub SearchSingleZone(index As Integer)
        ' An index outside the zone list is ignored without any message.
        If index < 0 OrElse index >= _zones.Count Then Return

        Dim zone = _zones(index)
        If Not zone.HasPolygon Then
            MessageBox.Show(Loc.T("draw_polygon_zone_first"))
            Return
        End If

        Dim categories = GetEnabledCategories()
        If categories.Count = 0 Then
            MessageBox.Show(Loc.T("no_categories"))
            Return
        End If

        _searchCts?.Cancel()
        _searchCts = New System.Threading.CancellationTokenSource()
        Dim searchCts = _searchCts
        Dim token = _searchCts.Token
        ' The search-all button is disabled here too, so it cannot be pressed while a single-zone
        ' search is running.
        btnSearchAll.Enabled = False
        ShowLoading(True, zone.Name & "...")

        Try
            Dim results = Await _overpassService.SearchInPolygonAsync(zone.Coordinates, categories, token)

            Dim missingCount = results.Where(Function(p) String.IsNullOrEmpty(p.Address)).Count()
            If missingCount > 0 Then
                ShowLoading(True, Loc.TF("geocoding_progress", zone.Name, missingCount))
                Await _nominatimService.FillMissingAddressesAsync(results, token, Nothing)
            End If

            If results.Where(Function(p) Not String.IsNullOrEmpty(p.Website)).Count() > 0 Then
                ShowLoading(True, Loc.TF("enriching_contacts", zone.Name))
                Await _enrichmentService.EnrichContactsAsync(results, token, Sub(done, total) ShowLoading(True, Loc.TF("enriching_progress", done, total)))
            End If

            For Each result In results
                result.ZoneId = zone.Id
                result.ZoneName = zone.Name
                result.ZoneColor = zone.Color
            Next

            ' Replaces only this zone's places, leaving other zones' places in _allResults
            ' untouched.
            _allResults.RemoveAll(Function(p) p.ZoneId = zone.Id)
            zone.Results = results
            _db.SaveResultsForZone(zone.Id, results)
            _allResults.AddRange(results)

            RefreshZoneCards()
            RefreshDrawerTabs()
            ApplyFilter()
            RedrawAllZonesOnMap()
            SaveCurrentState()
            UpdateStatus(Loc.TF("search_single_results", results.Count, zone.Name))
        Catch ex As OperationCanceledException
            UpdateStatus(Loc.T("cancelled"))
        Catch ex As Exception
            ' Unlike the all-zones search, the error is shown in a dialog but not written to the
            ' status bar.
            MessageBox.Show(Loc.T("error") & ": " & ex.Message)
        Finally
            ' A search cancelled by a newer one leaves the loader and the button to that one.
            If _searchCts Is searchCts Then
                ShowLoading(False, "")
                btnSearchAll.Enabled = True
            End If
        End Try
    End Sub

End Class
