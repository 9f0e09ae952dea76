''' <summary>
''' Tests SQLiteService on its own, without the form. Maps, zones with their polygons, results and
''' settings have to survive closing and reopening the database. Saving results for a zone replaces
''' the earlier ones, and deleting a map removes its zones and results. NewZone resets the database
''' and hands the new service back through ByRef, so each test owns that instance and disposes it.
''' </summary>
Public Class SQLiteServiceTests
    Private Shared Function Square() As List(Of Tuple(Of Double, Double))
        Return New List(Of Tuple(Of Double, Double)) From {Tuple.Create(2.1, 48.5), Tuple.Create(2.2, 48.5), Tuple.Create(2.2, 48.6)}
    End Function

    ''' <summary>A fresh database holding one map with one zone.</summary>
    Private Shared Function NewZone(ByRef db As SQLiteService) As ZoneData
        ' Reset before opening, so the map created below is the only one.
        ResetDatabase()
        db = New SQLiteService()
        Dim zone As New ZoneData With {.MapId = db.CreateMap("North").Id, .Name = "Z1", .SortOrder = 1, .Coordinates = Square()}
        db.SaveZone(zone)
        Return zone
    End Function

    <Fact>
    Public Sub AMapWithItsZonesAndPolygonComesBackAfterReopening()
        Dim db As SQLiteService = Nothing
        Dim zone = NewZone(db)
        ' Z0 is saved after Z1 but has SortOrder 0, so it must come back first.
        db.SaveZone(New ZoneData With {.MapId = zone.MapId, .Name = "Z0", .SortOrder = 0})
        ' Disposed and reopened, so the data is read from the file and not from this instance.
        db.Dispose()
        db = New SQLiteService()
        Try
            Assert.Equal("North", db.GetMaps().Single().Name)
            Dim zones = db.GetZones(zone.MapId)
            Assert.Equal({"Z0", "Z1"}, zones.Select(Function(z) z.Name))
            ' Ids are kept, so zones(1) is the same Z1.
            Assert.Equal(zone.Id, zones(1).Id)
            Assert.Equal(Square(), zones(1).Coordinates)
        Finally
            db.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AZonesResultsComeBackWithStatusAndNotesAndSavingAgainReplacesThem()
        Dim db As SQLiteService = Nothing
        Dim zone = NewZone(db)
        Try
            db.SaveResultsForZone(zone.Id, New List(Of PlaceResult) From {New PlaceResult With {.Name = "A", .Status = "lead", .Notes = "call back"}, New PlaceResult With {.Name = "B"}})
            Dim back = db.GetZones(zone.MapId).Single().Results
            Assert.Equal({"A", "B"}, back.Select(Function(r) r.Name))
            Assert.Equal({"lead", "call back", CStr(zone.Id)}, {back(0).Status, back(0).Notes, CStr(back(0).ZoneId)})

            db.SaveResultsForZone(zone.Id, New List(Of PlaceResult) From {New PlaceResult With {.Name = "C"}})
            ' Saving Nothing leaves the earlier results in place, so C survives.
            db.SaveResultsForZone(zone.Id, Nothing)
            Assert.Equal({"C"}, db.GetZones(zone.MapId).Single().Results.Select(Function(r) r.Name))
        Finally
            db.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DeletingAMapRemovesItsZonesAndTheirResults()
        Dim db As SQLiteService = Nothing
        Dim zone = NewZone(db)
        Try
            db.SaveResultsForZone(zone.Id, New List(Of PlaceResult) From {New PlaceResult With {.Name = "A"}})
            db.DeleteMap(zone.MapId)
            Assert.Empty(db.GetMaps())
            Using cmd = db.GetConnection().CreateCommand()
                ' One scalar adds both table counts, so a leftover row in either table makes it
                ' nonzero.
                cmd.CommandText = "SELECT (SELECT COUNT(*) FROM Zones) + (SELECT COUNT(*) FROM Results)"
                Assert.Equal(0L, CLng(cmd.ExecuteScalar()))
            End Using
        Finally
            db.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AMissingSettingGivesTheDefault()
        ResetDatabase()
        Using db As New SQLiteService()
            Assert.Equal("en", db.GetSetting("language", "en"))
            db.SaveSetting("language", "fr")
            Assert.Equal("fr", db.GetSetting("language", "en"))
        End Using
    End Sub
End Class
