Imports System.Threading

Public Class OverpassService

    Public Function SearchInPolygonAsync(coords As List(Of Tuple(Of Double, Double)), categories As List(Of CategoryData), token As CancellationToken) As Task(Of List(Of PlaceResult))
        Return Task.FromResult(New List(Of PlaceResult)())
    End Function

End Class
