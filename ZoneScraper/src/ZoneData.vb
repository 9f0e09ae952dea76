''' <summary>
''' Represents one zone of a map, linked by MapId, with display settings, its place results and an
''' outline kept in two forms: Coordinates as (longitude, latitude) tuples and CoordinatesString as
''' text like "10.5,52.1;11,52.3". ParseCoordinatesString rebuilds the list from the text, skipping
''' any piece that lacks exactly two comma-separated parts, and BuildCoordinatesString writes the
''' list back; both use the invariant culture, so decimals always use a dot. Coordinates stays
''' Nothing until it is parsed or assigned, and HasPolygon needs at least three points.
''' </summary>
Public Class ZoneData
    Public Property Id As Integer
    Public Property MapId As Integer
    Public Property Name As String = ""
    Public Property Color As String = "#6366f1"
    Public Property SortOrder As Integer = 0
    Public Property IsVisible As Boolean = True
    Public Property Coordinates As List(Of Tuple(Of Double, Double))
    Public Property CoordinatesString As String = ""
    Public Property Results As List(Of PlaceResult) = New List(Of PlaceResult)
    Public Property AreaKm2 As Double = 0

    Public ReadOnly Property HasPolygon As Boolean
        Get
            Return Coordinates IsNot Nothing AndAlso Coordinates.Count >= 3
        End Get
    End Property

    Public Sub ParseCoordinatesString()
        Coordinates = New List(Of Tuple(Of Double, Double))()
        If String.IsNullOrWhiteSpace(CoordinatesString) Then Return
        For Each pair In CoordinatesString.Split(";"c)
            Dim parts = pair.Split(","c)
            If parts.Length = 2 Then
                Dim lng = Double.Parse(parts(0), Globalization.CultureInfo.InvariantCulture)
                Dim lat = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
                Coordinates.Add(Tuple.Create(lng, lat))
            End If
        Next
    End Sub

    Public Sub BuildCoordinatesString()
        If Coordinates Is Nothing OrElse Coordinates.Count = 0 Then
            CoordinatesString = ""
            Return
        End If
        CoordinatesString = String.Join(";", Coordinates.Select(Function(c) $"{c.Item1.ToString(Globalization.CultureInfo.InvariantCulture)},{c.Item2.ToString(Globalization.CultureInfo.InvariantCulture)}"))
    End Sub
End Class
