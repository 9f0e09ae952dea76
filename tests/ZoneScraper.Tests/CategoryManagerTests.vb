''' <summary>
''' Drives FormMain's category manager dialog from a WinForms timer and checks what ends up in the
''' database and in the form. Drive opens the modal manager through a private method. On each tick
''' it answers a message box and records its text, or runs the next scripted step on the topmost
''' modal form, or closes that form once every step has run. All and Btn find controls by walking
''' the control tree, and Cats reads the categories back from the form's private database service.
''' The tests check three things: a preset pack added twice lands once and leaves the presets
''' unchanged; a custom category needs a name and an unused tag; and a confirmed deletion survives a
''' restart.
''' </summary>
Public Class CategoryManagerTests
    ''' <summary>
    ''' Pre-order walk: each child comes before its own descendants, so the result holds every
    ''' nested control. Callers that index the list, such as boxes(0) and boxes(1) for the name and
    ''' tag boxes, depend on this order.
    ''' </summary>
    Private Shared Function All(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

    ''' <summary>
    ''' First throws when no button has exactly this caption, so a renamed or translated caption
    ''' fails at the lookup instead of clicking some other control.
    ''' </summary>
    Private Shared Function Btn(f As Form, text As String) As Button
        Return All(f).OfType(Of Button)().First(Function(b) b.Text = text)
    End Function

    ''' <summary>Opens the manager and runs one step per timer tick on it, then closes it. Message boxes
    ''' are answered Yes (or closed); their texts come back.</summary>
    Private Shared Function Drive(form As FormMain, ParamArray steps As Action(Of Form)()) As List(Of String)
        ' i counts the steps already dispatched. boxes keeps the message-box texts in the order
        ' they appeared, and the tests compare that list whole.
        Dim boxes As New List(Of String)(), i = 0
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' The last modal form in OpenForms is taken as the one on top, so a
                               ' message box raised over the manager is answered before any step
                               ' touches the manager.
                               Dim top = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                               ' No modal form yet means the manager has not opened, so this tick
                               ' waits for the next one.
                               If top Is Nothing Then Return
                               If top.GetType() IsNot GetType(Form) Then ' Mono's message box; its text is in msgbox_text
                                   boxes.Add(GetField(Of String)(top, "msgbox_text"))
                                   ' Yes is clicked when offered, so confirmations such as the
                                   ' delete prompt go ahead. A box without a Yes button is closed
                                   ' instead.
                                   Dim yes = All(top).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Contains("Yes"))
                                   If yes IsNot Nothing Then yes.PerformClick() Else top.Close()
                               ElseIf i < steps.Length Then
                                   ' Run after the tick: a Mono timer does not tick again inside its own handler.
                                   Dim st = steps(i)
                                   ' The counter moves on before the step is queued, so a later
                                   ' tick cannot dispatch the same step again while this one is
                                   ' still waiting to run.
                                   i += 1
                                   top.BeginInvoke(Sub() st(top))
                               Else
                                   ' Once every step has run and no box is open, closing the
                                   ' manager lets the blocking ShowCategoryManager call return.
                                   top.Close()
                               End If
                           End Sub
        ' The timer has to be running before the next call, because that call does not return
        ' until the timer's handler closes the manager.
        t.Start()
        Try
            CallPrivate(form, "ShowCategoryManager")
        Finally
            ' Disposing in Finally stops the ticks even when ShowCategoryManager throws, so no
            ' handler fires into the next test.
            t.Dispose()
        End Try
        Return boxes
    End Function

    Private Shared Function Cats(form As FormMain) As List(Of CategoryData)
        ' Reads from the database rather than from the form's lists, so the assertions see what
        ' was actually stored.
        Return GetField(Of SQLiteService)(form, "_db").GetCategories()
    End Function

    Private Shared Function PacksText() As String
        ' Flattens every preset pack into one string, so any change to the shared preset objects
        ' shows up as a difference, including an Id or IsEnabled set on them when a pack is added.
        Return String.Join(";", CategoryPresets.AllPacks.SelectMany(Function(p) p.Categories).Select(Function(c) $"{c.Id},{c.Name},{c.OsmTag},{c.Color},{c.Icon},{c.SortOrder},{c.IsEnabled}"))
    End Function

    <Fact>
    Public Sub APackAddedTwiceAddsItsCategoriesOnceAndLeavesThePresetsAlone()
        Dim form = StartForm()
        Try
            Dim before = PacksText()
            Dim health = Loc.T("pack_health")
            ' Two clicks on the same pack: the first should add its six categories and the second
            ' should find nothing new, and each click raises one message box.
            Dim boxes = Drive(form, Sub(d) Btn(d, health).PerformClick(), Sub(d) Btn(d, health).PerformClick())
            Dim tags = Cats(form).Select(Function(c) c.OsmTag).ToList()
            ' The database must hold exactly AllPacks(0)'s tags, in order and without duplicates,
            ' so the health pack is expected to be the first pack.
            Assert.Equal(CategoryPresets.AllPacks(0).Categories.Select(Function(c) c.OsmTag), tags)
            Assert.Equal({Loc.TF("cat_pack_added", health, 6), Loc.T("cat_no_new_in_pack")}, boxes)
            Assert.Equal(before, PacksText())
            ' Six checkboxes on the main form show it was refreshed with the new categories once
            ' the dialog closed.
            Assert.Equal(6, GetField(Of Dictionary(Of Integer, CheckBox))(form, "_catCheckboxes").Count)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ACustomCategoryNeedsANameAndAFreeTag()
        Dim form = StartForm()
        Try
            ' Pets already holds shop=pet, so the second attempt below is refused as a duplicate
            ' tag.
            GetField(Of SQLiteService)(form, "_db").AddCategory(New CategoryData With {.Name = "Pets", .OsmTag = "shop=pet"})
            ' fill builds a step that types into the first two text boxes found by All (the name,
            ' then the tag) and clicks Add.
            Dim fill = Function(name As String, tag As String) _
                CType(Sub(d As Form)
                          Dim boxes = All(d).OfType(Of TextBox)().ToList()
                          boxes(0).Text = name
                          boxes(1).Text = tag
                          Btn(d, Loc.T("cat_add_btn")).PerformClick()
                      End Sub, Action(Of Form))
            ' Three tries on the same dialog: a whitespace-only tag is refused with
            ' cat_name_required, shop=pet with cat_already_exists, and only the third is added,
            ' without any box.
            Dim msgs = Drive(form, fill("Hair", " "), fill("Hair", "shop=pet"), fill("Hair", "shop=hairdresser"))
            Assert.Equal({Loc.T("cat_name_required"), Loc.T("cat_already_exists")}, msgs)
            Dim added = Cats(form).Last()
            Assert.Equal({"Pets", "Hair"}, Cats(form).Select(Function(c) c.Name))
            Assert.True(added.IsEnabled)
            ' The new category takes index 1, after Pets, both for its sort order and for its
            ' palette color.
            Assert.Equal(1, added.SortOrder)
            Assert.Equal(CategoryColors.GetColor(1), added.Color)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ARemovedCategoryIsGoneAfterARestart()
        Dim form = StartForm()
        Try
            For Each n In {"Alpha", "Beta"}
                GetField(Of SQLiteService)(form, "_db").AddCategory(New CategoryData With {.Name = n, .OsmTag = "shop=" & n})
            Next
            ' The delete button is found as the first button whose parent also holds a control
            ' whose text ends in Alpha, that is, the button on Alpha's row.
            Dim boxes = Drive(form, Sub(d) All(d).OfType(Of Button)().First(Function(b) b.Parent.Controls.Cast(Of Control)().Any(Function(c) c.Text.EndsWith("Alpha"))).PerformClick())
            ' Only the confirmation box appears, and Drive answers it Yes.
            Assert.Equal({Loc.TF("cat_delete_confirm", "Alpha")}, boxes)
        Finally
            Finish(form)
        End Try
        ' The form is built again with fresh:=False, and the category list it loads must no longer
        ' hold Alpha.
        form = StartForm(fresh:=False)
        Try
            Assert.Equal({"Beta"}, GetField(Of List(Of CategoryData))(form, "_categories").Select(Function(c) c.Name))
        Finally
            Finish(form)
        End Try
    End Sub
End Class
