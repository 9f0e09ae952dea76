Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports OsmServer

''' <summary>Starts the local OSM server (stubs/OsmServer) on a free port and points the services at it.</summary>
Public Class OsmServerFixture
    Implements IDisposable
    ''' <summary>
    ''' Started when the fixture is built, once for every test in SearchTests, and stopped in
    ''' Dispose.
    ''' </summary>
    Public ReadOnly Server As LocalServer = LocalServer.Start(FreePort())

    Public Sub New()
        ' Set before any form or service built by the tests reads them, so searches go to the
        ' local server.
        Environment.SetEnvironmentVariable("ZSP_OVERPASS_URLS", Server.BaseUrl & "api/interpreter")
        Environment.SetEnvironmentVariable("ZSP_NOMINATIM_URL", Server.BaseUrl.TrimEnd("/"c))
        ' NominatimService reads its variable once per process: if a form built by an earlier test
        ' read it already, point the field here too.
        Dim reverse = Server.BaseUrl & "reverse"
        ' Throwaway instances only reach the field. Since it holds one value per process, setting
        ' it here repoints every later NominatimService.
        If GetField(Of String)(New NominatimService(), "NOMINATIM_URL") <> reverse Then SetField(New NominatimService(), "NOMINATIM_URL", reverse)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port, which is read back and then
        ' released.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

Public Class SearchTests
    Implements IClassFixture(Of OsmServerFixture)
    ''' <summary>
    ''' The local server's base URL, ending in a slash as the concatenations below expect.
    ''' </summary>
    Private ReadOnly Base As String

    ''' <summary>The outline of the made-up town Maplewick in town.json, as (longitude, latitude).</summary>
    Private Shared ReadOnly Maplewick As New List(Of Tuple(Of Double, Double)) From {
        Tuple.Create(-72.32, 46.09), Tuple.Create(-72.28, 46.09), Tuple.Create(-72.28, 46.11), Tuple.Create(-72.3, 46.116), Tuple.Create(-72.32, 46.11)}

    Public Sub New(fx As OsmServerFixture)
        Base = fx.Server.BaseUrl
    End Sub

    Private Shared Function Categories() As List(Of CategoryData)
        Return New List(Of CategoryData) From {
            New CategoryData With {.Name = "Pharmacies", .OsmTag = "amenity=pharmacy;healthcare=pharmacy", .Icon = "pharmacy"},
            New CategoryData With {.Name = "Restaurants", .OsmTag = "amenity=restaurant", .Color = "#f59e0b"}}
    End Function

    ''' <summary>The test categories in the database and the bar, and a new current map.</summary>
    Private Shared Function NewMap(form As FormMain, db As SQLiteService) As MapData
        ' Added to the database and then loaded into the bar. Pharmacies carries two tags
        ' separated by a semicolon.
        Categories().ForEach(AddressOf db.AddCategory)
        CallPrivate(form, "LoadCategories")
        ' Assigning to the function name sets the return value, and the next line still uses it.
        NewMap = db.CreateMap("Test")
        SetField(form, "_currentMap", NewMap)
    End Function

    ''' <summary>Starts the search, answering no dialog, and waits until the search button is enabled again.</summary>
    Private Shared Sub Search(form As FormMain, start As Action)
        Dim btn = GetField(Of Button)(form, "btnSearchAll")
        ' Assert.Empty fails the test if any dialog opened during the search.
        Assert.Empty(DismissDialogs(Sub()
                                        start()
                                        ' The button stays disabled while a search runs. After 30
                                        ' s the loop gives up and the assertions that follow fail
                                        ' instead.
                                        Dim deadline = DateTime.Now.AddSeconds(30)
                                        While Not btn.Enabled AndAlso DateTime.Now < deadline
                                            ' DoEvents pumps messages, so the search's work posted
                                            ' to the UI thread can finish and re-enable the
                                            ' button.
                                            Application.DoEvents()
                                            Thread.Sleep(10)
                                        End While
                                    End Sub))
    End Sub

    <Fact>
    Public Sub SearchAllZonesKeepsThePlacesInsideWithAddressesAndContacts()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            Dim map = NewMap(form, db)
            Dim zone As New ZoneData With {.MapId = map.Id, .Name = "Maplewick", .Coordinates = Maplewick}
            db.SaveZone(zone)
            GetField(Of List(Of ZoneData))(form, "_zones").Add(zone)

            ' The click handler is called directly with an empty EventArgs instead of through the
            ' button.
            Search(form, Sub() CallPrivate(form, "BtnSearchAll_Click", Nothing, EventArgs.Empty))

            ' 1001 keeps its own phone; 1002 and 2002 get an address from /reverse and contacts from
            ' their sites; 1010 has no address within reach; outside the outline: 1007, 1008.
            Assert.Equal({
                "1001 Pharmacie du Lac amenity_pharmacy Pharmacies 12 Rue Principale, Maplewick, J0A 1B0 | +1 819 555 0101 | info@pharmaciedulac.example",
                "1002 Le Bistro Maplewick amenity_restaurant Restaurants 45 Rue des Érables, Maplewick, J0A 1B0 | +18195550142 | reservations@bistromaplewick.example",
                "1010 Apothicaire Vert amenity_pharmacy Pharmacies (46.1080, -72.3150) |  | ",
                "2002 Pizzeria Nonna amenity_restaurant Restaurants 88 Boulevard des Pionniers, Maplewick, J0A 1B1 | +18195550160 | ciao@pizzerianonna.example"},
                zone.Results.OrderBy(Function(p) p.Id).Select(Function(p) $"{p.Id} {p.Name} {p.Category} {p.CategoryDisplay} {p.FullAddress} | {p.Phone} | {p.Email}"))
            Dim lac = zone.Results.First(Function(p) p.Id = 1001)
            ' Pharmacies has no Color of its own, so the color checked here is one the application
            ' supplies, while the icon comes from the category.
            Assert.Equal({Base & "site/pharmacie-du-lac", "Mo-Fr 09:00-18:00", "#6366f1", "pharmacy"}, {lac.Website, lac.OpeningHours, lac.CategoryColor, lac.CategoryIcon})
            Dim nonna = zone.Results.First(Function(p) p.Id = 2002)
            ' Coordinates are taken as they are, without rounding.
            Assert.Equal({46.095, -72.29}, {nonna.Latitude, nonna.Longitude})
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ASearchCancelledByAZoneSearchKeepsTheOtherZonesPlaces()
        Dim form = StartForm()
        Try
            Dim db = GetField(Of SQLiteService)(form, "_db")
            Dim map = NewMap(form, db)
            Dim a As New ZoneData With {.MapId = map.Id, .Name = "A", .Coordinates = Maplewick}
            Dim b As New ZoneData With {.MapId = map.Id, .Name = "B", .Coordinates = Maplewick, .SortOrder = 1}
            db.SaveZone(a) : db.SaveZone(b)
            Dim old As New PlaceResult With {.Id = 1, .Name = "Old", .ZoneId = b.Id}
            b.Results = New List(Of PlaceResult) From {old}
            SetField(form, "_zones", New List(Of ZoneData) From {a, b})
            SetField(form, "_allResults", New List(Of PlaceResult) From {old})

            ' The zone card's search cancels the search of all zones, whose end leaves the button to it.
            Search(form, Sub()
                             CallPrivate(form, "BtnSearchAll_Click", Nothing, EventArgs.Empty)
                             ' Index 0 is zone A. Started right after the all-zones search, it
                             ' cancels that search.
                             CallPrivate(form, "SearchSingleZone", 0)
                         End Sub)

            Assert.NotEmpty(a.Results)
            ' A's new places plus B's untouched Old make up _allResults, ordered by zone for the
            ' comparison.
            Assert.Equal(a.Results.Concat({old}), GetField(Of List(Of PlaceResult))(form, "_allResults").OrderBy(Function(p) p.ZoneId))
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub AReverseGeocodeThatTimesOutLeavesThePlaceAsItIs()
        ' A server that takes the connection and never answers: the client gives up after 30 s.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        ' It accepts connections but is never read or answered, so the request waits out the
        ' client's timeout.
        silent.Start()
        ' The current URL is kept so the Finally can restore it for the tests that follow.
        Dim url = GetField(Of String)(New NominatimService(), "NOMINATIM_URL")
        SetField(New NominatimService(), "NOMINATIM_URL", $"http://127.0.0.1:{CType(silent.LocalEndpoint, IPEndPoint).Port}/reverse")
        Try
            Dim place As New PlaceResult With {.Latitude = 46.1, .Longitude = -72.3}
            ' Running on the thread pool and waiting keeps the call's continuations off the test
            ' thread, which is blocked in Wait.
            Task.Run(Function() New NominatimService().FillMissingAddressesAsync(New List(Of PlaceResult) From {place})).Wait()
            ' After the timeout the address is still empty and no exception has escaped.
            Assert.Equal("", place.Address)
        Finally
            SetField(New NominatimService(), "NOMINATIM_URL", url)
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub OverpassTriesTheNextServerAndNamesEveryFailureWhenAllFail()
        ' closed is a port probed free and then released, so connecting fails. missing is a path
        ' the local server answers with 404.
        Dim closed = $"http://127.0.0.1:{OsmServerFixture.FreePort()}/api/interpreter", missing = Base & "none"
        Dim search = Function() Task.Run(Function() New OverpassService().SearchInPolygonAsync(Maplewick, Categories(), CancellationToken.None)).GetAwaiter().GetResult()
        Try
            Environment.SetEnvironmentVariable("ZSP_OVERPASS_URLS", $"{closed};{missing};{Base}api/interpreter")
            ' Both failing servers are passed over, and the third returns the four places in the
            ' outline.
            Assert.Equal(4, search().Count)

            Environment.SetEnvironmentVariable("ZSP_OVERPASS_URLS", $"{closed};{missing}")
            ' ThrowsAny accepts any exception type, since only the message is checked.
            Dim message = Assert.ThrowsAny(Of Exception)(Function() search()).Message
            Assert.StartsWith(Loc.T("overpass_all_failed"), message)
            ' With an empty detail, the formatted text matches whatever network error follows the
            ' closed server's URL.
            Assert.Contains(Loc.TF("overpass_network_error", closed, ""), message)
            Assert.Contains(Loc.TF("overpass_server_returned", missing, 404), message)
        Finally
            Environment.SetEnvironmentVariable("ZSP_OVERPASS_URLS", Base & "api/interpreter")
        End Try
    End Sub

    <Fact>
    Public Sub EnrichmentSkipsAFailingSiteAndChangesNothingOnceTheTrialIsOver()
        ResetDatabase()
        Using db As New SQLiteService()
            LicenseService.Init(db)
            Dim seen As New List(Of String)()
            Dim enrich = Function()
                             seen.Clear()
                             ' site/none fails and the pizzeria's site has contacts. Progress is
                             ' recorded as done/total.
                             Dim places = {Base & "site/none", Base & "site/pizzeria-nonna"}.Select(Function(u) New PlaceResult With {.Website = u}).ToList()
                             Task.Run(Function() New ContactEnrichmentService().EnrichContactsAsync(places, CancellationToken.None, Sub(d, t) seen.Add($"{d}/{t}"))).Wait()
                             Return places.Select(Function(p) p.Email & " " & p.Phone)
                         End Function
            ' The failing site leaves both email and phone empty, which joins to a single space.
            Assert.Equal({" ", "ciao@pizzerianonna.example +18195550160"}, enrich())
            ' Progress is reported for each place, the failing one included.
            Assert.Equal({"1/2", "2/2"}, seen)

            ' Init keeps the licence in memory when a new database has no row: the trial is made live
            ' again for the tests that follow.
            Dim trialFrom = Sub(start As DateTime)
                                Using cmd = db.GetConnection().CreateCommand()
                                    cmd.CommandText = "UPDATE License SET TrialStarted=@t"
                                    cmd.Parameters.AddWithValue("@t", start.ToString("o"))
                                    cmd.ExecuteNonQuery()
                                End Using
                                LicenseService.Init(db)
                            End Sub
            Try
                trialFrom(DateTime.Now.AddDays(-15))
                ' With the trial over, enrichment changes no place and reports no progress.
                Assert.Equal({" ", " "}, enrich())
                Assert.Empty(seen)
            Finally
                ' Restored in Finally, so later tests start with a running trial.
                trialFrom(DateTime.Now)
            End Try
        End Using
    End Sub
End Class
