' Manages the main window's saved maps, their zones and results, the category filter bar, and the
' top-bar actions (save, save as, language switch, export, stats), plus small drawing and layout
' helpers. Maps come from _db, and choosing one in cboMaps runs CboMaps_SelectedIndexChanged,
' which loads the zones, rebuilds _allResults and refreshes the cards, drawer tabs, filter and map
' drawing. Create, save and save-as store last_map_id, and LoadSavedMaps reads it to reopen that
' map. Script calls to the web view go through ExecuteJS, which does nothing until _isWebViewReady
' is set; the language switch clears that flag before rebuilding every control. Status and loading
' updates move themselves onto the UI thread when called from another thread.
Imports Microsoft.Web.WebView2.WinForms
Imports ClosedXML.Excel
Imports System.Data
Imports Newtonsoft.Json
Imports System.Drawing.Drawing2D
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core

Partial Public Class FormMain
    Inherits Form

#Region "Data"

    ''' <summary>
    ''' Fills the map box and the saved-maps list, then opens the map used last, or the first one.
    ''' </summary>
    Private Sub LoadSavedMaps()
        ' Both lists are cleared first, so calling this again after create, delete or save-as
        ' rebuilds them without duplicate rows.
        Dim maps = _db.GetMaps()
        cboMaps.Items.Clear()
        pnlSavedMaps.Controls.Clear()
        For Each m In maps
            cboMaps.Items.Add(m)
            ' Each row's lambdas use this local, so each row opens or deletes its own map.
            Dim map = m
            ' A row is 316 px wide: a 276 px name button at x 0 and a 36 px delete button at x
            ' 280, with a 4 px gap between them.
            Dim row As New Panel With {.Size = New Size(316, 26), .BackColor = ColBg2, .Margin = New Padding(0, 0, 0, 2)}
            ' Clicking the name only changes the selection; the map is opened by the selection
            ' handler.
            row.Controls.Add(MakeCardBtnFixed(ICO_MAP & " " & m.Name, ColText, 0, 1, 276, Sub() cboMaps.SelectedItem = map))
            row.Controls.Add(MakeCardBtnFixed(ICO_TRASH, ColRed, 280, 1, 36, Sub() DeleteSavedMap(map)))
            pnlSavedMaps.Controls.Add(row)
        Next
        ' The new-map button is added after the loop, so it always sits below every map row.
        pnlSavedMaps.Controls.Add(MakeCardBtnFixed(Loc.T("new_map"), ColAccent, 0, 0, 316, AddressOf CreateNewMap))

        ' With no maps, the in-memory state is reset to empty and every view is redrawn, so
        ' nothing from a deleted map stays on screen.
        If maps.Count = 0 Then
            _currentMap = Nothing
            _zones = New List(Of ZoneData)()
            _allResults.Clear()
            RefreshZoneCards()
            RefreshDrawerTabs()
            ApplyFilter()
            RedrawAllZonesOnMap()
            UpdateStatus(Loc.T("create_new_map"))
            Return
        End If
        ' Items.Clear above reset the selection to -1, so setting the index below always raises
        ' the change event, even when the same map is picked again. An id that matches no map
        ' gives FindIndex -1, which Math.Max turns into 0; for example maps with ids 5 and 9 and a
        ' stored id of 7 open index 0.
        Dim lastId = _db.GetSetting("last_map_id", "")
        ' Selecting the map opens it through CboMaps_SelectedIndexChanged.
        cboMaps.SelectedIndex = Math.Max(0, maps.FindIndex(Function(m) m.Id.ToString() = lastId))
    End Sub

    Private Sub CreateNewMap()
        ' The suggested name is numbered from the current count, so with 3 maps it gets 4. A
        ' cancelled or blank InputBox returns an empty or whitespace string, and nothing is
        ' created.
        Dim name = InputBox(Loc.T("new_map_prompt"), Loc.T("new_map_title"), Loc.TF("new_map_default", cboMaps.Items.Count + 1))
        If String.IsNullOrWhiteSpace(name) Then Return
        Dim map = _db.CreateMap(name.Trim())
        ' Storing the new id before reloading makes LoadSavedMaps select and open the new map.
        _db.SaveSetting("last_map_id", map.Id.ToString())
        LoadSavedMaps()
    End Sub

    Private Sub DeleteSavedMap(map As MapData)
        If MessageBox.Show(Loc.TF("delete_map_confirm", map.Name), Loc.T("confirm"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        _db.DeleteMap(map.Id)
        ' Clearing _currentMap when the deleted map was open makes the next selection read zones
        ' from the database instead of keeping the deleted map's zones in memory.
        If _currentMap IsNot Nothing AndAlso _currentMap.Id = map.Id Then _currentMap = Nothing
        LoadSavedMaps()
    End Sub

    ''' <summary>
    ''' Opens the chosen map with its zones and their results, and remembers it as the last map.
    ''' </summary>
    Private Sub CboMaps_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' When nothing is selected (index -1), TryCast yields Nothing and the event is ignored.
        Dim map = TryCast(cboMaps.SelectedItem, MapData)
        If map Is Nothing Then Return
        ' The same map chosen again (the language switch rebuilds the window) keeps its zones in
        ' memory, unsaved changes included; another map is read from the database.
        If _currentMap Is Nothing OrElse _currentMap.Id <> map.Id Then
            _zones = _db.GetZones(map.Id)
            ' Indexes into the old zone list are reset to -1, because they would point at the
            ' wrong entries in the new list.
            _activeZoneIndex = -1
            _drawingZoneIndex = -1
            _activeDrawerTab = -1
        End If
        _currentMap = map
        ' _allResults is rebuilt only from the zones' own lists; zones whose Results is Nothing
        ' add nothing.
        _allResults.Clear()
        _allResults.AddRange(_zones.Where(Function(z) z.Results IsNot Nothing).SelectMany(Function(z) z.Results))
        _db.SaveSetting("last_map_id", map.Id.ToString())
        RefreshZoneCards()
        RefreshDrawerTabs()
        ApplyFilter()
        RedrawAllZonesOnMap()
    End Sub

    ''' <summary>
    ''' Writes the current map's zones in their list order, touches the map and remembers it as the
    ''' last map. Results are saved where they change, not here.
    ''' </summary>
    Private Sub SaveCurrentState()
        If _currentMap Is Nothing Then Return
        ' SortOrder takes the list index so the stored order matches the cards. MapId is set again
        ' so every zone is stored under the open map.
        For i = 0 To _zones.Count - 1
            _zones(i).MapId = _currentMap.Id
            _zones(i).SortOrder = i
            _db.SaveZone(_zones(i))
        Next
        _db.TouchMap(_currentMap)
        _db.SaveSetting("last_map_id", _currentMap.Id.ToString())
    End Sub

    ''' <summary>
    ''' Rebuilds the categories bar from the database: one box per category, checked as stored.
    ''' </summary>
    Private Sub LoadCategories()
        _categories = _db.GetCategories()
        ' The checkbox handler tests _suppressEvents, so ApplyFilter runs only for changes made
        ' after this rebuild has finished.
        _suppressEvents = True
        pnlCatCheckboxes.Controls.Clear()
        _catCheckboxes.Clear()
        For Each cat In _categories
            Dim cb As New CheckBox With {.Text = cat.IconEmoji & " " & cat.LocalizedName, .UseMnemonic = False, .Checked = cat.IsEnabled, .AutoSize = True, .Font = New Font("Segoe UI", 8), .ForeColor = ColText, .BackColor = Color.Transparent, .Margin = New Padding(2, 0, 2, 0), .Cursor = Cursors.Hand}
            AddHandler cb.CheckedChanged, Sub(s, ev)
                                              If Not _suppressEvents Then ApplyFilter()
                                          End Sub
            ' _catCheckboxes maps a category Id to its box; GetEnabledCategories and
            ' SaveCategoryStates read the checked state through it.
            _catCheckboxes(cat.Id) = cb
            pnlCatCheckboxes.Controls.Add(cb)
        Next
        _suppressEvents = False

        Dim hasCats = _categories.Count > 0
        lblNoCats.Visible = Not hasCats
        pnlCatCheckboxes.Visible = hasCats
        btnCatAll.Visible = hasCats
        btnCatNone.Visible = hasCats
        ' The box area grows with its rows up to 110 px and scrolls beyond; the All/None links sit
        ' under it.
        Dim boxesH = If(hasCats, Math.Min(110, pnlCatCheckboxes.GetPreferredSize(New Size(pnlCatCheckboxes.Width, 0)).Height), 20)
        pnlCatCheckboxes.Height = boxesH
        ' The links sit 26 px below the top of the box area. With a 110 px area they go at y 136,
        ' and the section becomes 46 + 110 = 156 px high.
        btnCatAll.Location = New Point(10, 26 + boxesH)
        btnCatNone.Location = New Point(80, 26 + boxesH)
        ' With no categories the section is a fixed 50 px, holding only the empty-state label.
        pnlCatsSection.Height = If(hasCats, 46 + boxesH, 50)
    End Sub

    Private Function GetEnabledCategories() As List(Of CategoryData)
        ' A category without a box counts as disabled, so one added to _categories after
        ' LoadCategories is filtered out until the bar is rebuilt.
        Return _categories.Where(Function(c) _catCheckboxes.ContainsKey(c.Id) AndAlso _catCheckboxes(c.Id).Checked).ToList()
    End Function

    Private Sub SaveCategoryStates()
        ' Each box's state is copied into its category object before storing; a category without a
        ' box keeps its previous IsEnabled.
        For Each cat In _categories
            If _catCheckboxes.ContainsKey(cat.Id) Then cat.IsEnabled = _catCheckboxes(cat.Id).Checked
        Next
        _db.SaveCategoryStates(_categories)
    End Sub

#End Region

#Region "Top Bar Buttons"

    Private Sub BtnSave_Click(sender As Object, e As EventArgs)
        ' Nothing is saved without an open map. Ctrl+S also calls this handler, with no sender.
        If _currentMap Is Nothing Then Return
        SaveCurrentState()
        UpdateStatus(Loc.TF("saved_status", _currentMap.Name))
    End Sub

    ''' <summary>
    ''' Copies the zones as they are now, with their results, into a new map and opens it.
    ''' </summary>
    Private Sub BtnSaveAs_Click(sender As Object, e As EventArgs)
        If _currentMap Is Nothing Then Return
        Dim name = InputBox(Loc.T("save_as_prompt"), Loc.T("save_as_title"), _currentMap.Name & Loc.T("copy_suffix"))
        If String.IsNullOrWhiteSpace(name) Then Return
        ' The open map is left untouched; its zones are written as new rows under the copy, with
        ' SortOrder taken from their current list position.
        Dim copy = _db.CreateMap(name.Trim())
        For i = 0 To _zones.Count - 1
            Dim z = _zones(i)
            ' A new ZoneData is built instead of saving the existing one, so the open map's zones
            ' keep their own Id and MapId. No Id is set here; the lines below read nz.Id after
            ' SaveZone.
            Dim nz As New ZoneData With {.MapId = copy.Id, .Name = z.Name, .Color = z.Color, .SortOrder = i, .IsVisible = z.IsVisible, .Coordinates = z.Coordinates, .AreaKm2 = z.AreaKm2}
            _db.SaveZone(nz)
            ' The rows are stored under the new zone's Id, and the copy is read back from the
            ' database when it opens, so they come back with that ZoneId.
            _db.SaveResultsForZone(nz.Id, z.Results)
        Next
        ' _currentMap still holds the old map, so when LoadSavedMaps selects the copy, the handler
        ' sees a different Id and reads the copy's zones from the database.
        _db.SaveSetting("last_map_id", copy.Id.ToString())
        LoadSavedMaps()
        UpdateStatus(Loc.TF("saved_status", copy.Name))
    End Sub

    ''' <summary>
    ''' Switches between English and French and keeps the choice. Captions are read from Loc when
    ''' SetupUI builds the controls, so the window builds them again.
    ''' </summary>
    Private Sub BtnLang_Click(sender As Object, e As EventArgs)
        ' Any value other than "en" switches to "en"; "en" switches to "fr".
        Loc.Language = If(Loc.Language = "en", "fr", "en")
        _db.SaveSetting("language", Loc.Language)
        ' LoadCategories below reads the checked set back from the database.
        SaveCategoryStates()
        ' The collection is copied with ToList before the loop, because disposing a child control
        ' removes it from Me.Controls and would change the collection while it is being
        ' enumerated.
        For Each c In Me.Controls.Cast(Of Control)().ToList()
            c.Dispose()
        Next
        ' Clearing the flag makes ExecuteJS and ShowLoading skip script calls until the rebuilt
        ' window's web view is ready.
        _isWebViewReady = False
        ' SetupUI adds this handler again.
        RemoveHandler Me.Resize, AddressOf FormMain_Resize
        SetupUI()
        LoadCategories()
        ' _currentMap is kept, so this reselects the stored last map, normally the one open before
        ' the switch.
        LoadSavedMaps()
    End Sub

    ''' <summary>
    ''' True when the licence allows the feature; otherwise says so and opens the licence dialog.
    ''' </summary>
    Private Function CheckLicense(feature As String) As Boolean
        If LicenseService.HasFeature(feature) Then Return True
        MessageBox.Show(If(Loc.Language = "fr",
            "Cette fonction demande une licence valide ou l'essai en cours.",
            "This feature needs a valid license or an active trial."),
            "Zone Scraper Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Dim licDlg As New LicenseForm()
        licDlg.ShowDialog(Me)
        ' The title is refreshed with the tier after the dialog closes, but the call still returns
        ' False. The caller stops, and the user has to start the action again.
        Me.Text = "Zone Scraper Pro — " & LicenseService.Current.DisplayTier
        Return False
    End Function

#End Region

#Region "Export"

    Private Sub BtnExport_Click(sender As Object, e As EventArgs)
        If Not CheckLicense("export") Then Return
        If _allResults.Count = 0 Then
            MessageBox.Show(Loc.T("no_results_to_export"))
            Return
        End If

        Dim resultsToExport As List(Of PlaceResult)
        ' The choice is offered only when the filter hides some results but still shows at least
        ' one. Yes exports the filtered list, No exports all, and Cancel exports nothing. For
        ' example, 40 of 120 shown asks first, while 0 of 120 shown exports all 120 without
        ' asking.
        If _filteredResults.Count <> _allResults.Count AndAlso _filteredResults.Count > 0 Then
            Dim res = MessageBox.Show(
            Loc.TF("export_filtered", _filteredResults.Count) & vbCrLf & vbCrLf &
            Loc.TF("export_all", _allResults.Count),
            Loc.T("export_title"),
            MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If res = DialogResult.Yes Then
                resultsToExport = _filteredResults
            ElseIf res = DialogResult.No Then
                resultsToExport = _allResults
            Else
                Return
            End If
        Else
            resultsToExport = _allResults
        End If

        If resultsToExport.Count = 0 Then
            MessageBox.Show(Loc.T("no_results_to_export"))
            Return
        End If

        Using sfd As New SaveFileDialog()
            sfd.Filter = "Excel (*.xlsx)|*.xlsx"
            Dim mapName As String = If(_currentMap IsNot Nothing, _currentMap.Name, "Export")
            ' The suggested file name ends with the current date and time to the second, so
            ' repeated exports get different default names.
            sfd.FileName = $"ZoneScraperPro_{mapName}_{DateTime.Now:yyyyMMdd_HHmmss}.xlsx"
            If sfd.ShowDialog() = DialogResult.OK Then
                ' Any exception from writing the workbook or opening the file is shown in a
                ' message box and goes no further.
                Try
                    ExcelExportService.ExportToExcel(resultsToExport, _zones, _categories, If(_currentMap?.Name, "Export"), sfd.FileName)
                    UpdateStatus(Loc.TF("exported_status", sfd.FileName))
                    Dim open = MessageBox.Show(Loc.T("open_file"), Loc.T("export_title"), MessageBoxButtons.YesNo)
                    ' UseShellExecute lets the operating system open the file with the program
                    ' registered for .xlsx.
                    If open = DialogResult.Yes Then Process.Start(New ProcessStartInfo(sfd.FileName) With {.UseShellExecute = True})
                Catch ex As Exception
                    MessageBox.Show(Loc.T("error") & ": " & ex.Message)
                End Try
            End If
        End Using
    End Sub

#End Region

#Region "JS / Status / Loading"

    ''' <summary>
    ''' The returned task is not awaited, so callers get no script result. Exceptions thrown while
    ''' starting the call are ignored, and calls before the view is ready do nothing.
    ''' </summary>
    Private Sub ExecuteJS(script As String)
        If _isWebViewReady Then
            If webView?.CoreWebView2 IsNot Nothing Then
                Try
                    webView.CoreWebView2.ExecuteScriptAsync(script)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub UpdateStatus(text As String)
        If lblStatus IsNot Nothing Then
            ' Invoke runs the assignment on the UI thread and waits for it, so background search
            ' code can call this directly.
            If InvokeRequired Then
                Invoke(Sub() lblStatus.Text = text)
            Else
                lblStatus.Text = text
            End If
        End If
    End Sub

    Private Sub ShowLoading(show As Boolean, Optional text As String = "")
        ' Called from another thread, the method runs itself again on the UI thread and returns.
        If InvokeRequired Then
            Invoke(Sub() ShowLoading(show, text))
            Return
        End If

        ' An empty text keeps the label's previous text.
        If Not String.IsNullOrEmpty(text) Then
            lblLoadingText.Text = text
        End If

        btnCancelSearch.Visible = show
        If show Then
            ' The cancel button is re-enabled and given its caption again each time loading is
            ' shown.
            btnCancelSearch.Enabled = True
            btnCancelSearch.Text = ICO_CROSS & " " & Loc.T("cancel")
        End If

        If _isWebViewReady Then
            ' JsonConvert turns the text into a quoted, escaped script string, and the Boolean is
            ' lowercased to true or false for the script. The fallback to "searching" applies only
            ' when Nothing is passed; the default empty text is sent as an empty message.
            Dim msgJson = JsonConvert.SerializeObject(If(text, Loc.T("searching")))
            ExecuteJS($"showLoading({show.ToString().ToLower()}, {msgJson})")
        End If

        If show AndAlso Not String.IsNullOrEmpty(text) Then
            UpdateStatus(text)
        End If
    End Sub

#End Region

#Region "Drawing Helpers"

    Private Function GetCategoryIcon(iconName As String, hexColor As String) As Bitmap
        ' A Nothing icon name falls back to "generic". The caller receives a new bitmap and owns
        ' it.
        Dim emoji = CategoryIcons.GetEmoji(If(iconName, "generic"))
        Dim bmp As New Bitmap(24, 24, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.Clear(Color.Transparent)
            Using emojiFont As New Font("Segoe UI Emoji", 14)
                Dim sz = g.MeasureString(emoji, emojiFont)
                ' The emoji is centred in the 24 px square; for example, text measuring 20 by 26
                ' is drawn at (2, -1).
                g.DrawString(emoji, emojiFont, Brushes.White, (24 - sz.Width) / 2, (24 - sz.Height) / 2)
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Buttons are a fixed 24 px high. Text wider than w - 4 px at 7.5 pt switches to 6.75 pt, and
    ''' AutoEllipsis trims whatever still does not fit; a 276 px button shrinks its font once its
    ''' text measures over 272 px.
    ''' </summary>
    Private Function MakeCardBtnFixed(txt As String, fc As Color, x As Integer, y As Integer, w As Integer, handler As Action) As Button
        Dim btn As New Button() With {
            .Text = txt, .Location = New Point(x, y), .Size = New Size(w, 24),
            .FlatStyle = FlatStyle.Flat, .BackColor = ColBg, .ForeColor = fc,
            .Font = New Font("Segoe UI", 7.5F), .Cursor = Cursors.Hand,
            .TextAlign = ContentAlignment.MiddleCenter, .AutoEllipsis = True, .Padding = New Padding(0)}
        Using g As Graphics = btn.CreateGraphics()
            If g.MeasureString(txt, btn.Font).Width > w - 4 Then btn.Font = New Font("Segoe UI", 6.75F)
        End Using
        btn.FlatAppearance.BorderColor = ColBorder
        btn.FlatAppearance.BorderSize = 1
        ' The Action is wrapped in a lambda, so any parameterless method or lambda can serve as
        ' the click handler.
        AddHandler btn.Click, Sub() handler()
        Return btn
    End Function

    Private Function DrawChip(g As Graphics, f As Font, txt As String, col As Color, x As Integer, y As Integer) As Integer
        Dim sz = g.MeasureString(txt, f)
        ' The chip is the text width plus 14 px: 4 px to the dot, the 7 px dot, and a margin after
        ' the text, which starts at x + 13.
        Dim chipW As Integer = CInt(sz.Width) + 14
        Dim chipH As Integer = 16
        Using bgBrush As New SolidBrush(Color.FromArgb(40, col.R, col.G, col.B))
            Using path As New GraphicsPath()
                ' Two 16 px half circles, left and right, joined by CloseFigure, form a capsule
                ' filled with the colour at alpha 40.
                path.AddArc(x, y, chipH, chipH, 90, 180)
                path.AddArc(x + chipW - chipH, y, chipH, chipH, 270, 180)
                path.CloseFigure()
                g.FillPath(bgBrush, path)
            End Using
        End Using
        Using dotBrush As New SolidBrush(col)
            g.FillEllipse(dotBrush, x + 4, y + 4, 7, 7)
        End Using
        Using textBrush As New SolidBrush(col)
            g.DrawString(txt, f, textBrush, CSng(x + 13), CSng(y + 1))
        End Using
        ' Returns where the next chip starts, 3 px after this one; text 50 px wide drawn at x 10
        ' makes a 64 px chip and returns 77.
        Return x + chipW + 3
    End Function

    Private Sub DrawRoundedRect(g As Graphics, pen As Pen, rect As Rectangle, radius As Integer)
        ' Each corner is an arc in a square of side 2 × radius, added clockwise from top-left;
        ' CloseFigure and the path itself add the straight edges between them. Radius 6 gives 12
        ' px corner squares.
        Dim d = radius * 2
        Using path As New GraphicsPath()
            path.AddArc(rect.X, rect.Y, d, d, 180, 90)
            path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
            path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
            path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
            path.CloseFigure()
            g.DrawPath(pen, path)
        End Using
    End Sub

#End Region

#Region "Button & Border Helpers"

    Private Function CreateTopButton(text As String, bg As Color, fg As Color,
                                      Optional bold As Boolean = False) As Button
        Dim b As New Button() With {
            .Text = text, .AutoSize = True, .Padding = New Padding(4, 0, 4, 0),
            .Height = 30, .FlatStyle = FlatStyle.Flat, .BackColor = bg, .ForeColor = fg,
            .Font = New Font("Segoe UI", 9, If(bold, FontStyle.Bold, FontStyle.Regular)),
            .Cursor = Cursors.Hand}
        ' Accent-coloured buttons get a border in the same colour; all others get the common
        ' border colour.
        b.FlatAppearance.BorderColor = If(bg = ColAccent, ColAccent, ColBorder)
        b.FlatAppearance.BorderSize = 1
        Return b
    End Function

    Private Sub AddBorderPaint(pnl As Panel, side As String)
        ' Only "bottom" and "right" draw a line, on the panel's last pixel row or column; any
        ' other value adds a handler that draws nothing.
        AddHandler pnl.Paint, Sub(s, e)
                                  Using p As New Pen(ColBorder, 1)
                                      If side = "bottom" Then
                                          e.Graphics.DrawLine(p, 0, pnl.Height - 1, pnl.Width, pnl.Height - 1)
                                      ElseIf side = "right" Then
                                          e.Graphics.DrawLine(p, pnl.Width - 1, 0, pnl.Width - 1, pnl.Height)
                                      End If
                                  End Using
                              End Sub
    End Sub

#End Region

#Region "Resize / Layout"

    Private Sub FormMain_Resize(sender As Object, e As EventArgs)
        PositionTopBarButtons()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        PositionTopBarButtons()
    End Sub

    Private Sub PositionTopBarButtons()
        ' Resize or OnShown can fire before the controls exist, in which case nothing is placed.
        If btnSearchAll Is Nothing OrElse pnlTopBar Is Nothing Then Return

        Dim btns() As Button = {
            btnSearchAll, btnExport, btnCsv, btnStats, btnDupes,
            btnSaveAs, btnSave, btnLang, btnLicense
        }
        For Each b In btns
            ' PerformLayout first, so that auto-sized buttons report a PreferredSize that matches
            ' their current caption.
            If b IsNot Nothing Then b.PerformLayout()
        Next

        ' Buttons are placed right to left from 12 px inside the right edge, 4 px apart, in array
        ' order, so btnSearchAll ends up rightmost. On a 1200 px bar, a 100 px btnSearchAll goes
        ' at x 1088.
        Dim x As Integer = pnlTopBar.Width - 12
        For Each b In btns
            If b IsNot Nothing Then
                x -= b.PreferredSize.Width
                b.Location = New Point(x, 9)
                x -= 4
            End If
        Next

        lblStatus.Location = New Point(440, 16)
    End Sub

#End Region

#Region "Keyboard Shortcuts"

    Private Sub FormMain_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control Then
            ' Ctrl+E and Ctrl+S call the button handlers directly, so the same licence and
            ' open-map checks apply. SuppressKeyPress stops the key from also reaching the focused
            ' control.
            Select Case e.KeyCode
                Case Keys.E
                    e.SuppressKeyPress = True
                    BtnExport_Click(Nothing, Nothing)
                Case Keys.F
                    e.SuppressKeyPress = True
                    If txtFilter IsNot Nothing Then txtFilter.Focus()
                Case Keys.S
                    e.SuppressKeyPress = True
                    BtnSave_Click(Nothing, Nothing)
            End Select
        End If
    End Sub

#End Region

#Region "Detail Popup"

    Private Sub ShowDetailPopup(p As PlaceResult)
        If p Is Nothing Then Return
        Using popup As New Form()
            popup.Text = Loc.T("detail_title")
            popup.Size = New Size(520, 520)
            popup.StartPosition = FormStartPosition.CenterParent
            popup.BackColor = ColBg
            popup.ForeColor = ColText
            popup.Font = New Font("Segoe UI", 9.5F)
            popup.FormBorderStyle = FormBorderStyle.FixedDialog
            popup.MaximizeBox = False
            popup.MinimizeBox = False

            ' y is shared with the addRow lambda below; each row moves it down 28 px.
            Dim y As Integer = 16

            Dim addRow = Sub(lbl As String, val As String, isLink As Boolean)
                             Dim l As New Label() With {.Text = lbl, .Location = New Point(16, y), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = ColMuted}
                             popup.Controls.Add(l)
                             ' Nothing values show as empty, and the value label sits 2 px higher
                             ' to line up with the smaller bold caption.
                             Dim v As New Label() With {.Text = If(val, ""), .Location = New Point(140, y - 2), .Size = New Size(340, 22), .Font = New Font("Segoe UI", 9), .ForeColor = If(isLink, ColAccent, ColText)}
                             popup.Controls.Add(v)
                             y += 28
                         End Sub

            addRow(Loc.T("col_name"), p.DisplayName, False)
            addRow(Loc.T("excel_col_category"), p.CategoryDisplay, False)
            addRow(Loc.T("col_address"), p.Address, False)
            addRow(Loc.T("col_city"), p.City, False)
            addRow(Loc.T("excel_col_postal"), p.PostalCode, False)
            addRow(Loc.T("col_phone"), p.Phone, False)
            addRow(Loc.T("col_email"), p.Email, False)
            addRow(Loc.T("col_website"), p.Website, True)
            addRow(Loc.T("excel_col_hours"), p.OpeningHours, False)
            addRow("Brand", p.Brand, False)
            addRow(Loc.T("col_zone"), p.ZoneName, False)

            Dim lblS As New Label() With {.Text = Loc.T("col_status"), .Location = New Point(16, y), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = ColMuted}
            popup.Controls.Add(lblS)
            Dim cmbS As New ComboBox() With {.Location = New Point(140, y - 2), .Size = New Size(150, 22), .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = ColCard, .ForeColor = ColText}
            cmbS.Items.AddRange(New Object() {"", Loc.T("status_new"), Loc.T("status_contacted"), Loc.T("status_lead"), Loc.T("status_client"), Loc.T("status_skip")})
            ' statusVals lines up with the combo items by index, turning a stored code into its
            ' caption and back. An unknown or missing code selects the empty first entry.
            Dim statusVals() As String = {"", "new", "contacted", "lead", "client", "skip"}
            Dim si As Integer = Array.IndexOf(statusVals, If(p.Status, ""))
            If si < 0 Then si = 0
            cmbS.SelectedIndex = si
            popup.Controls.Add(cmbS)
            y += 28

            Dim lblN As New Label() With {.Text = Loc.T("col_notes"), .Location = New Point(16, y), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = ColMuted}
            popup.Controls.Add(lblN)
            Dim txtN As New TextBox() With {.Text = If(p.Notes, ""), .Location = New Point(140, y - 2), .Size = New Size(340, 60), .Multiline = True, .BackColor = ColCard, .ForeColor = ColText, .BorderStyle = BorderStyle.FixedSingle}
            popup.Controls.Add(txtN)
            y += 68

            Dim btnCopy As New Button() With {.Text = Loc.T("detail_copy_all"), .Location = New Point(16, y), .Size = New Size(110, 32), .FlatStyle = FlatStyle.Flat, .BackColor = ColAccent, .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand}
            btnCopy.FlatAppearance.BorderSize = 0
            AddHandler btnCopy.Click, Sub()
                                          Dim sb As New System.Text.StringBuilder()
                                          sb.AppendLine(p.DisplayName)
                                          If Not String.IsNullOrEmpty(p.Address) Then sb.AppendLine(p.Address)
                                          If Not String.IsNullOrEmpty(p.City) Then sb.AppendLine(p.City)
                                          If Not String.IsNullOrEmpty(p.PostalCode) Then sb.AppendLine(p.PostalCode)
                                          If Not String.IsNullOrEmpty(p.Phone) Then sb.AppendLine(Loc.T("col_phone") & ": " & p.Phone)
                                          If Not String.IsNullOrEmpty(p.Email) Then sb.AppendLine(Loc.T("col_email") & ": " & p.Email)
                                          If Not String.IsNullOrEmpty(p.Website) Then sb.AppendLine(Loc.T("col_website") & ": " & p.Website)
                                          ' Empty fields are left out; the name always comes
                                          ' first, and phone, email and website carry their
                                          ' localized captions.
                                          Clipboard.SetText(sb.ToString())
                                          UpdateStatus(Loc.T("detail_copy_all") & " ✓")
                                      End Sub
            popup.Controls.Add(btnCopy)

            Dim btnMaps As New Button() With {.Text = Loc.T("detail_open_maps"), .Location = New Point(134, y), .Size = New Size(110, 32), .FlatStyle = FlatStyle.Flat, .BackColor = ColGreen, .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand}
            btnMaps.FlatAppearance.BorderSize = 0
            AddHandler btnMaps.Click, Sub() OpenInGoogleMaps(p)
            popup.Controls.Add(btnMaps)

            Dim btnOk As New Button() With {.Text = "OK", .Location = New Point(400, y), .Size = New Size(80, 32), .FlatStyle = FlatStyle.Flat, .BackColor = ColCard, .ForeColor = ColText, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .DialogResult = DialogResult.OK}
            btnOk.FlatAppearance.BorderSize = 0
            popup.Controls.Add(btnOk)
            popup.AcceptButton = btnOk

            ' ShowDialog blocks until the popup closes, however it is closed, and the lines after
            ' it then write the edits back.
            popup.ShowDialog(Me)

            ' Math.Max turns index -1 into the empty status.
            p.Status = statusVals(Math.Max(0, cmbS.SelectedIndex))
            p.Notes = txtN.Text
            ' The owning zone is found by which Results list contains p, not by ZoneId, and that
            ' whole list is saved under p.ZoneId.
            _db.SaveResultsForZone(p.ZoneId, _zones.FirstOrDefault(Function(z) z.Results IsNot Nothing AndAlso z.Results.Contains(p))?.Results)
        End Using
    End Sub

#End Region

#Region "Category Stats"

    Private Sub BtnStats_Click(sender As Object, e As EventArgs)
        If Not CheckLicense("stats") Then Return
        If _allResults.Count = 0 Then
            UpdateStatus(Loc.T("no_results_to_export"))
            Return
        End If

        Using popup As New Form()
            popup.Text = Loc.T("stats_title")
            popup.Size = New Size(500, 400)
            popup.StartPosition = FormStartPosition.CenterParent
            popup.BackColor = ColBg
            popup.ForeColor = ColText
            popup.FormBorderStyle = FormBorderStyle.FixedDialog
            popup.MaximizeBox = False
            popup.MinimizeBox = False

            Dim total = _allResults.Count
            Dim withPhone = _allResults.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Phone)).Count
            Dim withEmail = _allResults.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Email)).Count
            Dim withWebsite = _allResults.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Website)).Count
            Dim withAddress = _allResults.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Address)).Count

            Dim pnl As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .BackColor = ColBg}
            Dim yy As Integer = 10

            Dim addSB = Sub(caption As String, val As Integer, clr As Color)
                            ' CInt rounds half to even, so 1 of 8 (12.5) shows as 12%.
                            Dim pctV As Integer = If(total > 0, CInt(val * 100 / total), 0)
                            Dim row As New Label() With {.Text = $"{caption}: {val} ({pctV}%)", .Location = New Point(20, yy), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = clr}
                            pnl.Controls.Add(row)
                            yy += 22
                            ' Bars scale to 380 px for the total, with a 2 px minimum so that a
                            ' zero still shows; 30 of 120 gives 95 px.
                            Dim barW As Integer = Math.Max(2, CInt(380 * val / Math.Max(1, total)))
                            Dim bar As New Panel() With {.BackColor = clr, .Size = New Size(barW, 4), .Location = New Point(20, yy)}
                            pnl.Controls.Add(bar)
                            yy += 14
                        End Sub

            addSB(Loc.T("stats_total"), total, ColAccent)
            addSB(Loc.T("stats_with_phone"), withPhone, ColGreen)
            addSB(Loc.T("stats_with_email"), withEmail, ColAccent)
            addSB(Loc.T("stats_with_website"), withWebsite, Color.FromArgb(245, 158, 11))
            addSB(Loc.T("stats_with_address"), withAddress, Color.FromArgb(6, 182, 212))

            yy += 10
            Dim lblZ As New Label() With {.Text = "Per Zone:", .Location = New Point(20, yy), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = ColMuted}
            pnl.Controls.Add(lblZ)
            yy += 24

            For Each z In _zones
                ' Zones whose Results is Nothing are listed with zero counts rather than skipped.
                Dim zTotal = If(z.Results?.Count, 0)
                Dim zPhone = If(z.Results Is Nothing, 0, z.Results.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Phone)).Count)
                Dim zEmail = If(z.Results Is Nothing, 0, z.Results.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Email)).Count)
                Dim zl As New Label() With {.Text = $"  {z.Name}: {zTotal} places, {zPhone} phones, {zEmail} emails", .Location = New Point(20, yy), .AutoSize = True, .Font = New Font("Segoe UI", 9), .ForeColor = ColText}
                pnl.Controls.Add(zl)
                yy += 20
            Next

            popup.Controls.Add(pnl)
            popup.ShowDialog(Me)
        End Using
    End Sub

#End Region
End Class
