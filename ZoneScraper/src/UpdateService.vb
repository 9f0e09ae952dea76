Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Checks a remote JSON version document against the built-in version and offers to download a
''' newer release. CheckForUpdates fetches the document through the shared HttpClient and reads its
''' version, releaseNotes and downloadUrl fields. It then asks IsNewer whether the remote version is
''' ahead of CURRENT_VERSION. If it is and a download URL is present, a Yes/No box hands the URL and
''' version to UpdateDownloadForm, shown modally. The silent flag only decides whether the
''' up-to-date notice and failure messages appear.
''' </summary>
Public Class UpdateService
    Public Const CURRENT_VERSION As String = "1.0.0"
    ''' <summary>Read once, from ZSP_UPDATE_URL when it is set.</summary>
    Private Shared ReadOnly VERSION_URL As String = If(Environment.GetEnvironmentVariable("ZSP_UPDATE_URL"), "https://updates.example/api/zsp/version.json")
    ''' <summary>
    ''' Requests time out after 10 seconds and reach the catch below.
    ''' </summary>
    Private Shared ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}

    Private Shared Function IsNewer(remote As String, local As String) As Boolean
        Try
            ' Parts compare as numbers, so "1.10.0" beats "1.9.0"; any non-numeric part, as in
            ' "1.0.0-beta", throws and counts as not newer.
            Dim r = remote.Split("."c).Select(Function(s) Integer.Parse(s)).ToArray()
            Dim l = local.Split("."c).Select(Function(s) Integer.Parse(s)).ToArray()
            For i = 0 To Math.Min(r.Length, l.Length) - 1
                If r(i) > l(i) Then Return True
                If r(i) < l(i) Then Return False
            Next
            Return r.Length > l.Length
        Catch
            Return False
        End Try
    End Function

    Public Shared Async Function CheckForUpdates(Optional silent As Boolean = True) As Task
        Try
            Dim json = Await _http.GetStringAsync(VERSION_URL)
            ' A failed request, bad status or text that is not a JSON object throws into the catch
            ' below.
            Dim obj = JObject.Parse(json)

            Dim remoteVersion = obj.Value(Of String)("version")
            ' A missing version or download URL ends quietly, even when silent is False.
            If String.IsNullOrEmpty(remoteVersion) Then Return

            If IsNewer(remoteVersion, CURRENT_VERSION) Then
                Dim notes = If(obj.Value(Of String)("releaseNotes"), "")
                Dim downloadUrl = If(obj.Value(Of String)("downloadUrl"), "")
                If String.IsNullOrEmpty(downloadUrl) Then Return

                ' Release notes, when present, go between the installed version and the prompt,
                ' with LF breaks widened to CRLF.
                Dim msg = $"Zone Scraper Pro v{remoteVersion} is available!" & vbCrLf & vbCrLf &
                          $"Installed: v{CURRENT_VERSION}" & vbCrLf & vbCrLf &
                          $"{If(notes.Length > 0, notes.Replace(vbLf, vbCrLf) & vbCrLf & vbCrLf, "")}Download and install now?"

                If MessageBox.Show(msg, "Update Available",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    Dim dlg As New UpdateDownloadForm(downloadUrl, remoteVersion)
                    ' ShowDialog blocks, so the returned Task finishes only after the download
                    ' form closes.
                    dlg.ShowDialog()
                End If
            ElseIf Not silent Then
                MessageBox.Show($"You're up to date! v{CURRENT_VERSION}",
                    "Zone Scraper Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            If Not silent Then
                MessageBox.Show("Could not check for updates." & vbCrLf & ex.Message,
                    "Update", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
    End Function
End Class
