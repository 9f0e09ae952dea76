' Builds one ClosedXML workbook in memory from scraped places and saves it to the given path.
' ExportToExcel adds the sheets in a fixed order: a full listing, one listing per zone that has
' places, one per distinct category found in the results, then the summary grid. Every listing
' goes through WriteResultsSheet and every sheet name through SanitizeSheetName. Labels come from
' Loc lookups, and the Summary name is looked up once so the zone and category sheets can avoid
' it. The order of the Add calls is the tab order in the saved file.
Imports ClosedXML.Excel

''' <summary>
''' Exports scraped places to Excel with beautiful formatting.
''' Creates "All Results", one sheet per zone and per category, and a "Summary" sheet.
''' </summary>
Public Class ExcelExportService

    Public Shared Sub ExportToExcel(results As List(Of PlaceResult),
                                    zones As List(Of ZoneData),
                                    categories As List(Of CategoryData),
                                    mapName As String,
                                    filePath As String)

        ' The workbook lives only inside this Using block, and SaveAs is its last step, so an
        ' exception while building any sheet means no file is written.
        Using workbook As New XLWorkbook()

            ' --- Sheet 1: All Results ---
            WriteResultsSheet(workbook.Worksheets.Add(Loc.T("excel_all_results")), results, categories,
                              Loc.TF("excel_all_places", mapName))

            ' --- One sheet per zone ---
            Dim summaryName = Loc.T("excel_summary")
            ' Sheets follow the order of the zones list. A zone with no places gets no sheet here,
            ' but the Summary still gives it a row of zeros.
            For Each zone In zones
                Dim zonePlaces = results.Where(Function(r) r.ZoneId = zone.Id).ToList()
                If zonePlaces.Count > 0 Then
                    ' A second zone or category whose cleaned name matches an existing sheet or
                    ' the Summary, in any letter case (as Excel compares sheet names), including
                    ' one made equal by the 31-character cut, gets no sheet of its own. Its
                    ' places still appear in All Results and in the Summary counts.
                    Dim sheetName = SanitizeSheetName(zone.Name)
                    ' Handle duplicate sheet names
                    If Not workbook.Worksheets.Contains(sheetName) AndAlso Not sheetName.Equals(summaryName, StringComparison.OrdinalIgnoreCase) Then
                        WriteResultsSheet(workbook.Worksheets.Add(sheetName), zonePlaces, categories, zone.Name)
                    End If
                End If
            Next

            ' --- One sheet per category ---
            Dim uniqueCats = results.Select(Function(r) r.Category).Distinct().OrderBy(Function(c) c).ToList()
            ' Category keys come from the results and not from the categories list. A key missing
            ' from that list still gets a sheet, and a listed category with no places gets none.
            For Each cat In uniqueCats
                Dim catResults = results.Where(Function(r) r.Category = cat).ToList()
                If catResults.Count > 0 Then
                    ' The sheet title uses the first matching place's CategoryDisplay, so if
                    ' places with one key carry different display texts, the earliest in results
                    ' order wins.
                    Dim displayName = catResults.First().CategoryDisplay
                    Dim sheetName = SanitizeSheetName(displayName)
                    If Not workbook.Worksheets.Contains(sheetName) AndAlso Not sheetName.Equals(summaryName, StringComparison.OrdinalIgnoreCase) Then
                        WriteResultsSheet(workbook.Worksheets.Add(sheetName), catResults, categories, displayName)
                    End If
                End If
            Next

            ' --- Last Sheet: Summary ---
            WriteSummarySheet(workbook.Worksheets.Add(summaryName), results, zones, categories, mapName)

            ' The file is written only here, after every sheet, the Summary included, has been
            ' added.
            workbook.SaveAs(filePath)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces each of the seven characters Excel forbids with an underscore, then keeps at most
    ''' 31 characters, e.g. "Food/Drink: Paris" becomes "Food_Drink_ Paris". The name must not be
    ''' Nothing, since Replace is called on it.
    ''' </summary>
    Private Shared Function SanitizeSheetName(name As String) As String
        ' Excel sheet names cannot contain: \ / * ? : [ ]
        Dim invalid = {"\"c, "/"c, "*"c, "?"c, ":"c, "["c, "]"c}
        Dim result = name
        For Each c In invalid
            result = result.Replace(c, "_"c)
        Next
        ' Max 31 characters
        If result.Length > 31 Then result = result.Substring(0, 31)
        Return result
    End Function

    ''' <summary>
    ''' Lays out a fixed 14-column sheet: title in row 1, export stamp in row 2, row 3 blank,
    ''' headers in row 4, and places from row 5. The 14 used in the merges, the fill loop and the
    ''' filter must match the length of the headers array.
    ''' </summary>
    Private Shared Sub WriteResultsSheet(ws As IXLWorksheet,
                                         results As List(Of PlaceResult),
                                         categories As List(Of CategoryData),
                                         title As String)

        ' --- Title ---
        ws.Cell(1, 1).Value = title
        ws.Cell(1, 1).Style.Font.Bold = True
        ws.Cell(1, 1).Style.Font.FontSize = 16
        ws.Cell(1, 1).Style.Font.FontColor = XLColor.White
        ' The merge spans all 14 data columns, so the title band is as wide as the table below it.
        ws.Range(1, 1, 1, 14).Merge()
        ws.Range(1, 1, 1, 14).Style.Fill.BackgroundColor = XLColor.FromHtml("#594AE2")
        ws.Row(1).Height = 30
        ws.Cell(1, 1).Style.Alignment.Vertical = XLAlignmentVerticalValues.Center

        ' --- Export date ---
        ws.Cell(2, 1).Value = Loc.TF("excel_exported_on", DateTime.Now.ToString("yyyy-MM-dd HH:mm"), results.Count)
        ws.Cell(2, 1).Style.Font.FontColor = XLColor.Gray
        ws.Cell(2, 1).Style.Font.Italic = True
        ws.Range(2, 1, 2, 14).Merge()

        ' --- Column headers (Row 4) ---
        Dim headers = {Loc.T("excel_col_num"), Loc.T("excel_col_zone"), Loc.T("excel_col_category"), Loc.T("excel_col_name"), Loc.T("excel_col_address"), Loc.T("excel_col_city"), Loc.T("excel_col_postal"), Loc.T("excel_col_phone"), Loc.T("excel_col_email"), Loc.T("excel_col_website"), Loc.T("excel_col_hours"), Loc.T("excel_col_lat"), Loc.T("excel_col_lng"), Loc.T("excel_col_maps")}
        ' Header i goes to column i + 1, so the headers array order defines which column each
        ' place field must be written to below.
        For i = 0 To headers.Length - 1
            Dim cell = ws.Cell(4, i + 1)
            cell.Value = headers(i)
            cell.Style.Font.Bold = True
            cell.Style.Font.FontColor = XLColor.White
            cell.Style.Fill.BackgroundColor = XLColor.FromHtml("#2D3348")
            cell.Style.Border.BottomBorder = XLBorderStyleValues.Thin
            cell.Style.Border.BottomBorderColor = XLColor.FromHtml("#594AE2")
        Next

        ' --- Category colors dict ---
        Dim catColors As New Dictionary(Of String, String)
        ' Keyed by CategoryKey, while rows look up by r.Category. A repeated key keeps the colour
        ' of the last entry.
        For Each cat In categories
            catColors(cat.CategoryKey) = cat.Color
        Next

        ' --- Data rows ---
        For i = 0 To results.Count - 1
            Dim r = results(i)
            ' The first place (i = 0) lands in row 5 and the tenth in row 14. Even i gets the grey
            ' fill, so the first data row is grey.
            Dim row = i + 5 ' Start from row 5

            ' Alternating row colors
            Dim rowColor = If(i Mod 2 = 0,
                XLColor.FromHtml("#F8F9FA"),
                XLColor.White)

            ' Basic data
            ws.Cell(row, 1).Value = i + 1
            ' A blank or missing zone name shows as a dash, so the column never looks empty by
            ' mistake.
            ws.Cell(row, 2).Value = If(Not String.IsNullOrWhiteSpace(r.ZoneName), r.ZoneName, "—")
            ws.Cell(row, 3).Value = r.CategoryDisplay
            ws.Cell(row, 4).Value = r.DisplayName
            ws.Cell(row, 5).Value = r.Address
            ws.Cell(row, 6).Value = r.City
            ws.Cell(row, 7).Value = r.PostalCode
            ws.Cell(row, 8).Value = r.Phone
            ws.Cell(row, 9).Value = r.Email
            ws.Cell(row, 10).Value = r.Website
            ws.Cell(row, 11).Value = r.OpeningHours
            ws.Cell(row, 12).Value = r.Latitude
            ws.Cell(row, 13).Value = r.Longitude

            ' Google Maps search link
            Dim searchTerm = r.DisplayName
            ' Searches by name plus full address when there is one. EscapeDataString
            ' percent-encodes the whole term, turning spaces into %20, so it stays one path
            ' segment of the URL.
            If Not String.IsNullOrWhiteSpace(r.FullAddress) Then searchTerm &= " " & r.FullAddress
            Dim mapsUrl = $"https://www.google.com/maps/search/{Uri.EscapeDataString(searchTerm)}"
            ws.Cell(row, 14).Value = Loc.T("excel_view_on_maps")
            ' If the hyperlink fails, the cell keeps its plain label without the link or blue
            ' font, and the export carries on with the next step.
            Try
                ws.Cell(row, 14).SetHyperlink(New XLHyperlink(mapsUrl))
                ws.Cell(row, 14).Style.Font.FontColor = XLColor.Blue
            Catch : End Try

            ' Category color
            Dim catCell = ws.Cell(row, 3)
            ' Categories missing from the colour map keep the default font, and a colour string
            ' that XLColor.FromHtml rejects is skipped by the empty Catch.
            If catColors.ContainsKey(r.Category) Then
                Dim catColor = catColors(r.Category)
                Try
                    catCell.Style.Font.FontColor = XLColor.FromHtml(catColor)
                    catCell.Style.Font.Bold = True
                Catch : End Try
            End If

            ' Fill row with light background
            For col = 1 To 14
                ' Only the fill is set here, so the category font colour applied above survives.
                ws.Cell(row, col).Style.Fill.BackgroundColor = rowColor
            Next

            ' Value style for email/website
            If Not String.IsNullOrWhiteSpace(r.Email) Then
                Try
                    ' The raw email text becomes the mailto target, with no escaping.
                    ws.Cell(row, 9).SetHyperlink(New XLHyperlink($"mailto:{r.Email}"))
                    ws.Cell(row, 9).Style.Font.FontColor = XLColor.Blue
                Catch : End Try
            End If
            If Not String.IsNullOrWhiteSpace(r.Website) Then
                Try
                    ' The Uri constructor requires an absolute URI, so a website value without a
                    ' scheme throws, and the cell stays plain text.
                    Dim webUri As New Uri(r.Website)
                    ws.Cell(row, 10).SetHyperlink(New XLHyperlink(webUri))
                    ws.Cell(row, 10).Style.Font.FontColor = XLColor.Blue
                Catch : End Try
            End If
        Next

        ' --- Column width ---
        ws.Columns().AdjustToContents()
        ' These widths are set after AdjustToContents so they override the automatic sizing for
        ' the long text columns.
        ws.Column(2).Width = 25
        ws.Column(4).Width = 40
        ws.Column(5).Width = 35
        ws.Column(9).Width = 28
        ws.Column(10).Width = 30
        ws.Column(11).Width = 25

        ' Freeze headers
        ws.SheetView.FreezeRows(4)

        ' Auto-table filter
        If results.Count > 0 Then
            ' Covers the header row through the last data row, e.g. 3 places give rows 4 to 7.
            ' With no places there is no filter, only headers.
            ws.Range(4, 1, 4 + results.Count, 14).SetAutoFilter()
        End If
    End Sub

    ''' <summary>
    ''' Writes a zone-by-category grid: header in row 3, zone names in column 1, one column per
    ''' entry of categories in list order from column 2, and a total column at categories.Count + 2.
    ''' Places are matched by CategoryKey.
    ''' </summary>
    Private Shared Sub WriteSummarySheet(ws As IXLWorksheet,
                                         results As List(Of PlaceResult),
                                         zones As List(Of ZoneData),
                                         categories As List(Of CategoryData),
                                         mapName As String)

        ' --- Title ---
        ws.Cell(1, 1).Value = Loc.TF("excel_summary_title", mapName)
        ws.Cell(1, 1).Style.Font.Bold = True
        ws.Cell(1, 1).Style.Font.FontSize = 16
        ws.Cell(1, 1).Style.Font.FontColor = XLColor.White
        ' The title spans the whole grid width, e.g. 3 categories merge columns 1 to 5.
        ws.Range(1, 1, 1, categories.Count + 2).Merge()
        ws.Range(1, 1, 1, categories.Count + 2).Style.Fill.BackgroundColor = XLColor.FromHtml("#594AE2")
        ws.Row(1).Height = 30
        ws.Cell(1, 1).Style.Alignment.Vertical = XLAlignmentVerticalValues.Center

        ' --- Pivot table header: zones ---
        ws.Cell(3, 1).Value = Loc.T("excel_zone")
        For i = 0 To categories.Count - 1
            ws.Cell(3, i + 2).Value = categories(i).Name
        Next
        ws.Cell(3, categories.Count + 2).Value = Loc.T("excel_total")
        For col = 1 To categories.Count + 2
            ws.Cell(3, col).Style.Font.Bold = True
            ws.Cell(3, col).Style.Font.FontColor = XLColor.White
            ws.Cell(3, col).Style.Fill.BackgroundColor = XLColor.FromHtml("#2D3348")
        Next

        ' --- Data: zones × categories ---
        Dim row = 4
        ' Every zone gets a row, even one with no places.
        For Each zone In zones
            Dim zonePlaces = results.Where(Function(r) r.ZoneId = zone.Id).ToList()
            ws.Cell(row, 1).Value = zone.Name
            ws.Cell(row, 1).Style.Font.Bold = True

            For c = 0 To categories.Count - 1
                Dim count = zonePlaces.Where(Function(r) r.Category = categories(c).CategoryKey).Count()
                ws.Cell(row, c + 2).Value = count
            Next

            ' The zone total counts all of its places, including categories absent from the list,
            ' so it can exceed the sum of that row's cells.
            ws.Cell(row, categories.Count + 2).Value = zonePlaces.Count
            ws.Cell(row, categories.Count + 2).Style.Font.Bold = True
            row += 1
        Next

        ' --- Total row ---
        ws.Cell(row, 1).Value = Loc.T("excel_total")
        ws.Cell(row, 1).Style.Font.Bold = True
        For c = 0 To categories.Count - 1
            ' Column totals are counted from all results, not summed from the zone rows. Places
            ' whose ZoneId matches no zone are counted here but appear in no zone row.
            Dim count = results.Where(Function(r) r.Category = categories(c).CategoryKey).Count()
            ws.Cell(row, c + 2).Value = count
        Next
        ws.Cell(row, categories.Count + 2).Value = results.Count
        For col = 1 To categories.Count + 2
            ws.Cell(row, col).Style.Font.Bold = True
            ws.Cell(row, col).Style.Fill.BackgroundColor = XLColor.FromHtml("#F0F0F0")
        Next

        ' --- Export info ---
        row += 2
        ' The row += 2 above leaves one blank row between the total row and this export info.
        ws.Cell(row, 1).Value = Loc.T("excel_export_date")
        ws.Cell(row, 2).Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        ws.Cell(row, 1).Style.Font.Bold = True
        ws.Cell(row + 1, 1).Value = Loc.T("excel_source")
        ' The source label is fixed text and is not passed through Loc.
        ws.Cell(row + 1, 2).Value = "OpenStreetMap (Overpass API)"
        ws.Cell(row + 1, 1).Style.Font.Bold = True

        ws.Columns().AdjustToContents()
        ' Set after AdjustToContents so the zone-name column has a fixed width, whatever the
        ' title's length.
        ws.Column(1).Width = 30
    End Sub

End Class
