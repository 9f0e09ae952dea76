''' <summary>
''' Covers what FormMain keeps across a restart and a few actions tied to it: the selected map with
''' its zones, Save As copying a map, the checked categories, the language switch, and export
''' refused once the trial has ended. Tests call private members through CallPrivate and read state
''' through GetField. Where the check is about what survives, they finish the form and start it
''' again with fresh:=False. SetTrialStart writes the licence row whole and reads it in again, and
''' the export test restores a running trial in its Finally so later tests begin like a first start.
''' </summary>
Public Class MainWindowTests
    Private Shared Function NewZone(name As String) As ZoneData
        ' Three points, enough for a polygon. The count of 3 is checked again after reloading.
        Return New ZoneData With {.Name = name, .Coordinates = New List(Of Tuple(Of Double, Double)) From {Tuple.Create(2.1, 48.5), Tuple.Create(2.2, 48.5), Tuple.Create(2.2, 48.6)}}
    End Function

    <Fact>
    Public Sub ANewMapSavedAndReopenedKeepsItsZones()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            db.CreateMap("South")
            db.CreateMap("North")
            CallPrivate(form, "LoadSavedMaps")
            ' Index 1 is North, the second map created. The check after the restart expects this
            ' selection itself to be remembered.
            GetField(Of ComboBox)(form, "cboMaps").SelectedIndex = 1
            GetField(Of List(Of ZoneData))(form, "_zones").Add(NewZone("Z1"))
            ' Saves the added zone under the selected map and, as the restart shows, which map was
            ' open.
            CallPrivate(form, "SaveCurrentState")
            Finish(form)
            form = StartForm(fresh:=False)
            Assert.Equal("North", GetField(Of MapData)(form, "_currentMap").Name)
            Dim zone = GetField(Of List(Of ZoneData))(form, "_zones").Single()
            Assert.Equal({"Z1", "3"}, {zone.Name, CStr(zone.Coordinates.Count)})
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub SaveAsCopiesZonesAndResultsIntoANewMapAndOpensIt()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            Dim zone = NewZone("Z1")
            zone.MapId = db.CreateMap("North").Id
            db.SaveZone(zone)
            db.SaveResultsForZone(zone.Id, New List(Of PlaceResult) From {New PlaceResult With {.Name = "A", .Notes = "n"}})
            CallPrivate(form, "LoadSavedMaps")
            ' The name prompt is accepted with OK, which takes the default name North (copy).
            DismissDialogs(Sub() CallPrivate(form, "BtnSaveAs_Click", Nothing, Nothing), "OK")

            Dim copy = GetField(Of MapData)(form, "_currentMap")
            Assert.Equal("North (copy)", copy.Name)
            Dim copied = db.GetZones(copy.Id).Single()
            ' The copy gets a new zone Id but the same polygon.
            Assert.NotEqual(zone.Id, copied.Id)
            Assert.Equal(zone.Coordinates, copied.Coordinates)
            ' The copied result keeps its name and notes, and the in-memory result's ZoneId points
            ' at the copied zone.
            Assert.Equal({"A", "n", CStr(copied.Id)}, copied.Results.Select(Function(r) r.Name).Concat({copied.Results(0).Notes, CStr(GetField(Of List(Of PlaceResult))(form, "_allResults").Single().ZoneId)}))
            ' The source map still holds exactly its one result, so the copy did not move it.
            Assert.Single(db.GetZones(zone.MapId).Single().Results)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub TheCheckedCategoriesSurviveARestart()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            ' The categories have names only. AddCategory sets their Ids, which key _catCheckboxes
            ' below.
            Dim cats = {New CategoryData With {.Name = "bakery"}, New CategoryData With {.Name = "pharmacy"}}
            For Each c In cats : db.AddCategory(c) : Next
            CallPrivate(form, "LoadCategories")
            GetField(Of Dictionary(Of Integer, CheckBox))(form, "_catCheckboxes")(cats(0).Id).Checked = False
            ' Saved explicitly, and the restart below reads the states back.
            CallPrivate(form, "SaveCategoryStates")
            Finish(form)
            form = StartForm(fresh:=False)
            Dim boxes = GetField(Of Dictionary(Of Integer, CheckBox))(form, "_catCheckboxes")
            Assert.Equal({False, True}, cats.Select(Function(c) boxes(c.Id).Checked))
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub SwitchingLanguageRebuildsCaptionsInFrenchAndKeepsTheOpenMap()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            db.CreateMap("North")
            CallPrivate(form, "LoadSavedMaps")
            ' The zone is never saved, so it surviving shows that the switch rebuilds captions
            ' without reloading the map.
            GetField(Of List(Of ZoneData))(form, "_zones").Add(NewZone("unsaved"))
            CallPrivate(form, "BtnLang_Click", Nothing, Nothing)
            Assert.EndsWith("Sauvegarder", GetField(Of Button)(form, "btnSave").Text)
            ' The chosen language is stored as a setting, not only applied to the open form.
            Assert.Equal("fr", db.GetSetting("language", ""))
            Assert.Equal("North", GetField(Of ComboBox)(form, "cboMaps").Text)
            Assert.Equal("unsaved", GetField(Of List(Of ZoneData))(form, "_zones").Single().Name)
        Finally
            Finish(form)
        End Try
    End Sub

    ''' <summary>Writes the licence row with the trial started on that day and reads it in.</summary>
    Private Shared Sub SetTrialStart(db As SQLiteService, started As Date)
        ' LicenseService keeps the last licence in memory, and a fresh database may hold no row yet
        ' for it to read: the row is written whole.
        Using cmd = db.GetConnection().CreateCommand()
            cmd.CommandText = "INSERT OR REPLACE INTO License (Id, TrialStarted) VALUES (1, @t)"
            cmd.Parameters.AddWithValue("@t", started.ToString("o"))
            cmd.ExecuteNonQuery()
        End Using
        LicenseService.Init(db)
    End Sub

    <Fact>
    Public Sub AnExpiredTrialRefusesExport()
        Dim form = StartForm()
        Dim db = GetField(Of SQLiteService)(form, "_db")
        Try
            SetTrialStart(db, DateTime.Now.AddDays(-15))
            Dim allowed = True
            ' allowed starts True, so the assertion passes only if CheckLicense really returned
            ' False.
            Dim seen = DismissDialogs(Sub() allowed = CBool(CallPrivate(form, "CheckLicense", "export")))
            Assert.False(allowed)
            Assert.Equal(2, seen.Count) ' the message, then the licence dialog
        Finally
            ' Later tests start with a running trial, as a first start has.
            SetTrialStart(db, DateTime.Now)
            Finish(form)
        End Try
    End Sub
End Class
