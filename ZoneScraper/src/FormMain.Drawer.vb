Partial Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' Builds the results drawer inside pnlDrawer: header (title, count, filter box), zone tabs and
    ''' the grid. Runs inside SetupUI, before categories and maps are loaded, and again when the
    ''' window is rebuilt; it then shows the current _filteredResults as they are.
    ''' </summary>
    Private Sub SetupDrawer()
        dgvResults = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BorderStyle = BorderStyle.None,
            .BackgroundColor = ColBg2, .GridColor = ColBorder, .EnableHeadersVisualStyles = False,
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing, .ColumnHeadersHeight = 28}
        dgvResults.RowTemplate.Height = 24
        dgvResults.DefaultCellStyle.BackColor = ColBg2
        dgvResults.DefaultCellStyle.ForeColor = ColText
        dgvResults.DefaultCellStyle.SelectionBackColor = ColCardHi
        dgvResults.DefaultCellStyle.SelectionForeColor = ColText
        dgvResults.DefaultCellStyle.Font = New Font("Segoe UI", 8.5F)
        dgvResults.AlternatingRowsDefaultCellStyle.BackColor = ColBg
        dgvResults.ColumnHeadersDefaultCellStyle.BackColor = ColCard
        dgvResults.ColumnHeadersDefaultCellStyle.ForeColor = ColMuted
        dgvResults.ColumnHeadersDefaultCellStyle.SelectionBackColor = ColCard
        dgvResults.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 8, FontStyle.Bold)

        ' The order must match DrawerRowValues. The category column uses the Excel key, as the
        ' detail popup does, because there is no col_category.
        Dim cols = {"col_name", "excel_col_category", "col_address", "col_city", "col_phone", "col_email", "col_website", "col_zone", "col_status", "col_notes"}
        Dim weights = {160, 90, 150, 80, 90, 120, 120, 70, 60, 100}
        For i = 0 To cols.Length - 1
            dgvResults.Columns.Add(New DataGridViewTextBoxColumn With {.Name = cols(i), .HeaderText = Loc.T(cols(i)), .FillWeight = weights(i), .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next

        AddHandler dgvResults.CellDoubleClick, Sub(s, ev)
                                                   If ev.RowIndex < 0 Then Return
                                                   Dim row = dgvResults.Rows(ev.RowIndex)
                                                   Dim p = TryCast(row.Tag, PlaceResult)
                                                   ShowDetailPopup(p)
                                                   ' The popup may have changed status and notes.
                                                   If p IsNot Nothing Then row.SetValues(DrawerRowValues(p))
                                               End Sub
        ' A right-click selects the row under the mouse, so the menu acts on that row.
        AddHandler dgvResults.CellMouseDown, Sub(s, ev)
                                                 If ev.Button = MouseButtons.Right AndAlso ev.RowIndex >= 0 Then
                                                     dgvResults.CurrentCell = dgvResults.Rows(ev.RowIndex).Cells(Math.Max(0, ev.ColumnIndex))
                                                 End If
                                             End Sub
        dgvResults.ContextMenuStrip = BuildResultsMenu()
        pnlDrawer.Controls.Add(dgvResults)

        pnlDrawerTabs = New Panel With {.Dock = DockStyle.Top, .Height = 32, .BackColor = ColBg2, .AutoScroll = True}
        pnlDrawer.Controls.Add(pnlDrawerTabs)

        Dim pnlHeader = New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = ColBg2}
        Dim lblHeader = New Label With {.Text = ICO_CLIP & " " & Loc.T("results_header"), .Location = New Point(12, 11), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = ColText, .BackColor = Color.Transparent}
        pnlHeader.Controls.Add(lblHeader)
        lblResultCount = New Label With {.Text = Loc.TF("places_count", _filteredResults.Count), .Location = New Point(lblHeader.Right + 8, 14), .AutoSize = True, .Font = New Font("Consolas", 8.5F), .ForeColor = ColMuted, .BackColor = Color.Transparent}
        pnlHeader.Controls.Add(lblResultCount)

        ' net48's TextBox has no placeholder: the hint is shown as grey text while the box is
        ' empty and unfocused, and ApplyFilter ignores it.
        Dim placeholder = Loc.T("filter_placeholder")
        txtFilter = New TextBox With {.Text = placeholder, .Size = New Size(240, 24), .Location = New Point(pnlHeader.Width - 252, 9), .BackColor = ColCard, .ForeColor = ColDim, .BorderStyle = BorderStyle.FixedSingle, .Font = New Font("Segoe UI", 9)}
        AddHandler txtFilter.Enter, Sub(s, ev)
                                        If txtFilter.Text = placeholder Then
                                            txtFilter.Text = ""
                                            txtFilter.ForeColor = ColText
                                        End If
                                    End Sub
        AddHandler txtFilter.Leave, Sub(s, ev)
                                        If txtFilter.Text = "" Then
                                            txtFilter.ForeColor = ColDim
                                            txtFilter.Text = placeholder
                                        End If
                                    End Sub
        ' Each keystroke restarts the timer, so the filter runs once typing pauses.
        AddHandler txtFilter.TextChanged, Sub(s, ev)
                                              _filterTimer.Stop()
                                              _filterTimer.Start()
                                          End Sub
        pnlHeader.Controls.Add(txtFilter)
        AddHandler pnlHeader.Resize, Sub(s, ev) txtFilter.Left = pnlHeader.Width - txtFilter.Width - 12
        pnlDrawer.Controls.Add(pnlHeader)

        ' The timer outlives a rebuild of the window, so it is made once.
        If _filterTimer Is Nothing Then
            _filterTimer = New System.Windows.Forms.Timer With {.Interval = 300}
            AddHandler _filterTimer.Tick, Sub(s, ev)
                                              _filterTimer.Stop()
                                              ApplyFilter()
                                          End Sub
        End If

        RefreshDrawerTabs()
        FillResultsGrid()
    End Sub

    ''' <summary>The right-click menu of the grid; every item acts on the current row's place.</summary>
    Private Function BuildResultsMenu() As ContextMenuStrip
        Dim menu As New ContextMenuStrip With {.Renderer = New ToolStripProfessionalRenderer(New DarkMenuColorTable()), .BackColor = ColBg2, .ForeColor = ColText, .ShowImageMargin = False}
        Dim current = Function() TryCast(dgvResults.CurrentRow?.Tag, PlaceResult)
        Dim add = Sub(key As String, act As Action(Of PlaceResult))
                      Dim item As New ToolStripMenuItem(Loc.T(key)) With {.ForeColor = ColText}
                      AddHandler item.Click, Sub(s, ev)
                                                 Dim p = current()
                                                 If p IsNot Nothing Then act(p)
                                             End Sub
                      menu.Items.Add(item)
                  End Sub
        add("ctx_copy_name", Sub(p) CopyToClipboard(p.DisplayName))
        add("ctx_copy_phone", Sub(p) CopyToClipboard(p.Phone))
        add("ctx_copy_email", Sub(p) CopyToClipboard(p.Email))
        menu.Items.Add(New ToolStripSeparator())
        add("ctx_open_website", Sub(p)
                                    If Not String.IsNullOrWhiteSpace(p.Website) Then OpenWithShell(p.Website)
                                End Sub)
        add("ctx_open_maps", Sub(p) OpenInGoogleMaps(p))
        menu.Items.Add(New ToolStripSeparator())
        add("ctx_copy_row", Sub(p) CopyToClipboard(String.Join(vbTab, dgvResults.CurrentRow.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)))))
        AddHandler menu.Opening, Sub(s, ev) ev.Cancel = current() Is Nothing
        Return menu
    End Function

    ''' <summary>Clipboard.SetText refuses an empty string, so an empty value copies nothing.</summary>
    Private Sub CopyToClipboard(text As String)
        If String.IsNullOrEmpty(text) Then Return
        Clipboard.SetText(text)
        UpdateStatus(text & " ✓")
    End Sub

    ''' <summary>One grid row for a place, in the column order built by SetupDrawer.</summary>
    Private Function DrawerRowValues(p As PlaceResult) As Object()
        ' Statuses are stored as keys ("new", "lead"...) and shown in the current language.
        Dim status = If(String.IsNullOrEmpty(p.Status), "", Loc.T("status_" & p.Status))
        Return {p.DisplayName, p.CategoryDisplay, p.Address, p.City, p.Phone, p.Email, p.Website, p.ZoneName, status, p.Notes}
    End Function

    ''' <summary>Shows _filteredResults in the grid (each row's Tag is its place) and the count.</summary>
    Private Sub FillResultsGrid()
        dgvResults.Rows.Clear()
        Dim rows As New List(Of DataGridViewRow)()
        For Each p In _filteredResults
            Dim row As New DataGridViewRow With {.Tag = p}
            row.CreateCells(dgvResults, DrawerRowValues(p))
            rows.Add(row)
        Next
        dgvResults.Rows.AddRange(rows.ToArray())
        lblResultCount.Text = Loc.TF("places_count", _filteredResults.Count)
    End Sub

    ''' <summary>
    ''' One tab "All (n)" and one per zone with its number of results; a click selects the tab
    ''' (_activeDrawerTab: -1 for All, else the zone's index) and applies the filter.
    ''' </summary>
    Private Sub RefreshDrawerTabs()
        ' A zone tab that no longer exists falls back to All.
        If _activeDrawerTab >= _zones.Count Then _activeDrawerTab = -1
        For Each old In pnlDrawerTabs.Controls.Cast(Of Control)().ToList()
            old.Dispose()
        Next
        Dim x = 10
        For i = -1 To _zones.Count - 1
            Dim text As String
            If i < 0 Then
                text = Loc.TF("all_tab", _allResults.Count)
            Else
                Dim zoneId = _zones(i).Id
                text = $"{_zones(i).Name} ({_allResults.Where(Function(r) r.ZoneId = zoneId).Count()})"
            End If
            Dim tab As New Button With {.Text = text, .Tag = i, .AutoSize = True, .Height = 24, .Location = New Point(x, 4), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 8.5F), .Cursor = Cursors.Hand}
            tab.FlatAppearance.BorderColor = ColBorder
            StyleDrawerTab(tab)
            AddHandler tab.Click, Sub(s, ev)
                                      _activeDrawerTab = CInt(tab.Tag)
                                      For Each b In pnlDrawerTabs.Controls.OfType(Of Button)()
                                          StyleDrawerTab(b)
                                      Next
                                      ApplyFilter()
                                  End Sub
            pnlDrawerTabs.Controls.Add(tab)
            x += tab.PreferredSize.Width + 4
        Next
    End Sub

    Private Sub StyleDrawerTab(tab As Button)
        Dim active = CInt(tab.Tag) = _activeDrawerTab
        tab.BackColor = If(active, ColAccent, ColCard)
        tab.ForeColor = If(active, Color.White, ColMuted)
    End Sub

    ''' <summary>
    ''' _filteredResults becomes the places of _allResults whose category is checked, that lie in
    ''' the selected zone tab and whose name, category, address, city, phone, e-mail or website
    ''' contains the filter text (any case); the grid, the count and the map follow.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim enabledKeys = New HashSet(Of String)(GetEnabledCategories().Select(Function(c) c.CategoryKey))
        Dim zone = If(_activeDrawerTab >= 0 AndAlso _activeDrawerTab < _zones.Count, _zones(_activeDrawerTab), Nothing)
        Dim query = txtFilter.Text.Trim()
        If txtFilter.Text = Loc.T("filter_placeholder") Then query = ""

        Dim contains = Function(value As String) If(value, "").IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0
        _filteredResults = _allResults.Where(Function(p) enabledKeys.Contains(p.Category) AndAlso
                                                 (zone Is Nothing OrElse p.ZoneId = zone.Id) AndAlso
                                                 (query = "" OrElse contains(p.DisplayName) OrElse contains(p.CategoryDisplay) OrElse
                                                  contains(p.Address) OrElse contains(p.City) OrElse contains(p.Phone) OrElse
                                                  contains(p.Email) OrElse contains(p.Website))).ToList()
        FillResultsGrid()
        RedrawAllZonesOnMap()
    End Sub

    ''' <summary>
    ''' Opens the Google Maps search the Excel export links to: the display name, plus the full
    ''' address when there is one, escaped.
    ''' </summary>
    Private Sub OpenInGoogleMaps(p As PlaceResult)
        Dim searchTerm = p.DisplayName
        If Not String.IsNullOrWhiteSpace(p.FullAddress) Then searchTerm &= " " & p.FullAddress
        OpenWithShell("https://www.google.com/maps/search/" & Uri.EscapeDataString(searchTerm))
    End Sub

    ''' <summary>Opens an address with the shell (the browser); a failure is shown as the export shows one.</summary>
    Private Sub OpenWithShell(url As String)
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Loc.T("error") & ": " & ex.Message)
        End Try
    End Sub

End Class
