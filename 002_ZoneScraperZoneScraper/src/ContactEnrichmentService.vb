Imports System.Threading

Public Class ContactEnrichmentService

    Public Function EnrichContactsAsync(places As List(Of PlaceResult), token As CancellationToken, progress As Action(Of Integer, Integer)) As Task
        Return Task.CompletedTask
    End Function

    Public Function WarmUpAsync() As Task
        Return Task.CompletedTask
    End Function

End Class
