' Builds the main window of a zone-based place search tool. The constructor opens the SQLite
' settings store and picks the interface language from it, then starts licensing. It builds the
' interface with SetupUI and SetupSidebar, loads categories and saved maps, and finally checks the
' license, showing the activation dialog first if needed. Localized text is read from Loc when
' each control is created, so Loc.Language must be set before SetupUI runs. Form-wide state lives
' in the fields: zones, categories, result lists, zone indexes, the search cancellation source and
' an event-suppression flag, and the handlers built here read and change it.
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class FormMain
    Inherits Form

    ' -- Services --------------------------------------------------------
    Private _db As SQLiteService
    ''' <summary>
    ''' The three services are created by field initializers, so they already exist before the
    ''' constructor body runs and before any handler can use them.
    ''' </summary>
    Private _overpassService As New OverpassService()
    Private _nominatimService As New NominatimService()
    Private _enrichmentService As New ContactEnrichmentService()
    Private _currentMap As MapData = Nothing
    Private _zones As New List(Of ZoneData)()
    Private _categories As New List(Of CategoryData)()
    ''' <summary>
    ''' Both indexes start at -1, which lies outside any valid list index, so no zone counts as
    ''' active or being drawn until other code sets them.
    ''' </summary>
    Private _activeZoneIndex As Integer = -1, _drawingZoneIndex As Integer = -1

    ''' <summary>
    ''' The full result set, kept apart from the filtered copy below; the category All/None links
    ''' change checkboxes and then call ApplyFilter.
    ''' </summary>
    Private _allResults As New List(Of PlaceResult)()
    Private _filteredResults As New List(Of PlaceResult)()

    Private _isWebViewReady As Boolean = False
    ''' <summary>
    ''' This stays Nothing until a search assigns it; the Cancel button uses ?. on it, so clicking
    ''' with no search running does nothing.
    ''' </summary>
    Private _searchCts As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Set True while the All/None links tick or untick every category checkbox, then set back to
    ''' False before a single ApplyFilter call is made.
    ''' </summary>
    Private _suppressEvents As Boolean = False

    ''' <summary>
    ''' Category checkboxes, keyed by an integer; the All/None handlers walk its Values.
    ''' </summary>
    Private _catCheckboxes As New Dictionary(Of Integer, CheckBox)()

    ''' <summary>
    ''' Icons above U+FFFF need a surrogate pair in a .NET UTF-16 string, so they are built with
    ''' Char.ConvertFromUtf32; the ones written as literals (check, cross, pencil, gear) fit in one
    ''' character.
    ''' </summary>
    Private Shared ReadOnly ICO_PIN As String = Char.ConvertFromUtf32(128205)
    Private Shared ReadOnly ICO_SAVE As String = Char.ConvertFromUtf32(128190)
    Private Shared ReadOnly ICO_SEARCH As String = Char.ConvertFromUtf32(128269)
    Private Shared ReadOnly ICO_CHECK As String = "✅"
    Private Shared ReadOnly ICO_CROSS As String = "❌"
    Private Shared ReadOnly ICO_EYE As String = Char.ConvertFromUtf32(128065)
    Private Shared ReadOnly ICO_NO As String = Char.ConvertFromUtf32(128683)
    Private Shared ReadOnly ICO_TRASH As String = Char.ConvertFromUtf32(128465)
    Private Shared ReadOnly ICO_MAP As String = Char.ConvertFromUtf32(128506)
    Private Shared ReadOnly ICO_CHART As String = Char.ConvertFromUtf32(128202)
    Private Shared ReadOnly ICO_FOLDER As String = Char.ConvertFromUtf32(128193)
    Private Shared ReadOnly ICO_TARGET As String = Char.ConvertFromUtf32(127919)
    Private Shared ReadOnly ICO_PENCIL As String = "✏"
    Private Shared ReadOnly ICO_DOWN As String = Char.ConvertFromUtf32(128229)
    Private Shared ReadOnly ICO_CLIP As String = Char.ConvertFromUtf32(128203)
    Private Shared ReadOnly ICO_GEAR As String = "⚙"
    Private Shared ReadOnly ICO_GLOBE As String = Char.ConvertFromUtf32(127760)
    Private Shared ReadOnly ICO_KEY As String = Char.ConvertFromUtf32(128273)


    ' Colours
    Private ReadOnly ColBg As Color = Color.FromArgb(11, 15, 25)
    ''' <summary>
    ''' The dark theme palette; ColBg is also reused with alpha 180 as the see-through loading
    ''' overlay.
    ''' </summary>
    Private ReadOnly ColBg2 As Color = Color.FromArgb(19, 24, 37)
    Private ReadOnly ColCard As Color = Color.FromArgb(28, 34, 53)
    Private ReadOnly ColCardHi As Color = Color.FromArgb(37, 44, 66)
    Private ReadOnly ColBorder As Color = Color.FromArgb(40, 48, 72)
    Private ReadOnly ColAccent As Color = Color.FromArgb(99, 102, 241)
    Private ReadOnly ColText As Color = Color.FromArgb(241, 245, 249)
    Private ReadOnly ColMuted As Color = Color.FromArgb(148, 163, 184)
    Private ReadOnly ColDim As Color = Color.FromArgb(100, 116, 139)
    Private ReadOnly ColGreen As Color = Color.FromArgb(16, 185, 129)
    Private ReadOnly ColRed As Color = Color.FromArgb(239, 68, 68)

    ' Controls
    Private WithEvents webView As WebView2
    ''' <summary>
    ''' Several controls are declared on one line; all are created in SetupUI or SetupSidebar, not
    ''' in InitializeComponent.
    ''' </summary>
    Private pnlTopBar, pnlSidebar, pnlMap, pnlDrawer As Panel
    Private cboMaps As ComboBox
    Private lblStatus As Label
    Private btnSave, btnSaveAs, btnExport, btnSearchAll, btnLang, btnLicense As Button
    Private btnCsv, btnStats, btnDupes As Button
    Private pnlCatCheckboxes As FlowLayoutPanel
    Private pnlCatsSection, pnlZoneList As Panel
    Private pnlSavedMaps As FlowLayoutPanel
    Private dgvResults As DataGridView
    Private lblResultCount As Label
    Private txtFilter As TextBox
    Private pnlDrawerTabs As Panel
    ''' <summary>
    ''' Starts at -1, outside any tab index.
    ''' </summary>
    Private _activeDrawerTab As Integer = -1
    Private pnlLoading As Panel, lblLoadingText As Label, btnCancelSearch As Button
    Private lblNoCats As Label, btnCatAll As LinkLabel, btnCatNone As LinkLabel
    Private _filterTimer As System.Windows.Forms.Timer

    ' Constructor


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.

        _db = New SQLiteService()
        ' Defaults to "en" when no language setting is stored; this must run before SetupUI,
        ' because every button and label takes its text from Loc at creation time.
        Loc.Language = _db.GetSetting("language", "en")

        ' Licensing system
        LicenseService.Init(_db)

        ' UI first, then data: LoadCategories and LoadSavedMaps run after SetupSidebar has created
        ' the panels they can fill.
        SetupUI()
        LoadCategories()
        LoadSavedMaps()

        ' Check license, show activation window if not valid
        Dim lic = LicenseService.Current
        ' The dialog is modal, so the constructor waits here until it closes; the window is not
        ' shown yet, and Me is only passed as owner.
        If Not lic.IsValid Then
            Dim licDlg As New LicenseForm()
            licDlg.ShowDialog(Me)
        End If

        ' Update title with license tier
        lic = LicenseService.Current
        ' Current is read again after the dialog, so the title shows any tier change made during
        ' activation.
        Me.Text = "Zone Scraper Pro — " & lic.DisplayTier

        ' Only the exact value "fr" gives the French text; any other language value falls back to
        ' English.
        If lic.IsTrialActive Then
            UpdateStatus(If(Loc.Language = "fr",
                String.Format("Essai: {0} jours restants", lic.TrialDaysLeft),
                String.Format("Trial: {0} days left", lic.TrialDaysLeft)))
        End If

        ' Warm-up starts on the thread pool and is not awaited, so the constructor returns without
        ' waiting for it.
        Task.Run(AddressOf _enrichmentService.WarmUpAsync)

        ' Not awaited, so the window opens at once; the answer comes back on this thread, where its
        ' message box shows.
        Dim unused = UpdateService.CheckForUpdates()
    End Sub

    Private Sub InitializeComponent()

        Me.SuspendLayout()
        ' 
        ' FormMain
        ' 
        Me.Text = "Zone Scraper Pro"
        Dim workArea = Screen.PrimaryScreen.WorkingArea
        Me.Size = New Size(Math.Min(1700, workArea.Width - 50), Math.Min(1000, workArea.Height - 50))
        Me.MinimumSize = New Size(1100, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = ColBg
        Me.ForeColor = ColText
        Me.Font = New Font("Segoe UI", 9.0F)
        Me.KeyPreview = True
        AddHandler Me.KeyDown, AddressOf FormMain_KeyDown
        Me.DoubleBuffered = True
        Try
            Dim icoPath = IO.Path.Combine(
                AppDomain.CurrentDomain.BaseDirectory,
                "Resources", "app.ico")
            If IO.File.Exists(icoPath) Then Me.Icon = New Icon(icoPath)
        Catch : End Try
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Builds every control outside the sidebar's contents and wires their handlers; it runs once
    ''' from the constructor and ends by starting WebView2 setup.
    ''' </summary>
    Private Sub SetupUI()
        pnlTopBar = New Panel With {.Dock = DockStyle.Top, .Height = 48, .BackColor = ColBg2}
        AddBorderPaint(pnlTopBar, "bottom")

        Dim lblTitle As New Label With {.Text = "Zone Scraper Pro", .Location = New Point(14, 14), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = ColText, .BackColor = Color.Transparent}
        pnlTopBar.Controls.Add(lblTitle)

        cboMaps = New ComboBox With {.Location = New Point(190, 11), .Size = New Size(240, 26), .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = ColCard, .ForeColor = ColText, .Font = New Font("Segoe UI", 9.0F), .FlatStyle = FlatStyle.Flat}
        AddHandler cboMaps.SelectedIndexChanged, AddressOf CboMaps_SelectedIndexChanged
        pnlTopBar.Controls.Add(cboMaps)

        ' Top bar buttons get no Location here; PositionTopBarButtons places them once all are
        ' added and again on Resize.
        btnSearchAll = CreateTopButton(ICO_SEARCH & " " & Loc.T("search_all_zones"), ColAccent, Color.White, True)
        AddHandler btnSearchAll.Click, AddressOf BtnSearchAll_Click
        pnlTopBar.Controls.Add(btnSearchAll)

        btnExport = CreateTopButton(ICO_DOWN & " " & Loc.T("excel"), ColCard, ColText, False)
        AddHandler btnExport.Click, AddressOf BtnExport_Click
        pnlTopBar.Controls.Add(btnExport)

        btnCsv = CreateTopButton("CSV", ColCard, ColText, False)
        AddHandler btnCsv.Click, AddressOf BtnCsvExport_Click
        pnlTopBar.Controls.Add(btnCsv)

        btnStats = CreateTopButton(ICO_CHART, ColCard, ColText, False)
        AddHandler btnStats.Click, AddressOf BtnStats_Click
        pnlTopBar.Controls.Add(btnStats)

        btnDupes = CreateTopButton("2x", ColCard, ColText, False)
        AddHandler btnDupes.Click, AddressOf BtnDuplicates_Click
        pnlTopBar.Controls.Add(btnDupes)

        ' A single ToolTip carries the full names of the three buttons whose captions are only
        ' "CSV", an icon or "2x".
        Dim tt = New ToolTip()
        tt.SetToolTip(btnCsv, Loc.T("csv_export"))
        tt.SetToolTip(btnStats, Loc.T("stats_title"))
        tt.SetToolTip(btnDupes, Loc.T("duplicates_title"))

        btnSaveAs = CreateTopButton(ICO_SAVE & " " & Loc.T("save_as"), ColCard, ColText, False)
        AddHandler btnSaveAs.Click, AddressOf BtnSaveAs_Click
        pnlTopBar.Controls.Add(btnSaveAs)

        btnSave = CreateTopButton(ICO_SAVE & " " & Loc.T("save"), ColCard, ColText, False)
        AddHandler btnSave.Click, AddressOf BtnSave_Click
        pnlTopBar.Controls.Add(btnSave)

        ' The caption shows the language to switch to: "FR" when the current one is "en",
        ' otherwise "EN".
        btnLang = CreateTopButton(ICO_GLOBE & " " & If(Loc.Language = "en", "FR", "EN"), ColCard, ColText, False)
        AddHandler btnLang.Click, AddressOf BtnLang_Click
        pnlTopBar.Controls.Add(btnLang)

        btnLicense = CreateTopButton(ICO_KEY & " " & If(Loc.Language = "fr", "Licence", "License"), ColCard, ColText, False)
        ' After the dialog closes, the title is rebuilt from LicenseService.Current, as in the
        ' constructor.
        AddHandler btnLicense.Click, Sub(s, ev)
                                         Dim licDlg As New LicenseForm()
                                         licDlg.ShowDialog(Me)
                                         Me.Text = "Zone Scraper Pro — " & LicenseService.Current.DisplayTier
                                     End Sub
        pnlTopBar.Controls.Add(btnLicense)

        ' At x=440 the status label starts just right of the map combo, which spans x=190 to 430.
        lblStatus = New Label With {.Text = "", .AutoSize = True, .Location = New Point(440, 16), .Font = New Font("Consolas", 8.5F), .ForeColor = ColMuted, .BackColor = Color.Transparent}
        pnlTopBar.Controls.Add(lblStatus)

        pnlSidebar = New Panel With {.Dock = DockStyle.Left, .Width = 350, .BackColor = ColBg2}
        AddBorderPaint(pnlSidebar, "right")
        SetupSidebar()

        Dim pnlMapArea = New Panel With {.Dock = DockStyle.Fill, .BackColor = ColBg}

        ' The drawer is fixed at 360 px high and docked to the bottom of the map area under the
        ' map.
        pnlDrawer = New Panel With {.Dock = DockStyle.Bottom, .Height = 360, .BackColor = ColBg2}
        AddBorderPaint(pnlDrawer, "top")
        SetupDrawer()
        pnlMapArea.Controls.Add(pnlDrawer)

        pnlMap = New Panel With {.Dock = DockStyle.Fill, .BackColor = ColBg}
        webView = New WebView2() With {.Dock = DockStyle.Fill, .DefaultBackgroundColor = ColBg}
        pnlMap.Controls.Add(webView)

        ' Alpha 180 over ColBg dims the map beneath while keeping the theme colour; the overlay
        ' stays hidden until a search shows it.
        pnlLoading = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(180, ColBg.R, ColBg.G, ColBg.B), .Visible = False}
        lblLoadingText = New Label With {.Text = Loc.T("searching"), .AutoSize = False, .Size = New Size(400, 80), .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .ForeColor = ColAccent, .BackColor = Color.Transparent}
        pnlLoading.Controls.Add(lblLoadingText)
        btnCancelSearch = New Button With {
            .Text = ICO_CROSS & " " & Loc.T("cancel"),
            .Size = New Size(140, 36), .FlatStyle = FlatStyle.Flat,
            .BackColor = ColRed, .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand, .Visible = False
        }
        btnCancelSearch.FlatAppearance.BorderSize = 0
        ' Disabling the button and changing its text keeps a second click from calling Cancel
        ' again on the same source.
        AddHandler btnCancelSearch.Click, Sub(s, e)
                                              _searchCts?.Cancel()
                                              btnCancelSearch.Enabled = False
                                              btnCancelSearch.Text = Loc.T("cancelled") & "..."
                                          End Sub
        pnlLoading.Controls.Add(btnCancelSearch)
        AddHandler pnlLoading.Resize, Sub(s, e)
                                          ' Centres the 400x80 label and puts the 140-wide button
                                          ' 60 px lower: for a 1000x600 panel the label goes to
                                          ' (300,260) and the button to (430,320).
                                          lblLoadingText.Location = New Point((pnlLoading.Width - 400) \ 2, (pnlLoading.Height - 80) \ 2)
                                          btnCancelSearch.Location = New Point((pnlLoading.Width - 140) \ 2, (pnlLoading.Height - 80) \ 2 + 60)
                                      End Sub
        pnlMap.Controls.Add(pnlLoading)
        ' The overlay and webView both dock Fill in pnlMap; BringToFront puts the overlay above
        ' the browser so it covers it when Visible.
        pnlLoading.BringToFront()

        pnlMapArea.Controls.Add(pnlMap)
        ' Docking is laid out from the last added control back to the first, so the top bar takes
        ' the full width, the sidebar takes the left edge below it, and the map area fills the
        ' rest.
        Me.Controls.Add(pnlMapArea)
        Me.Controls.Add(pnlSidebar)
        Me.Controls.Add(pnlTopBar)

        Dim btnToggleSidebar As New Button With {.Size = New Size(20, 60), .FlatStyle = FlatStyle.Flat, .BackColor = ColCard, .ForeColor = ColMuted, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .Text = "◀", .Anchor = AnchorStyles.Left Or AnchorStyles.Top}
        btnToggleSidebar.FlatAppearance.BorderSize = 0
        ' Both locals are captured by the click lambda and keep the toggle state between clicks;
        ' the full width is taken once here, as 350.
        Dim sidebarExpanded As Boolean = True
        Dim sidebarFullWidth As Integer = pnlSidebar.Width
        AddHandler btnToggleSidebar.Click, Sub(s, ev)
                                               sidebarExpanded = Not sidebarExpanded
                                               ' Collapsing sets the width to 0 instead of hiding
                                               ' the panel, so expanding again restores the
                                               ' captured width.
                                               pnlSidebar.Width = If(sidebarExpanded, sidebarFullWidth, 0)
                                               btnToggleSidebar.Text = If(sidebarExpanded, "◀", "▶")
                                           End Sub
        ' Placed inside pnlMap at its left edge and anchored Left|Top, so it stays beside the
        ' sidebar as the window resizes.
        btnToggleSidebar.Location = New Point(0, 80)
        pnlMap.Controls.Add(btnToggleSidebar)
        btnToggleSidebar.BringToFront()

        AddHandler Me.Resize, AddressOf FormMain_Resize
        ' Placed once now for the starting size; FormMain_Resize, hooked just above, handles later
        ' size changes.
        PositionTopBarButtons()

        ' Called last, once webView exists and sits inside pnlMap.
        InitWebViewAsync()
    End Sub

    ''' <summary>
    ''' The Top-docked panels are added bottom to top: since the last added docks first, the zones
    ''' header ends up highest, then categories, the saved maps header and list, with the zone list
    ''' filling the rest.
    ''' </summary>
    Private Sub SetupSidebar()
        pnlZoneList = New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = ColBg2}
        pnlSidebar.Controls.Add(pnlZoneList)

        ' The list runs top to bottom without wrapping, so a long list scrolls inside its fixed
        ' 130 px height.
        pnlSavedMaps = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 130, .AutoScroll = True, .BackColor = ColBg2, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(6, 4, 6, 4)}
        pnlSidebar.Controls.Add(pnlSavedMaps)

        Dim pnlSavedH = New Panel With {.Dock = DockStyle.Top, .Height = 24, .BackColor = ColBg2}
        AddBorderPaint(pnlSavedH, "top")
        pnlSavedH.Controls.Add(New Label With {.Text = ICO_FOLDER & " " & Loc.T("saved_maps_header"), .Location = New Point(10, 4), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = ColMuted, .BackColor = Color.Transparent})
        pnlSidebar.Controls.Add(pnlSavedH)

        pnlCatsSection = New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = ColBg2, .Padding = New Padding(10, 6, 10, 2)}
        AddBorderPaint(pnlCatsSection, "bottom")

        Dim lblCats = New Label With {.Text = ICO_TARGET & " " & Loc.T("categories_header"), .Location = New Point(10, 6), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = ColMuted, .BackColor = Color.Transparent}
        pnlCatsSection.Controls.Add(lblCats)

        Dim btnManage = New LinkLabel With {.Text = ICO_GEAR & " " & Loc.T("manage_categories"), .Location = New Point(220, 6), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .LinkColor = ColAccent, .BackColor = Color.Transparent}
        AddHandler btnManage.LinkClicked, Sub(s, ev) ShowCategoryManager()
        pnlCatsSection.Controls.Add(btnManage)

        ' The checkbox area is fixed at 330x20 inside a 50 px section and wraps left to right;
        ' anything beyond that space needs its scrollbar.
        pnlCatCheckboxes = New FlowLayoutPanel With {.Location = New Point(6, 24), .Size = New Size(330, 20), .BackColor = Color.Transparent, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .AutoScroll = True, .AutoSize = False}
        pnlCatsSection.Controls.Add(pnlCatCheckboxes)
        lblNoCats = New Label With {.Text = Loc.T("no_categories"), .Location = New Point(10, 28), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Italic), .ForeColor = ColDim, .BackColor = Color.Transparent, .Visible = False}
        pnlCatsSection.Controls.Add(lblNoCats)
        ' The All and None links, like lblNoCats, start hidden and get no Location here.
        btnCatAll = New LinkLabel With {.Text = ICO_CHECK & " " & Loc.T("all"), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .LinkColor = ColAccent, .BackColor = Color.Transparent, .Visible = False}
        ' Ticks every checkbox under _suppressEvents, then refilters once at the end rather than
        ' once per box.
        AddHandler btnCatAll.LinkClicked, Sub(s, ev)
                                              _suppressEvents = True
                                              For Each cb In _catCheckboxes.Values : cb.Checked = True : Next
                                              _suppressEvents = False
                                              ApplyFilter()
                                          End Sub
        pnlCatsSection.Controls.Add(btnCatAll)
        btnCatNone = New LinkLabel With {.Text = ICO_CROSS & " " & Loc.T("none"), .AutoSize = True, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .LinkColor = ColMuted, .BackColor = Color.Transparent, .Visible = False}
        ' Same pattern as the All link, unticking every checkbox before the single ApplyFilter
        ' call.
        AddHandler btnCatNone.LinkClicked, Sub(s, ev)
                                               _suppressEvents = True
                                               For Each cb In _catCheckboxes.Values : cb.Checked = False : Next
                                               _suppressEvents = False
                                               ApplyFilter()
                                           End Sub
        pnlCatsSection.Controls.Add(btnCatNone)
        pnlSidebar.Controls.Add(pnlCatsSection)

        Dim pnlZonesH = New Panel With {.Dock = DockStyle.Top, .Height = 36, .BackColor = ColBg2}
        AddBorderPaint(pnlZonesH, "bottom")
        pnlZonesH.Controls.Add(New Label With {.Text = ICO_MAP & " " & Loc.T("zones_header"), .Location = New Point(10, 9), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = ColMuted, .BackColor = Color.Transparent})
        ' At x=246 and 90 px wide, the button ends at x=336, inside the 350 px sidebar.
        Dim btnAdd As New Button With {.Text = Loc.T("add_zone"), .Size = New Size(90, 26), .Location = New Point(246, 4), .FlatStyle = FlatStyle.Flat, .BackColor = ColAccent, .ForeColor = Color.White, .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold), .Cursor = Cursors.Hand}
        btnAdd.FlatAppearance.BorderSize = 0
        AddHandler btnAdd.Click, AddressOf BtnAddZone_Click
        pnlZonesH.Controls.Add(btnAdd)
        pnlSidebar.Controls.Add(pnlZonesH)

    End Sub
End Class
