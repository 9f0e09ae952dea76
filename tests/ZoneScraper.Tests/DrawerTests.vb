Imports ClosedXML.Excel

''' <summary>
''' Tests FormMain's results drawer: filtering by category checkbox, zone tab and text, Excel and
''' CSV export of the filtered list, and removal of duplicates across zones.
''' </summary>
Public Class DrawerTests
    ''' <summary>
    ''' CategoryDisplay follows from the key: amenity_cafe gives Cafe and any other key gives
    ''' Bakery. City defaults to Lyon, so the duplicate test can vary it.
    ''' </summary>
    Private Shared Function Place(name As String, cat As String, zone As ZoneData, Optional city As String = "Lyon") As PlaceResult
        Return New PlaceResult With {.Name = name, .Category = cat, .CategoryDisplay = If(cat = "amenity_cafe", "Cafe", "Bakery"), .City = city, .ZoneId = zone.Id, .ZoneName = zone.Name}
    End Function

    ''' <summary>Two categories (cafe, bakery) in the database and bar; zones A and B; four places.</summary>
    Private Shared Sub Fill(form As FormMain)
        Dim db = GetField(Of SQLiteService)(form, "_db")
        db.AddCategory(New CategoryData With {.Name = "Cafe", .OsmTag = "amenity=cafe"})
        db.AddCategory(New CategoryData With {.Name = "Bakery", .OsmTag = "shop=bakery"})
        ' LoadCategories rebuilds the bar from the database, so _catCheckboxes ends up with the
        ' cafe box first and the bakery box last, the one the tests uncheck.
        CallPrivate(form, "LoadCategories")
        Dim a As New ZoneData With {.Id = 1, .Name = "A"}, b As New ZoneData With {.Id = 2, .Name = "B"}
        ' Zones are written straight into the form's fields, and Ids 1 and 2 tie them to the
        ' places' ZoneId without going through the database.
        SetField(form, "_zones", New List(Of ZoneData) From {a, b})
        SetField(form, "_allResults", New List(Of PlaceResult) From {
            Place("Cafe Roma", "amenity_cafe", a), Place("Cafe Roma Nord", "amenity_cafe", b),
            Place("Roma Bakery", "shop_bakery", a), Place("Le Bistro", "amenity_cafe", a)})
        ' The tabs are rebuilt only after both _zones and _allResults are set, since their
        ' captions count places per zone.
        CallPrivate(form, "RefreshDrawerTabs")
    End Sub

    Private Shared Function Names(form As FormMain) As String
        Return String.Join(",", GetField(Of List(Of PlaceResult))(form, "_filteredResults").Select(Function(p) p.Name))
    End Function

    <Fact>
    Public Sub FilterNarrowsByCategoryZoneTabAndText()
        Dim form = StartForm()
        Try
            Fill(form)
            ' Shown because LicenseTests notes that PerformClick does nothing on a form never
            ' shown, and the tab click below relies on it.
            form.Show()
            CallPrivate(form, "ApplyFilter")
            Assert.Equal("Cafe Roma,Cafe Roma Nord,Roma Bakery,Le Bistro", Names(form))
            ' No ApplyFilter call follows, so the checkbox change alone has to refilter the list.
            GetField(Of Dictionary(Of Integer, CheckBox))(form, "_catCheckboxes").Values.Last().Checked = False
            Assert.Equal("Cafe Roma,Cafe Roma Nord,Le Bistro", Names(form))
            Dim tabs = GetField(Of Panel)(form, "pnlDrawerTabs").Controls.OfType(Of Button)().ToList()
            ' The tab counts follow the category filter: three cafes remain, two in A and one in
            ' B.
            Assert.Equal({"All (4)", "A (3)", "B (1)"}, tabs.Select(Function(t) t.Text))
            ' Tab A keeps only zone 1's places.
            tabs(1).PerformClick()
            Assert.Equal("Cafe Roma,Le Bistro", Names(form))
            ' The text match ignores case: ROMA finds Cafe Roma, while Roma Bakery is already
            ' hidden and Cafe Roma Nord is in zone B.
            GetField(Of TextBox)(form, "txtFilter").Text = "ROMA"
            CallPrivate(form, "ApplyFilter")
            Assert.Equal("Cafe Roma", Names(form))
            ' The grid and the count label are checked too, so the filtered list has to reach the
            ' view, not only the field.
            Assert.Equal(1, GetField(Of DataGridView)(form, "dgvResults").Rows.Count)
            Assert.Equal("1 places", GetField(Of Label)(form, "lblResultCount").Text)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ExcelExportOfTheFilteredListWritesEverySheetWithItsRows()
        Dim form = StartForm()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "drawer_export.xlsx")
        Try
            Fill(form)
            ' Only cafes stay in _filteredResults, so the export below holds three places and no
            ' bakery rows.
            GetField(Of Dictionary(Of Integer, CheckBox))(form, "_catCheckboxes").Values.Last().Checked = False
            ExcelExportService.ExportToExcel(GetField(Of List(Of PlaceResult))(form, "_filteredResults"), GetField(Of List(Of ZoneData))(form, "_zones"),
                                             GetField(Of List(Of CategoryData))(form, "_categories"), "M", file)
            Using wb As New XLWorkbook(file)
                ' The sheets come in this order: all results, one per zone, one per category that
                ' has places (Bakery has none after the filter), then Summary.
                Assert.Equal({"All Results", "A", "B", "Cafe", "Summary"}, wb.Worksheets.Select(Function(w) w.Name))
                ' Places start on row 5, under the title, date and headers.
                Dim rows = Function(sheet As String) wb.Worksheet(sheet).LastRowUsed().RowNumber() - 4
                ' Worked counts: 3 cafes in all, 2 in A (Cafe Roma and Le Bistro), 1 in B, and 3
                ' on the Cafe sheet.
                Assert.Equal({3, 2, 1, 3}, {rows("All Results"), rows("A"), rows("B"), rows("Cafe")})
                ' Row 6 holds the second place on sheet A, Le Bistro after Cafe Roma.
                Assert.Equal("Le Bistro", wb.Worksheet("A").Cell(6, 4).GetString())
                ' Summary: zone A row, zone B row, then the totals (cafe, bakery, all).
                Dim s = wb.Worksheet("Summary")
                ' The columns are zone, cafe count, bakery count and total. Bakery keeps its
                ' column with 0, because the category list passed in still holds it.
                Assert.Equal({"A", "2", "0", "2"}, s.Row(4).Cells(1, 4).Select(Function(c) c.GetString()))
                Assert.Equal({"B", "1", "0", "1"}, s.Row(5).Cells(1, 4).Select(Function(c) c.GetString()))
                Assert.Equal({"TOTAL", "3", "0", "3"}, s.Row(6).Cells(1, 4).Select(Function(c) c.GetString()))
            End Using

            ' Sheet names match in any letter case, and the Summary's name is kept for the Summary.
            Dim zones = GetField(Of List(Of ZoneData))(form, "_zones")
            ' Zone A now clashes with the Cafe category sheet and zone B with the Summary sheet.
            zones(0).Name = "cafe"
            zones(1).Name = "Summary"
            ExcelExportService.ExportToExcel(GetField(Of List(Of PlaceResult))(form, "_filteredResults"), zones,
                                             GetField(Of List(Of CategoryData))(form, "_categories"), "M", file)
            Using wb As New XLWorkbook(file)
                ' Only one sheet per name is made: the zone sheet cafe takes the place of the Cafe
                ' category sheet, and zone B gets no sheet so that Summary goes to the summary.
                Assert.Equal({"All Results", "cafe", "Summary"}, wb.Worksheets.Select(Function(w) w.Name))
            End Using
        Finally
            Finish(form)
            ' Deleted in Finally, so a failed assertion does not leave the file behind.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub CsvEscapeQuotesOnlyFieldsWithCommasQuotesOrLineBreaks()
        Dim form = StartForm()
        Try
            ' Inner quotes are doubled and the whole field is wrapped in quotes because it holds
            ' both quotes and a comma.
            Assert.Equal("""say """"hi"""", then go""", CallPrivate(form, "CsvEscape", "say ""hi"", then go"))
            Assert.Equal("""a" & vbLf & "b""", CallPrivate(form, "CsvEscape", "a" & vbLf & "b"))
            Assert.Equal("plain", CallPrivate(form, "CsvEscape", "plain"))
            ' Nothing is wrapped in an object array so it reaches CsvEscape as one null argument
            ' rather than as a null argument list, and it gives the empty string.
            Assert.Equal("", CallPrivate(form, "CsvEscape", New Object() {Nothing}))
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub DuplicatesAcrossZonesAreRemovedFromZonesAndDatabase()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            Dim map = db.CreateMap("M")
            Dim a As New ZoneData With {.MapId = map.Id, .Name = "A"}, b As New ZoneData With {.MapId = map.Id, .Name = "B", .SortOrder = 1}
            db.SaveZone(a) : db.SaveZone(b)
            ' Zone A holds Cafe Roma twice, in Lyon and in Paris. Zone B holds the same name and
            ' city written with other casing and spacing, so only that copy matches across zones.
            db.SaveResultsForZone(a.Id, New List(Of PlaceResult) From {Place("Cafe Roma", "amenity_cafe", a), Place("Cafe Roma", "amenity_cafe", a, "Paris")})
            db.SaveResultsForZone(b.Id, New List(Of PlaceResult) From {Place(" cafe ROMA", "amenity_cafe", b, "LYON ")})
            Dim zones = db.GetZones(map.Id)
            SetField(form, "_zones", zones)
            SetField(form, "_allResults", zones.SelectMany(Function(z) z.Results).ToList())

            ' The confirmation is answered Yes, and the single dialog seen is the duplicate
            ' report.
            Dim seen = DismissDialogs(Sub() CallPrivate(form, "BtnDuplicates_Click", Nothing, EventArgs.Empty), "Yes")

            Assert.StartsWith("Duplicate Detection |", Assert.Single(seen))
            ' Two places remain, both in A: B's copy is gone from memory, from the zone object and
            ' from the database.
            Assert.Equal(2, GetField(Of List(Of PlaceResult))(form, "_allResults").Count)
            Assert.Empty(zones(1).Results)
            Assert.Equal({2, 0}, db.GetZones(map.Id).Select(Function(z) z.Results.Count))
        Finally
            Finish(form)
        End Try
    End Sub

End Class
