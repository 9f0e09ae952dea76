Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Drives the main form's private handlers through reflection, feeding page messages as JSON
''' strings instead of loading a page.
''' </summary>
Public Class ZoneTests
    ''' <summary>Starts the program with a new map set as the current one, as map loading would.</summary>
    Private Shared Function StartWithMap(ByRef map As MapData) As FormMain
        ' The map is written to the form's own database and set as current; ByRef hands it back so
        ' its Id can be queried after the form is closed.
        Dim form = StartForm()
        map = GetField(Of SQLiteService)(form, "_db").CreateMap("M")
        SetField(form, "_currentMap", map)
        Return form
    End Function

    Private Shared Sub AddZone(form As FormMain)
        CallPrivate(form, "BtnAddZone_Click", Nothing, EventArgs.Empty)
    End Sub

    Private Shared Sub Send(form As FormMain, json As String)
        CallPrivate(form, "WebView_MessageReceived", Nothing, New CoreWebView2WebMessageReceivedEventArgs(json))
    End Sub

    Private Shared Function Zones(form As FormMain) As List(Of ZoneData)
        ' The form's own list comes back, so later changes by the form show up in it.
        Return GetField(Of List(Of ZoneData))(form, "_zones")
    End Function

    <Fact>
    Public Sub AddingZonesNeedsAMapAndGivesDefaultNamesAndColours()
        Dim map As MapData = Nothing
        Dim form = StartForm()
        Try
            ' Mono paints a message box's text, so only the box itself is seen.
            Assert.Single(DismissDialogs(Sub() AddZone(form)))
            ' Without a current map the add is refused and no zone is kept.
            Assert.Empty(Zones(form))
        Finally
            Finish(form)
        End Try

        form = StartWithMap(map)
        Try
            ' With a map set, neither add opens any window.
            Assert.Empty(DismissDialogs(Sub()
                                            AddZone(form)
                                            AddZone(form)
                                        End Sub))
            Dim stored = GetField(Of SQLiteService)(form, "_db").GetZones(map.Id)
            ' Names count from 1 while colours index from 0: the second zone is "Zone 2" with
            ' GetColor(1).
            Assert.Equal({"Zone 1", "Zone 2"}, stored.Select(Function(z) z.Name))
            Assert.Equal({ZoneColors.GetColor(0), ZoneColors.GetColor(1)}, stored.Select(Function(z) z.Color))
            Assert.Equal(2, GetField(Of Panel)(form, "pnlZoneList").Controls.Count)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub APolygonFromThePageIsStoredAndComesBackAfterReopening()
        Dim map As MapData = Nothing
        Dim form = StartWithMap(map)
        Try
            DismissDialogs(Sub() AddZone(form))
            ' Index 0 is the first zone; each pair is longitude then latitude, and the status
            ' reports the three points received.
            Send(form, "{""type"":""polygon"",""index"":0,""coords"":[[2.35,48.85],[2.36,48.85],[2.36,48.86]]}")
            Assert.Equal(Loc.TF("zone_defined", 3), GetField(Of Label)(form, "lblStatus").Text)
        Finally
            Finish(form)
        End Try

        ' Finish closed the first database, so this start reopens the same file without resetting
        ' it.
        form = StartForm(fresh:=False)
        Try
            Dim zone = GetField(Of SQLiteService)(form, "_db").GetZones(map.Id).Single()
            ' The third point comes back in order; sides of about 1.11 km north–south and 0.73 km
            ' east–west halve to roughly the 0.41 km² checked below.
            Assert.Equal(Tuple.Create(2.36, 48.86), zone.Coordinates(2))
            ' A right triangle of 0.01° sides at 48.85° N covers about 0.41 km².
            Assert.InRange(zone.AreaKm2, 0.4, 0.42)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub PageMessagesForCancelErrorAndMarkerClick()
        Dim map As MapData = Nothing
        Dim form = StartWithMap(map)
        Try
            Dim status = GetField(Of Label)(form, "lblStatus")
            DismissDialogs(Sub() AddZone(form))
            ' Pretends drawing of the first zone is under way, so the cancel can be seen resetting
            ' it to -1.
            SetField(form, "_drawingZoneIndex", 0)
            Send(form, "{""type"":""cancelled"",""index"":0}")
            Assert.Equal(Loc.T("drawing_cancelled"), status.Text)
            Assert.Equal(-1, GetField(Of Integer)(form, "_drawingZoneIndex"))

            ' An error from the page shows in the status and leaves the zone without a polygon.
            Send(form, "{""type"":""error"",""index"":0,""message"":""not a polygon: Point""}")
            Assert.StartsWith(Loc.T("polygon_read_error"), status.Text)
            Assert.False(Zones(form)(0).HasPolygon)

            ' A result with Id 42 goes where the marker lookup searches; its name must reach the
            ' caption or a control of the window opened.
            GetField(Of List(Of PlaceResult))(form, "_allResults").Add(New PlaceResult With {.Id = 42, .Name = "Cafe Roma"})
            Dim seen = DismissDialogs(Sub() Send(form, "{""type"":""marker"",""id"":42}"))
            Assert.Contains(seen, Function(s) s.Contains("Cafe Roma"))
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub DeletingAZoneAfterYesRemovesItsResults()
        Dim map As MapData = Nothing
        Dim form = StartWithMap(map)
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            Dim all = GetField(Of List(Of PlaceResult))(form, "_allResults")
            DismissDialogs(Sub()
                               AddZone(form)
                               AddZone(form)
                           End Sub)
            For Each z In Zones(form)
                ' Ids of ten times the zone's Id tie each result to its zone: zones 1 and 2 would
                ' get results 10 and 20.
                z.Results = {New PlaceResult With {.Id = z.Id * 10, .ZoneId = z.Id}}.ToList()
                db.SaveResultsForZone(z.Id, z.Results)
                all.AddRange(z.Results)
            Next
            Dim first = Zones(form)(0), second = Zones(form)(1)
            ' Controls(0) is the first zone's row; its delete button is the one whose text is that
            ' single character.
            Dim trash = GetField(Of Panel)(form, "pnlZoneList").Controls(0).Controls.OfType(Of Button)().Single(Function(b) b.Text = Char.ConvertFromUtf32(128465))

            ' Closing the question without Yes keeps the zone.
            DismissDialogs(Sub() CallPrivate(trash, "OnClick", EventArgs.Empty))
            Assert.Equal(2, Zones(form).Count)

            ' DismissDialogs ignores a mnemonic's & when matching "Yes".
            DismissDialogs(Sub() CallPrivate(trash, "OnClick", EventArgs.Empty), "Yes")
            Assert.Equal({second}, Zones(form))
            Assert.Equal({second.Id * 10L}, all.Select(Function(p) p.Id))
            Assert.Equal({second.Id}, db.GetZones(map.Id).Select(Function(z) z.Id))
            ' Raw SQL shows the first zone's results are gone from the database, not only from
            ' memory.
            Using cmd = db.GetConnection().CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM Results WHERE ZoneId=@z"
                cmd.Parameters.AddWithValue("@z", first.Id)
                Assert.Equal(0L, CLng(cmd.ExecuteScalar()))
            End Using
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub OnlyTheFirstZoneIsFreeOnceTheTrialHasExpired()
        Dim map As MapData = Nothing
        Dim form = StartWithMap(map)
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            Using cmd = db.GetConnection().CreateCommand()
                ' Init leaves the licence of an earlier test in place when the table has no row yet.
                cmd.CommandText = "INSERT OR REPLACE INTO License (Id, TrialStarted) VALUES (1, @t)"
                ' Backdated 15 days, one more than the 14 the title shows on a first start; "o"
                ' stores the date as round-trip text.
                cmd.Parameters.AddWithValue("@t", DateTime.Now.AddDays(-15).ToString("o"))
                cmd.ExecuteNonQuery()
            End Using
            ' Init reads the licence again, so the backdated start takes effect.
            LicenseService.Init(db)

            ' The first zone is still added without any window; the second is refused with one.
            Assert.Empty(DismissDialogs(Sub() AddZone(form)))
            Assert.NotEmpty(DismissDialogs(Sub() AddZone(form)))
            Assert.Single(db.GetZones(map.Id))
        Finally
            Finish(form)
        End Try
    End Sub
End Class
