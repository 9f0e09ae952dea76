Partial Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' The category manager: the categories in use (with remove), the preset packs and a custom
    ''' category form. Every change goes to the database at once; the categories bar reloads when
    ''' the dialog closes.
    ''' </summary>
    Private Sub ShowCategoryManager()
        ' LoadCategories below reads the checks from the database, so the bar's current checks are
        ' stored first.
        SaveCategoryStates()
        ' cats is the one list the whole dialog works on. The pack buttons, the add button and the
        ' remove buttons change it in step with the database, and tagInUse and nextOrder read it,
        ' so a check always sees what this dialog has already stored.
        Dim cats = _db.GetCategories()

        ' The Using disposes the popup and every control on it once ShowDialog returns. The
        ' closures below capture cats, pnlActive and the input boxes, and they are only called
        ' while the dialog is open.
        Using popup As New Form()
            popup.Text = Loc.T("cat_manager_title")
            popup.Size = New Size(600, 640)
            popup.StartPosition = FormStartPosition.CenterParent
            popup.BackColor = ColBg
            popup.ForeColor = ColText
            popup.Font = New Font("Segoe UI", 9)
            popup.FormBorderStyle = FormBorderStyle.FixedDialog
            popup.MaximizeBox = False
            popup.MinimizeBox = False

            ' Headers and field labels sit at x 16, and hints sit at x 120 under the input column.
            ' addLabel drops its text 3 px so it lines up with the 24 px box beside it.
            Dim addHeader = Sub(txt As String, y As Integer)
                                popup.Controls.Add(New Label With {.Text = txt, .Location = New Point(16, y), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = ColMuted})
                            End Sub
            Dim addLabel = Sub(txt As String, y As Integer)
                               popup.Controls.Add(New Label With {.Text = txt, .Location = New Point(16, y + 3), .AutoSize = True, .ForeColor = ColText})
                           End Sub
            Dim addHint = Sub(txt As String, y As Integer)
                              popup.Controls.Add(New Label With {.Text = txt, .Location = New Point(120, y), .AutoSize = True, .Font = New Font("Segoe UI", 7.5F, FontStyle.Italic), .ForeColor = ColDim})
                          End Sub
            ' Tags are trimmed and compared without regard to case, so "shop=Bakery " counts as a
            ' duplicate of "shop=bakery".
            Dim tagInUse = Function(tag As String) cats.Any(Function(c) String.Equals(c.OsmTag.Trim(), tag.Trim(), StringComparison.OrdinalIgnoreCase))
            ' New categories go after the highest SortOrder, not after the count. With orders 0, 1
            ' and 5 the next is 6, and an empty list starts at 0. The value is computed on each
            ' call, so several adds in a row get 6, 7 and 8.
            Dim nextOrder = Function() If(cats.Count = 0, 0, cats.Max(Function(c) c.SortOrder) + 1)

            ' ── Active categories ──
            addHeader(Loc.T("cat_active_categories"), 12)
            ' A top-down flow without wrapping puts one category row per line, and AutoScroll adds
            ' a scroll bar once the rows pass 180 px.
            Dim pnlActive As New FlowLayoutPanel With {.Location = New Point(16, 34), .Size = New Size(552, 180), .BackColor = ColBg2, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
            popup.Controls.Add(pnlActive)
            FillActiveCategories(pnlActive, cats)

            ' ── Preset packs ──
            addHeader(Loc.T("cat_preset_packs"), 226)
            Dim pnlPacks As New FlowLayoutPanel With {.Location = New Point(16, 248), .Size = New Size(552, 70), .BackColor = ColBg, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
            For Each pack In CategoryPresets.AllPacks
                Dim pk = pack
                ' With UseMnemonic off, an ampersand in a translated pack name is shown as a
                ' character rather than turned into an access key.
                Dim btnPack As New Button With {.Text = Loc.T(pk.NameKey), .UseMnemonic = False, .AutoSize = True, .Height = 28, .FlatStyle = FlatStyle.Flat, .BackColor = ColCard, .ForeColor = ColText, .Cursor = Cursors.Hand}
                btnPack.FlatAppearance.BorderColor = ColBorder
                AddHandler btnPack.Click, Sub()
                                              ' The presets are shared: each one missing here is
                                              ' copied into a new object before it is stored.
                                              Dim added = 0
                                              For Each pc In pk.Categories
                                                  ' A preset whose tag is already in use is skipped
                                                  ' and not counted. A pack with every tag in use
                                                  ' therefore shows the no-new message.
                                                  If tagInUse(pc.OsmTag) Then Continue For
                                                  ' nextOrder runs after each earlier cats.Add, so the
                                                  ' new categories of one pack get consecutive orders.
                                                  Dim nc As New CategoryData With {.Name = pc.Name, .OsmTag = pc.OsmTag, .Color = pc.Color, .Icon = pc.Icon, .SortOrder = nextOrder(), .IsEnabled = True}
                                                  _db.AddCategory(nc)
                                                  ' Adding to cats at once makes tagInUse see the new
                                                  ' tag, so a tag listed twice in a pack is stored
                                                  ' only once.
                                                  cats.Add(nc)
                                                  added += 1
                                              Next
                                              ' The list is rebuilt once after the whole pack, not
                                              ' once per category.
                                              FillActiveCategories(pnlActive, cats)
                                              MessageBox.Show(If(added > 0, Loc.TF("cat_pack_added", Loc.T(pk.NameKey), added), Loc.T("cat_no_new_in_pack")), Loc.T("cat_manager_title"))
                                          End Sub
                pnlPacks.Controls.Add(btnPack)
            Next
            popup.Controls.Add(pnlPacks)

            ' ── Custom category ──
            addHeader(Loc.T("cat_custom_category"), 330)
            addLabel(Loc.T("cat_name"), 356)
            Dim txtName As New TextBox With {.Location = New Point(120, 356), .Size = New Size(300, 24), .BackColor = ColCard, .ForeColor = ColText, .BorderStyle = BorderStyle.FixedSingle}
            popup.Controls.Add(txtName)
            addHint(Loc.T("cat_name_hint"), 382)

            addLabel(Loc.T("cat_osm_tag"), 404)
            Dim txtTag As New TextBox With {.Location = New Point(120, 404), .Size = New Size(300, 24), .BackColor = ColCard, .ForeColor = ColText, .BorderStyle = BorderStyle.FixedSingle}
            popup.Controls.Add(txtTag)
            addHint(Loc.T("cat_osm_hint"), 430)
            Dim lnkOsm As New LinkLabel With {.Text = Loc.T("cat_osm_link"), .Location = New Point(120, 448), .AutoSize = True, .LinkColor = ColAccent}
            ' UseShellExecute is needed so the shell opens the address in the default browser.
            AddHandler lnkOsm.LinkClicked, Sub() Process.Start(New ProcessStartInfo("https://wiki.openstreetmap.org/wiki/Map_features") With {.UseShellExecute = True})
            popup.Controls.Add(lnkOsm)

            addLabel(Loc.T("cat_color"), 474)
            Dim cboColor As New ComboBox With {.Location = New Point(120, 474), .Size = New Size(120, 24), .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = ColCard, .ForeColor = ColText}
            cboColor.Items.AddRange(CategoryColors.Palette)
            Dim swatch As New Panel With {.Location = New Point(248, 477), .Size = New Size(18, 18)}
            ' The swatch converts the chosen entry with ColorTranslator.FromHtml. The handler is
            ' attached before SelectedIndex is set below, so the swatch already shows the first
            ' suggested colour.
            AddHandler cboColor.SelectedIndexChanged, Sub() swatch.BackColor = ColorTranslator.FromHtml(CStr(cboColor.SelectedItem))
            ' Suggests the colour that GetColor gives for the next position, cats.Count. If that
            ' colour is not in Palette, IndexOf returns -1 and no colour is selected.
            cboColor.SelectedIndex = Array.IndexOf(CategoryColors.Palette, CategoryColors.GetColor(cats.Count))
            popup.Controls.Add(cboColor)
            popup.Controls.Add(swatch)

            addLabel(Loc.T("cat_icon"), 506)
            Dim cboIcon As New ComboBox With {.Location = New Point(120, 506), .Size = New Size(180, 24), .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = ColCard, .ForeColor = ColText}
            ' Parallel to AllIconNames: item i stands for AllIconNames(i).
            For Each n In CategoryIcons.AllIconNames
                cboIcon.Items.Add(CategoryIcons.GetEmoji(n) & " " & Loc.T("icon_" & n))
            Next
            ' Index 0 is selected from the start, so the add button can always look up an icon
            ' name by index.
            cboIcon.SelectedIndex = 0
            popup.Controls.Add(cboIcon)

            Dim btnAdd As New Button With {.Text = Loc.T("cat_add_btn"), .Location = New Point(120, 544), .Size = New Size(160, 32), .FlatStyle = FlatStyle.Flat, .BackColor = ColAccent, .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand}
            btnAdd.FlatAppearance.BorderSize = 0
            AddHandler btnAdd.Click, Sub()
                                         Dim name = txtName.Text.Trim()
                                         Dim tag = txtTag.Text.Trim()
                                         ' Both fields are trimmed before this check, so input of
                                         ' spaces only counts as empty.
                                         If name = "" OrElse tag = "" Then
                                             MessageBox.Show(Loc.T("cat_name_required"), Loc.T("cat_manager_title"))
                                             Return
                                         End If
                                         ' The same duplicate rule as the pack buttons applies,
                                         ' checked against the trimmed tag that will be stored.
                                         If tagInUse(tag) Then
                                             MessageBox.Show(Loc.T("cat_already_exists"), Loc.T("cat_manager_title"))
                                             Return
                                         End If
                                         Dim nc As New CategoryData With {.Name = name, .OsmTag = tag, .Color = CStr(cboColor.SelectedItem), .Icon = CategoryIcons.AllIconNames(cboIcon.SelectedIndex), .SortOrder = nextOrder(), .IsEnabled = True}
                                         _db.AddCategory(nc)
                                         cats.Add(nc)
                                         FillActiveCategories(pnlActive, cats)
                                         ' The text fields are cleared for the next entry. The
                                         ' colour goes back to the suggestion for the new count,
                                         ' while the icon keeps its selection.
                                         txtName.Clear()
                                         txtTag.Clear()
                                         cboColor.SelectedIndex = Array.IndexOf(CategoryColors.Palette, CategoryColors.GetColor(cats.Count))
                                     End Sub
            popup.Controls.Add(btnAdd)

            ' DialogResult Cancel closes the dialog without a click handler, and CancelButton also
            ' lets Escape close it.
            Dim btnClose As New Button With {.Text = Loc.T("cat_close_btn"), .Location = New Point(468, 544), .Size = New Size(100, 32), .FlatStyle = FlatStyle.Flat, .BackColor = ColCard, .ForeColor = ColText, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .DialogResult = DialogResult.Cancel}
            btnClose.FlatAppearance.BorderSize = 0
            popup.Controls.Add(btnClose)
            popup.CancelButton = btnClose

            ' Every change is stored while the dialog is open, so how it is closed makes no
            ' difference to what is kept.
            popup.ShowDialog(Me)
        End Using

        ' The bar is rebuilt from the database: new categories appear with their stored IsEnabled,
        ' and deleted ones are gone. ApplyFilter then keeps only places whose category key is
        ' still checked.
        LoadCategories()
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Fills the active list with one row per category: icon and name, tag, colour and a remove
    ''' button that asks first, then deletes the category from the database and the list.
    ''' </summary>
    Private Sub FillActiveCategories(host As FlowLayoutPanel, cats As List(Of CategoryData))
        ' Each change rebuilds the whole list from cats, so the rows always match the list.
        host.Controls.Clear()
        For Each cat In cats
            ' The remove handler runs later, so it uses c, this row's own category.
            Dim c = cat
            Dim row As New Panel With {.Size = New Size(528, 30), .BackColor = ColCard, .Margin = New Padding(2)}
            ' AutoEllipsis trims a long name to the 190 px label, and UseMnemonic off shows an
            ' ampersand as it is.
            row.Controls.Add(New Label With {.Text = c.IconEmoji & " " & c.LocalizedName, .UseMnemonic = False, .Location = New Point(6, 6), .Size = New Size(190, 20), .AutoEllipsis = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = ColText})
            row.Controls.Add(New Label With {.Text = c.OsmTag, .Location = New Point(200, 7), .Size = New Size(236, 20), .AutoEllipsis = True, .Font = New Font("Segoe UI", 8), .ForeColor = ColMuted})
            ' The stored colour string is converted with ColorTranslator.FromHtml for the small
            ' square.
            row.Controls.Add(New Panel With {.Location = New Point(444, 8), .Size = New Size(14, 14), .BackColor = ColorTranslator.FromHtml(c.Color)})
            ' The remove button starts at x 468 and is 54 px wide, so it ends at 522 inside the
            ' 528 px row.
            row.Controls.Add(MakeCardBtnFixed(ICO_TRASH, ColRed, 468, 3, 54,
                Sub()
                    ' Any answer other than Yes leaves the category untouched.
                    If MessageBox.Show(Loc.TF("cat_delete_confirm", c.LocalizedName), Loc.T("cat_manager_title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                    ' The category is deleted in the database before it leaves cats. Once it is
                    ' out of the list, its tag is free for tagInUse and its SortOrder no longer
                    ' counts in nextOrder.
                    _db.DeleteCategory(c.Id)
                    cats.Remove(c)
                    ' The same host and list are passed on, so the rebuilt rows get remove
                    ' handlers that act on that list.
                    FillActiveCategories(host, cats)
                End Sub))
            host.Controls.Add(row)
        Next
    End Sub

End Class
