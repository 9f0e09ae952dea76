' Fills in blank street addresses, and blank city and postal code on those same places, by
' reverse-geocoding each place's coordinates with a Nominatim reverse endpoint.
' FillMissingAddressesAsync picks the places to update, then sends them in groups of 50 concurrent
' requests through one shared HttpClient and reports progress after each group.
' ReverseGeocodeAndApplyAsync changes each PlaceResult in place and ignores failures per place.
' Cancellation is checked before each group and also passed on from inside requests, so earlier
' groups keep their changes.
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class NominatimService
    ''' <summary>
    ''' The base address comes from the ZSP_NOMINATIM_URL environment variable if it is set,
    ''' otherwise from the default, and "/reverse" is appended to whichever is used.
    ''' </summary>
    Private Shared ReadOnly NOMINATIM_URL As String = If(Environment.GetEnvironmentVariable("ZSP_NOMINATIM_URL"), "https://nominatim.geo-sample.example") & "/reverse"

    ''' <summary>
    ''' Fill missing Address fields using Nominatim reverse geocoding.
    ''' Concurrency = 50.
    ''' </summary>
    Public Async Function FillMissingAddressesAsync(places As List(Of PlaceResult),
                                                    Optional cancellationToken As CancellationToken = Nothing,
                                                    Optional progressCallback As Action(Of Integer, Integer) = Nothing) As Task
        ' Only places with a blank address and both coordinates non-zero are sent, so a place
        ' lying exactly on the equator or the prime meridian is never geocoded.
        Dim placesNeedingGeo = places.Where(Function(p) String.IsNullOrWhiteSpace(p.Address) AndAlso p.Latitude <> 0 AndAlso p.Longitude <> 0).ToList()
        If placesNeedingGeo.Count = 0 Then Return

        Dim processedCount As Integer = 0
        Dim totalCount = placesNeedingGeo.Count

        ' Configure HttpClient with increased concurrency for faster processing
        Dim handler = New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
            .MaxConnectionsPerServer = 50
        }
        ' One client is used for every request; the handler passed in is disposed with it, and its
        ' 50-connection limit matches the batch size so a whole batch can be in flight at once.
        Using httpClient As New HttpClient(handler)
            ' A request that exceeds 30 seconds is cancelled by the client, but since the caller's
            ' token is not set, it lands in the general catch and that one place stays unchanged.
            httpClient.Timeout = TimeSpan.FromSeconds(30)
            httpClient.DefaultRequestHeaders.Add("User-Agent", "ZoneScraper/3.0 (Sample Delivery Co)")

            Dim batchSize = 50
            ' For example, 120 places give batches starting at 0, 50 and 100 of sizes 50, 50 and
            ' 20, reporting (50,120), (100,120) and (120,120).
            For batchStart As Integer = 0 To placesNeedingGeo.Count - 1 Step batchSize
                cancellationToken.ThrowIfCancellationRequested()

                Dim batch As List(Of PlaceResult) = placesNeedingGeo.Skip(batchStart).Take(batchSize).ToList()
                Dim geoTasks = batch.Select(Function(p) ReverseGeocodeAndApplyAsync(httpClient, p, cancellationToken)).ToArray()

                ' The next batch starts only after every request in this one has finished, so one
                ' slow request delays the batches after it.
                Await Task.WhenAll(geoTasks)

                processedCount += batch.Count
                progressCallback?.Invoke(processedCount, totalCount)
            Next
        End Using
    End Function

    Private Async Function ReverseGeocodeAndApplyAsync(client As HttpClient, place As PlaceResult, cancellationToken As CancellationToken) As Task
        Try
            ' Invariant culture keeps the decimal separator a dot; under French formatting 45.5
            ' would be written "45,5" and break the query.
            Dim reverseUrl As String = $"{NOMINATIM_URL}?format=json&lat={place.Latitude.ToString(Globalization.CultureInfo.InvariantCulture)}&lon={place.Longitude.ToString(Globalization.CultureInfo.InvariantCulture)}&zoom=18&addressdetails=1"
            Dim response As HttpResponseMessage = Await client.GetAsync(reverseUrl, cancellationToken)

            ' A non-success status leaves the place as it was, with no error raised.
            If response.IsSuccessStatusCode Then
                Dim json As String = Await response.Content.ReadAsStringAsync()
                Dim result As JObject = JObject.Parse(json)
                ' TryCast gives Nothing when "address" is missing or is not an object, which skips
                ' every update below.
                Dim address = TryCast(result("address"), JObject)

                If address IsNot Nothing Then
                    ' Parse street address
                    Dim houseNumber As String = address("house_number")?.ToString()
                    Dim road As String = address("road")?.ToString()

                    Dim addrParts As New List(Of String)()
                    If Not String.IsNullOrWhiteSpace(houseNumber) Then addrParts.Add(houseNumber)
                    If Not String.IsNullOrWhiteSpace(road) Then addrParts.Add(road)

                    ' For example "12" and "Main St" give "12 Main St"; when both are blank the
                    ' result is empty and Address stays blank.
                    Dim streetAddress As String = String.Join(" ", addrParts)
                    If Not String.IsNullOrWhiteSpace(streetAddress) Then
                        place.Address = streetAddress
                    End If

                    ' Parse city, postal code if missing
                    If String.IsNullOrWhiteSpace(place.City) Then
                        ' The first non-blank of city, town, village and municipality is used, and
                        ' only when City was blank to begin with.
                        Dim city As String = address("city")?.ToString()
                        If String.IsNullOrWhiteSpace(city) Then city = address("town")?.ToString()
                        If String.IsNullOrWhiteSpace(city) Then city = address("village")?.ToString()
                        If String.IsNullOrWhiteSpace(city) Then city = address("municipality")?.ToString()
                        If Not String.IsNullOrWhiteSpace(city) Then place.City = city
                    End If

                    If String.IsNullOrWhiteSpace(place.PostalCode) Then
                        Dim postalCode As String = address("postcode")?.ToString()
                        If Not String.IsNullOrWhiteSpace(postalCode) Then place.PostalCode = postalCode
                    End If
                End If
            End If
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            ' Rethrown so that cancellation stops Task.WhenAll and the whole fill, instead of
            ' being swallowed like other errors. A request that timed out is one failed geocode.
            Throw
        Catch
            ' One failed geocode shouldn't block export.
        End Try
    End Function
End Class
