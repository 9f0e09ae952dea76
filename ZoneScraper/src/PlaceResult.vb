''' <summary>
''' Holds one scraped place's details and the zone it was assigned to, and builds two display
''' strings from them. Both read-only properties are recomputed from the current values on every
''' access, so later edits show up at once.
''' </summary>
Public Class PlaceResult
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property Category As String = ""
    Public Property CategoryDisplay As String = ""
    Public Property CategoryColor As String = ""
    Public Property CategoryIcon As String = ""
    Public Property Address As String = ""
    Public Property City As String = ""
    Public Property PostalCode As String = ""
    Public Property Phone As String = ""
    Public Property Email As String = ""
    Public Property Website As String = ""
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property OpeningHours As String = ""
    Public Property Brand As String = ""
    Public Property [Operator] As String = ""
    Public Property Notes As String = ""
    Public Property Status As String = ""
    ''' <summary>
    ''' Starts at -1 rather than 0, so an unset zone can be told apart from a zone whose id is 0.
    ''' </summary>
    Public Property ZoneId As Integer = -1
    Public Property ZoneName As String = ""
    Public Property ZoneColor As String = ""

    Public ReadOnly Property FullAddress As String
        Get
            Dim parts As New List(Of String)
            If Not String.IsNullOrWhiteSpace(Address) Then parts.Add(Address)
            If Not String.IsNullOrWhiteSpace(City) Then parts.Add(City)
            If Not String.IsNullOrWhiteSpace(PostalCode) Then parts.Add(PostalCode)
            ' Only non-blank parts are joined, so Address "1 Main St", a blank City and PostalCode
            ' "12345" give "1 Main St, 12345".
            If parts.Count > 0 Then Return String.Join(", ", parts)
            ' Coordinates are used only when both are non-zero, so a place exactly on the equator
            ' or the prime meridian gets "". Invariant culture keeps the dot as the decimal
            ' separator, so 48.85661, 2.35222 gives "(48.8566, 2.3522)".
            If Latitude <> 0 AndAlso Longitude <> 0 Then
                Return $"({Latitude.ToString("F4", Globalization.CultureInfo.InvariantCulture)}, {Longitude.ToString("F4", Globalization.CultureInfo.InvariantCulture)})"
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            ' Name wins, then Brand, then Operator. If all are blank, CategoryDisplay "Cafe" gives
            ' "Cafe (unnamed)".
            If Not String.IsNullOrWhiteSpace(Name) Then Return Name
            If Not String.IsNullOrWhiteSpace(Brand) Then Return Brand
            If Not String.IsNullOrWhiteSpace([Operator]) Then Return [Operator]
            Return $"{CategoryDisplay} (unnamed)"
        End Get
    End Property
End Class
