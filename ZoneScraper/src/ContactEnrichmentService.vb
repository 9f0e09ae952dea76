Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Fills blank e-mail and phone fields of places from their own websites (licence feature
''' "enrichment"). Fields that already hold a value are never changed.
''' </summary>
Public Class ContactEnrichmentService
    Private ReadOnly _lock As New Object()
    Private _http As HttpClient
    Private _mailtoRx, _emailRx, _telRx As Regex

    ''' <summary>Builds the client and the patterns ahead of the first search; calls no server.</summary>
    Public Function WarmUpAsync() As Task
        Prepare()
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Visits the website of each place that has one and lacks an e-mail or a phone, one place at a
    ''' time; progress(done, total) after each. A site that fails is skipped.
    ''' </summary>
    Public Async Function EnrichContactsAsync(places As List(Of PlaceResult), token As CancellationToken, progress As Action(Of Integer, Integer)) As Task
        If Not LicenseService.HasFeature("enrichment") Then Return
        Dim todo = places.Where(Function(p) Not String.IsNullOrWhiteSpace(p.Website) AndAlso
                                            (String.IsNullOrWhiteSpace(p.Email) OrElse String.IsNullOrWhiteSpace(p.Phone))).ToList()
        Prepare()
        For i = 0 To todo.Count - 1
            token.ThrowIfCancellationRequested()
            Dim place = todo(i)
            Try
                Using response = Await _http.GetAsync(place.Website, token)
                    response.EnsureSuccessStatusCode()
                    Dim html = Await response.Content.ReadAsStringAsync()
                    If String.IsNullOrWhiteSpace(place.Email) Then
                        Dim m = _mailtoRx.Match(html)
                        If Not m.Success Then m = _emailRx.Match(html)
                        If m.Success Then place.Email = Uri.UnescapeDataString(m.Groups(1).Value).Trim()
                    End If
                    If String.IsNullOrWhiteSpace(place.Phone) Then
                        Dim m = _telRx.Match(html)
                        If m.Success Then place.Phone = Uri.UnescapeDataString(m.Groups(1).Value).Trim()
                    End If
                End Using
            Catch ex As OperationCanceledException When token.IsCancellationRequested
                Throw
            Catch
                ' An unreachable or broken site leaves the place as it was.
            End Try
            progress?.Invoke(i + 1, todo.Count)
        Next
    End Function

    Private Sub Prepare()
        SyncLock _lock
            If _http IsNot Nothing Then Return
            _mailtoRx = New Regex("mailto:([^""'?>\s]+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            _emailRx = New Regex("([A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,})", RegexOptions.Compiled)
            _telRx = New Regex("href\s*=\s*[""']tel:([^""']+)[""']", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Dim http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
            http.DefaultRequestHeaders.Add("User-Agent", "ZoneScraper/3.0")
            _http = http
        End SyncLock
    End Sub
End Class
