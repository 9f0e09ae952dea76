Imports Microsoft.Data.Sqlite

''' <summary>
''' The local database beside the program: settings, maps, zones, their results and categories.
''' One connection is opened in WAL mode and kept open until Dispose.
''' </summary>
Public Class SQLiteService
    Implements IDisposable

    ''' <summary>
    ''' The file lives in the program's own folder (see the constructor), not in the user profile,
    ''' so that folder must be writable.
    ''' </summary>
    Public Const DB_FILE As String = "ZoneScraperPro.db"

    ''' <summary>
    ''' Every method shares this one connection. It is opened in New and only Dispose closes it, so
    ''' each method assumes it is still open.
    ''' </summary>
    Private ReadOnly _conn As SqliteConnection

    Public Sub New()
        Dim dbPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DB_FILE)
        ' Without pooling, Dispose really closes the file, so the updater or a new start finds it free.
        _conn = New SqliteConnection($"Data Source={dbPath};Pooling=False")
        _conn.Open()
        ' WAL is recorded in the database file itself, and SQLite then keeps -wal and -shm files
        ' beside it while the connection is open.
        Execute("PRAGMA journal_mode=WAL;")
        ' foreign_keys is off by default and holds only for this connection. Without it, the ON
        ' DELETE CASCADE clauses of Zones and Results would not run, and DeleteMap and DeleteZone
        ' would leave rows behind.
        Execute("PRAGMA foreign_keys=ON;")
        ' IF NOT EXISTS creates the tables on first start and leaves existing ones untouched, so a
        ' column added here never reaches a database that already exists. Results.Id holds the
        ' place's own number, which can appear in several zones, so each row gets its own RowId
        ' key.
        Execute("
            CREATE TABLE IF NOT EXISTS Settings (
                Key TEXT PRIMARY KEY,
                Value TEXT NOT NULL DEFAULT ''
            );
            CREATE TABLE IF NOT EXISTS Maps (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Name TEXT NOT NULL DEFAULT '',
                CreatedAt TEXT NOT NULL DEFAULT '',
                UpdatedAt TEXT NOT NULL DEFAULT ''
            );
            CREATE TABLE IF NOT EXISTS Zones (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                MapId INTEGER NOT NULL REFERENCES Maps(Id) ON DELETE CASCADE,
                Name TEXT NOT NULL DEFAULT '',
                Color TEXT NOT NULL DEFAULT '',
                SortOrder INTEGER NOT NULL DEFAULT 0,
                IsVisible INTEGER NOT NULL DEFAULT 1,
                Coordinates TEXT NOT NULL DEFAULT '',
                AreaKm2 REAL NOT NULL DEFAULT 0
            );
            CREATE TABLE IF NOT EXISTS Results (
                RowId INTEGER PRIMARY KEY AUTOINCREMENT,
                ZoneId INTEGER NOT NULL REFERENCES Zones(Id) ON DELETE CASCADE,
                Id INTEGER NOT NULL DEFAULT 0,
                Name TEXT, Category TEXT, CategoryDisplay TEXT, CategoryColor TEXT, CategoryIcon TEXT,
                Address TEXT, City TEXT, PostalCode TEXT, Phone TEXT, Email TEXT, Website TEXT,
                Latitude REAL NOT NULL DEFAULT 0, Longitude REAL NOT NULL DEFAULT 0,
                OpeningHours TEXT, Brand TEXT, Operator TEXT, Notes TEXT, Status TEXT,
                ZoneName TEXT, ZoneColor TEXT
            );
            CREATE TABLE IF NOT EXISTS Categories (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Name TEXT NOT NULL DEFAULT '',
                OsmTag TEXT NOT NULL DEFAULT '',
                Color TEXT NOT NULL DEFAULT '',
                Icon TEXT NOT NULL DEFAULT '',
                SortOrder INTEGER NOT NULL DEFAULT 0,
                IsEnabled INTEGER NOT NULL DEFAULT 1
            );")
    End Sub

    ''' <summary>
    ''' This returns the shared connection itself. Disposing it, or opening a transaction on it,
    ''' affects every method of this class.
    ''' </summary>
    Public Function GetConnection() As SqliteConnection
        Return _conn
    End Function

    Private Function NewCommand(sql As String, ParamArray params As Object()) As SqliteCommand
        Dim cmd = _conn.CreateCommand()
        cmd.CommandText = sql
        ' Values are passed as @p0, @p1... in the order they are given.
        For i = 0 To params.Length - 1
            ' Nothing is bound as DBNull.Value and so stored as SQL NULL. For example,
            ' ("…@p0…@p1", "a", Nothing) binds @p0 = "a" and @p1 = NULL.
            cmd.Parameters.AddWithValue("@p" & i, If(params(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Private Sub Execute(sql As String, ParamArray params As Object())
        Using cmd = NewCommand(sql, params)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs an INSERT and gives back the new row's Id.</summary>
    Private Function Insert(sql As String, ParamArray params As Object()) As Integer
        ' The INSERT returns no rows, so the scalar is the value from last_insert_rowid(), read on
        ' the same connection straight after the insert. SQLite gives it as a 64-bit value, and
        ' CInt throws if it exceeds Integer.MaxValue.
        Using cmd = NewCommand(sql & "; SELECT last_insert_rowid();", params)
            Return CInt(CLng(cmd.ExecuteScalar()))
        End Using
    End Function

    ''' <summary>Runs a SELECT and reads each row with read.</summary>
    Private Function Query(Of T)(sql As String, read As Func(Of SqliteDataReader, T), ParamArray params As Object()) As List(Of T)
        ' All rows are read into the list before the reader and command are disposed, so callers
        ' never hold an open reader.
        Dim rows As New List(Of T)()
        Using cmd = NewCommand(sql, params)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    rows.Add(read(r))
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' This reads by column name, so it works with SELECT * in any column order, and SQL NULL comes
    ''' back as "" rather than Nothing.
    ''' </summary>
    Private Shared Function Str(r As SqliteDataReader, name As String) As String
        Dim i = r.GetOrdinal(name)
        Return If(r.IsDBNull(i), "", r.GetString(i))
    End Function

    ' ── Settings ──────────────────────────────────────────────────────────────

    Public Function GetSetting(key As String, defaultValue As String) As String
        Using cmd = NewCommand("SELECT Value FROM Settings WHERE Key=@p0", key)
            Dim v = cmd.ExecuteScalar()
            ' A missing key gives Nothing from ExecuteScalar and a NULL gives DBNull. Both fall
            ' back to defaultValue.
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, defaultValue, CStr(v))
        End Using
    End Function

    Public Sub SaveSetting(key As String, value As String)
        ' OR REPLACE on the primary key Key overwrites an existing setting. Nothing is stored as
        ' "" because Value is NOT NULL.
        Execute("INSERT OR REPLACE INTO Settings (Key, Value) VALUES (@p0, @p1)", key, If(value, ""))
    End Sub

    ' ── Maps ──────────────────────────────────────────────────────────────────

    Public Function GetMaps() As List(Of MapData)
        ' CreateMap and TouchMap write these dates in the round-trip "o" format. RoundtripKind
        ' gives each date back with the Kind it was written with, for example Local for a value
        ' taken from DateTime.Now.
        Return Query("SELECT Id, Name, CreatedAt, UpdatedAt FROM Maps ORDER BY Id",
                     Function(r) New MapData With {
                        .Id = r.GetInt32(0),
                        .Name = r.GetString(1),
                        .CreatedAt = Date.Parse(r.GetString(2), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind),
                        .UpdatedAt = Date.Parse(r.GetString(3), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
                     })
    End Function

    Public Function CreateMap(name As String) As MapData
        Dim map As New MapData With {.Name = name}
        ' The stored timestamps are the ones the new MapData already holds; only the Id comes back
        ' from the database.
        map.Id = Insert("INSERT INTO Maps (Name, CreatedAt, UpdatedAt) VALUES (@p0, @p1, @p2)",
                        name, map.CreatedAt.ToString("o"), map.UpdatedAt.ToString("o"))
        Return map
    End Function

    ''' <summary>The map's zones and their results go with it.</summary>
    Public Sub DeleteMap(mapId As Integer)
        ' With foreign_keys on, the cascade deletes the map's zones, and their deletion in turn
        ' deletes those zones' Results rows.
        Execute("DELETE FROM Maps WHERE Id=@p0", mapId)
    End Sub

    Public Sub TouchMap(map As MapData)
        ' The object and the row get the same local time, so a later GetMaps matches what the
        ' caller now holds.
        map.UpdatedAt = DateTime.Now
        Execute("UPDATE Maps SET UpdatedAt=@p0 WHERE Id=@p1", map.UpdatedAt.ToString("o"), map.Id)
    End Sub

    ' ── Zones ─────────────────────────────────────────────────────────────────

    ''' <summary>The map's zones in SortOrder, with their polygon parsed and their results loaded.</summary>
    Public Function GetZones(mapId As Integer) As List(Of ZoneData)
        ' Zones with the same SortOrder keep the order in which they were inserted, since Id
        ' breaks the tie.
        Dim zones = Query("SELECT Id, MapId, Name, Color, SortOrder, IsVisible, Coordinates, AreaKm2 FROM Zones WHERE MapId=@p0 ORDER BY SortOrder, Id",
                          Function(r) New ZoneData With {
                        .Id = r.GetInt32(0),
                        .MapId = r.GetInt32(1),
                        .Name = r.GetString(2),
                        .Color = r.GetString(3),
                        .SortOrder = r.GetInt32(4),
                        .IsVisible = r.GetInt32(5) <> 0,
                        .CoordinatesString = r.GetString(6),
                        .AreaKm2 = r.GetDouble(7)
                    }, mapId)
        ' Each zone's Coordinates text is turned back into points, then one more query per zone
        ' loads its results.
        For Each z In zones
            z.ParseCoordinatesString()
            z.Results = GetResultsForZone(z.Id)
        Next
        Return zones
    End Function

    ''' <summary>Inserts a zone without an Id (and gives it one), else updates it.</summary>
    Public Sub SaveZone(zone As ZoneData)
        ' The coordinate text is rebuilt from the zone's current points before writing, so the
        ' stored string always matches them.
        zone.BuildCoordinatesString()
        ' Id 0 marks a zone that is not stored yet. Once Insert sets the Id, later calls take the
        ' UPDATE branch instead of adding a duplicate.
        If zone.Id = 0 Then
            zone.Id = Insert("INSERT INTO Zones (MapId, Name, Color, SortOrder, IsVisible, Coordinates, AreaKm2) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                             zone.MapId, zone.Name, zone.Color, zone.SortOrder, If(zone.IsVisible, 1, 0), zone.CoordinatesString, zone.AreaKm2)
        Else
            ' Every column is rewritten, MapId included, so changing zone.MapId moves the zone to
            ' another map.
            Execute("UPDATE Zones SET MapId=@p0, Name=@p1, Color=@p2, SortOrder=@p3, IsVisible=@p4, Coordinates=@p5, AreaKm2=@p6 WHERE Id=@p7",
                    zone.MapId, zone.Name, zone.Color, zone.SortOrder, If(zone.IsVisible, 1, 0), zone.CoordinatesString, zone.AreaKm2, zone.Id)
        End If
    End Sub

    ''' <summary>The zone's results go with it.</summary>
    Public Sub DeleteZone(zoneId As Integer)
        Execute("DELETE FROM Zones WHERE Id=@p0", zoneId)
    End Sub

    ' ── Results ───────────────────────────────────────────────────────────────

    Private Function GetResultsForZone(zoneId As Integer) As List(Of PlaceResult)
        ' ZoneId is not read from the row but taken from the argument, and every text column goes
        ' through Str, so a NULL becomes "".
        Return Query("SELECT * FROM Results WHERE ZoneId=@p0 ORDER BY RowId",
                     Function(r) New PlaceResult With {
                        .Id = r.GetInt64(r.GetOrdinal("Id")),
                        .ZoneId = zoneId,
                        .Name = Str(r, "Name"), .Category = Str(r, "Category"), .CategoryDisplay = Str(r, "CategoryDisplay"),
                        .CategoryColor = Str(r, "CategoryColor"), .CategoryIcon = Str(r, "CategoryIcon"),
                        .Address = Str(r, "Address"), .City = Str(r, "City"), .PostalCode = Str(r, "PostalCode"),
                        .Phone = Str(r, "Phone"), .Email = Str(r, "Email"), .Website = Str(r, "Website"),
                        .Latitude = r.GetDouble(r.GetOrdinal("Latitude")), .Longitude = r.GetDouble(r.GetOrdinal("Longitude")),
                        .OpeningHours = Str(r, "OpeningHours"), .Brand = Str(r, "Brand"), .Operator = Str(r, "Operator"),
                        .Notes = Str(r, "Notes"), .Status = Str(r, "Status"),
                        .ZoneName = Str(r, "ZoneName"), .ZoneColor = Str(r, "ZoneColor")
                     }, zoneId)
    End Function

    ''' <summary>Replaces the zone's results with the list; Nothing changes nothing.</summary>
    Public Sub SaveResultsForZone(zoneId As Integer, results As List(Of PlaceResult))
        ' Nothing leaves the stored results as they are, while an empty list deletes them all.
        If results Is Nothing Then Return
        ' The delete and all the inserts are committed together. If any statement throws, the
        ' transaction is disposed without Commit and rolled back, so the zone keeps its old
        ' results.
        Using tx = _conn.BeginTransaction()
            Execute("DELETE FROM Results WHERE ZoneId=@p0", zoneId)
            For Each p In results
                ' @p0 is zoneId and @p1 to @p21 follow the column list in order, 22 columns for 22
                ' values, so the three lists must change together.
                Execute("INSERT INTO Results (ZoneId, Id, Name, Category, CategoryDisplay, CategoryColor, CategoryIcon, Address, City, PostalCode, Phone, Email, Website, Latitude, Longitude, OpeningHours, Brand, Operator, Notes, Status, ZoneName, ZoneColor) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21)",
                        zoneId, p.Id, p.Name, p.Category, p.CategoryDisplay, p.CategoryColor, p.CategoryIcon, p.Address, p.City, p.PostalCode,
                        p.Phone, p.Email, p.Website, p.Latitude, p.Longitude, p.OpeningHours, p.Brand, p.Operator, p.Notes, p.Status, p.ZoneName, p.ZoneColor)
            Next
            tx.Commit()
        End Using
    End Sub

    ' ── Categories ────────────────────────────────────────────────────────────

    Public Function GetCategories() As List(Of CategoryData)
        ' Categories with the same SortOrder keep their insertion order.
        Return Query("SELECT Id, Name, OsmTag, Color, Icon, SortOrder, IsEnabled FROM Categories ORDER BY SortOrder, Id",
                     Function(r) New CategoryData With {
                        .Id = r.GetInt32(0), .Name = r.GetString(1), .OsmTag = r.GetString(2), .Color = r.GetString(3),
                        .Icon = r.GetString(4), .SortOrder = r.GetInt32(5), .IsEnabled = r.GetInt32(6) <> 0
                     })
    End Function

    ''' <summary>Stores a new category and gives it its Id.</summary>
    Public Sub AddCategory(cat As CategoryData)
        ' IsEnabled is stored as 1 or 0, and GetCategories reads any non-zero value as True.
        cat.Id = Insert("INSERT INTO Categories (Name, OsmTag, Color, Icon, SortOrder, IsEnabled) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                        cat.Name, cat.OsmTag, cat.Color, cat.Icon, cat.SortOrder, If(cat.IsEnabled, 1, 0))
    End Sub

    Public Sub DeleteCategory(categoryId As Integer)
        ' No foreign key points at Categories. Results keep their own copies of the category
        ' texts, so they are not affected by this delete.
        Execute("DELETE FROM Categories WHERE Id=@p0", categoryId)
    End Sub

    ''' <summary>
    ''' Only IsEnabled is written, with one UPDATE per category and no transaction. An Id with no
    ''' matching row changes nothing.
    ''' </summary>
    Public Sub SaveCategoryStates(categories As IEnumerable(Of CategoryData))
        For Each c In categories
            Execute("UPDATE Categories SET IsEnabled=@p0 WHERE Id=@p1", If(c.IsEnabled, 1, 0), c.Id)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Because pooling is off, this closes the database file itself.
        _conn.Dispose()
    End Sub
End Class
