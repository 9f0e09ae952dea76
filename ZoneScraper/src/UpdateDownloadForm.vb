Imports System.Net.Http
Imports System.IO

''' <summary>
''' Dark-themed download progress dialog that downloads the portable zip on a background thread.
''' Shows real-time progress with MB downloaded, percentage, and speed.
''' On completion, prompts: extract now (via ZspUpdater.exe) or manually via Explorer.
''' </summary>
Public Class UpdateDownloadForm

    ' ── theme colours ──
    Private Shared ReadOnly ColBg     As Color = Color.FromArgb(11, 15, 25)
    ''' <summary>
    ''' Card colour for the Cancel button; the other shared colours are the text, muted, accent and
    ''' success shades used by the labels and the completion states.
    ''' </summary>
    Private Shared ReadOnly ColCard   As Color = Color.FromArgb(26, 32, 50)
    Private Shared ReadOnly ColText   As Color = Color.FromArgb(226, 232, 240)
    Private Shared ReadOnly ColMuted  As Color = Color.FromArgb(148, 163, 184)
    Private Shared ReadOnly ColAccent As Color = Color.FromArgb(99, 102, 241)
    Private Shared ReadOnly ColGreen  As Color = Color.FromArgb(16, 185, 129)

    Private _url       As String
    Private _version   As String
    ''' <summary>
    ''' Set on the UI thread by Cancel or by any close before completion; DoDownload checks it
    ''' before each read and then deletes the partial file and stops without reporting anything.
    ''' </summary>
    Private _cancelled As Boolean = False
    ''' <summary>
    ''' Filled in by the constructor before the download starts, so DoDownload and the completion
    ''' branches all use the same final path.
    ''' </summary>
    Private _tempFile  As String = ""

    ' Shared state (written by bg thread, read by UI timer)
    Private _downloadDone  As Boolean = False
    ''' <summary>
    ''' _downloadDone is the hand-off flag: DoDownload sets it only after the file is finished or an
    ''' error message is stored, and OnTimerTick acts on the outcome only once it sees it set; done
    ''' with an empty _downloadError means success.
    ''' </summary>
    Private _downloadError As String  = ""
    ''' <summary>
    ''' Whole-number percentage from 0 to 100; it stays 0 while the server sends no Content-Length.
    ''' </summary>
    Private _pct           As Integer = 0
    Private _statusText    As String  = "Connecting..."
    Private _speedText     As String  = ""

    ''' <param name="downloadUrl">Full URL to the portable zip asset.</param>
    ''' <param name="version">Version string to show (without leading "v").</param>
    Public Sub New(downloadUrl As String, version As String)
        _url    = downloadUrl
        _version = version
        ' The controls and timer are built before the download starts, so they exist by the time
        ' the first progress values are written.
        InitDialog()
        ' The temp name keeps the URL's extension, so a URL ending in .zip gives
        ' ZoneScraperPro_Update.zip in the temp folder; a later run reuses that name and
        ' FileMode.Create overwrites it.
        _tempFile = Path.Combine(Path.GetTempPath(),
                                 "ZoneScraperPro_Update" & Path.GetExtension(_url))
        ' The task is not awaited or kept: DoDownload runs off the UI thread and reaches the
        ' dialog only through the shared fields, and the constructor returns at once.
        Task.Run(AddressOf DoDownload)
    End Sub

    ' ─────────────────────────────────────────────────────────────────────
    '  UI construction
    ' ─────────────────────────────────────────────────────────────────────
    Private Sub InitDialog()
        Text            = "Downloading Update..."
        Size            = New Size(460, 220)
        StartPosition   = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox     = False
        MinimizeBox     = False
        BackColor       = ColBg
        ForeColor       = ColText
        Font            = New Font("Segoe UI", 9.5F)
        ShowInTaskbar   = True
        ' TopMost keeps the progress dialog above the main window while the download runs.
        TopMost         = True

        ' ── Title ──────────────────────────────────────────────────────
        lblTitle = New Label With {
            .Text      = $"Downloading Zone Scraper Pro v{_version}...",
            .Location  = New Point(20, 18),
            .AutoSize  = True,
            .Font      = New Font("Segoe UI", 11F, FontStyle.Bold),
            .ForeColor = ColAccent
        }
        Controls.Add(lblTitle)

        ' ── Progress bar ────────────────────────────────────────────────
        progressBar = New ProgressBar With {
            .Location  = New Point(20, 56),
            .Size      = New Size(400, 28),
            .Minimum   = 0,
            .Maximum   = 100,
            .Style     = ProgressBarStyle.Continuous
        }
        Controls.Add(progressBar)

        ' ── Percentage label (right of bar) ────────────────────────────
        lblPercent = New Label With {
            .Text      = "0%",
            .Location  = New Point(365, 88),
            .AutoSize  = True,
            .Font      = New Font("Segoe UI", 9F, FontStyle.Bold),
            .ForeColor = ColText
        }
        Controls.Add(lblPercent)

        ' ── Status label ────────────────────────────────────────────────
        lblStatus = New Label With {
            .Text      = "Connecting...",
            .Location  = New Point(20, 90),
            .AutoSize  = True,
            .Font      = New Font("Segoe UI", 9F),
            .ForeColor = ColMuted
        }
        Controls.Add(lblStatus)

        ' ── Speed label ─────────────────────────────────────────────────
        lblSpeed = New Label With {
            .Text      = "",
            .Location  = New Point(20, 112),
            .AutoSize  = True,
            .Font      = New Font("Consolas", 8.5F),
            .ForeColor = ColMuted
        }
        Controls.Add(lblSpeed)

        ' ── Cancel button ───────────────────────────────────────────────
        btnCancel = New Button With {
            .Text      = "Cancel",
            .Location  = New Point(330, 138),
            .Size      = New Size(90, 30),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = ColCard,
            .ForeColor  = ColMuted,
            .Cursor    = Cursors.Hand
        }
        btnCancel.FlatAppearance.BorderColor        = Color.FromArgb(40, 48, 72)
        ' Before completion a click raises _cancelled as well as closing; after completion the
        ' button reads Close and only closes the dialog.
        AddHandler btnCancel.Click, _
            Sub(s, e)
                If _downloadDone Then
                    Close()
                Else
                    _cancelled = True
                    Close()
                End If
            End Sub
        Controls.Add(btnCancel)

        ' ── Refresh timer (UI reads _pct / _statusText / _speedText) ───
        _timer = New Timer With {.Interval = 100}
        ' The 100 ms tick polls the fields DoDownload writes; it runs on the UI thread, so the
        ' controls are updated only here and never from the download thread.
        AddHandler _timer.Tick, AddressOf OnTimerTick
        _timer.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _timer.Stop()
        ' Any close while the download is still running, including the title-bar button, counts as
        ' a cancel, so the loop stops and removes the partial file.
        If Not _downloadDone Then _cancelled = True
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs)
        ' Math.Min keeps the value within the bar's Maximum of 100; the shown figures can lag the
        ' download by up to one sampling interval plus one tick.
        progressBar.Value = Math.Min(_pct, 100)
        lblPercent.Text   = _pct.ToString() & "%"
        lblStatus.Text    = _statusText
        lblSpeed.Text     = _speedText

        ' The timer is stopped first so the completion branch and its modal prompts run only once,
        ' even though a message box keeps pumping messages while it is open.
        If _downloadDone Then
            _timer.Stop()
            ' Forced to 100 because the last progress sample may have been taken before the final
            ' bytes arrived.
            progressBar.Value = 100
            lblPercent.Text   = "100%"

            ' A non-empty error message is the only failure signal; a cancel never reaches here
            ' because DoDownload leaves _downloadDone false when _cancelled is set.
            If Not String.IsNullOrEmpty(_downloadError) Then
                ' ── Failure ─────────────────────────────────────────────
                lblStatus.Text       = "Download failed: " & _downloadError
                lblStatus.ForeColor  = Color.FromArgb(239, 68, 68)
                lblTitle.Text        = "Download failed"
                lblTitle.ForeColor   = Color.FromArgb(239, 68, 68)
                ' The Click handler checks _downloadDone first, so from now on the button only
                ' closes.
                btnCancel.Text       = "Close"
            Else
                ' ── Success ─────────────────────────────────────────────
                lblStatus.Text       = "Download complete!"
                lblStatus.ForeColor  = ColGreen
                lblTitle.Text        = "Update downloaded!"
                lblTitle.ForeColor   = ColGreen
                btnCancel.Text       = "Close"

                ' Check for ZspUpdater.exe beside the app directory
                Dim appDir   As String = AppDomain.CurrentDomain.BaseDirectory
                ' The updater is looked for in the application's base directory, where the running
                ' executable lives.
                Dim updater  As String = Path.Combine(appDir, "ZspUpdater.exe")

                If File.Exists(updater) Then
                    Dim answer = MessageBox.Show(Me,
                        "Update downloaded! Install now?" & vbCrLf & vbCrLf &
                        "Zone Scraper Pro will close, update its files, and relaunch automatically.",
                        "Install Update",
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question)

                    ' The updater gets three quoted arguments: the downloaded file, the app folder
                    ' and the executable name. The trailing separator is trimmed because a
                    ' backslash right before a closing quote would be read as escaping it.
                    If answer = DialogResult.Yes Then
                        ' Launch updater and exit
                        Dim si As New ProcessStartInfo(updater,
                            $"""{_tempFile}"" ""{appDir.TrimEnd(Path.DirectorySeparatorChar)}"" ""ZoneScraper.exe""")
                        si.UseShellExecute = True
                        Process.Start(si)
                        ' Exit the entire application so files are unlocked
                        Environment.Exit(0)
                        Return
                    Else
                        ' Show in Explorer for manual extraction
                        Dim psi As New ProcessStartInfo("explorer.exe", $"/select,{_tempFile}")
                        ' The /select, switch opens Explorer with the downloaded file highlighted
                        ' in its folder.
                        psi.UseShellExecute = True
                        Try
                            Process.Start(psi)
                        Catch ex As ComponentModel.Win32Exception
                            ' No Explorer (Mono on Linux): say where the zip is instead.
                            MessageBox.Show(Me, "Please extract manually:" & vbCrLf & _tempFile, "Update Downloaded",
                                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End Try
                        Close()
                        ' Return skips the no-updater fallback below, which runs only when
                        ' File.Exists was false.
                        Return
                    End If
                End If

                ' No updater — fallback: prompt for manual extraction
                MessageBox.Show(Me,
                    "Download complete!" & vbCrLf & vbCrLf &
                    "ZspUpdater.exe not found. Please extract manually:" & vbCrLf &
                    _tempFile,
                    "Update Downloaded",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

                ' The same /select launch as the declined-install branch, made after the user
                ' dismisses the message that already listed the path.
                Dim psiManual As New ProcessStartInfo("explorer.exe", $"/select,{_tempFile}")
                psiManual.UseShellExecute = True
                Try
                    Process.Start(psiManual)
                Catch ex As ComponentModel.Win32Exception
                    ' No Explorer (Mono on Linux): the message above gave the path.
                End Try
                ' Closing here sets no cancel, because _downloadDone is already true when
                ' OnFormClosed runs.
                Close()
            End If
        End If
    End Sub

    ' ─────────────────────────────────────────────────────────────────────
    '  Speed formatting helper (shared, no state)
    ' ─────────────────────────────────────────────────────────────────────
    Private Shared Function FormatSpeed(bytesPerSec As Double) As String
        ' Thresholds are binary: 1,048,576 bytes per second is 1 MB/s. For example, 1,572,864 B/s
        ' gives "1.5 MB/s", 51,200 gives "50 KB/s" and 800 gives "800 B/s".
        If bytesPerSec >= 1_048_576 Then
            Return $"{bytesPerSec / 1_048_576.0:F1} MB/s"
        ElseIf bytesPerSec >= 1024 Then
            Return $"{bytesPerSec / 1024.0:F0} KB/s"
        Else
            Return $"{bytesPerSec:F0} B/s"
        End If
    End Function

    ' ─────────────────────────────────────────────────────────────────────
    '  Background download (writes only to shared state variables)
    ' ─────────────────────────────────────────────────────────────────────
    Private Async Sub DoDownload()
        ' Every failure, including a bad HTTP status, a timeout or a file error, ends in the Catch
        ' below rather than escaping the Async Sub.
        Try
            Using http = New HttpClient()
                ' Raised from HttpClient's default of 100 seconds, so a large file over a slow
                ' link is less likely to be cut off.
                http.Timeout = TimeSpan.FromMinutes(10)

                ' Stream response so we can track progress
                Using response = Await http.GetAsync(_url, HttpCompletionOption.ResponseHeadersRead)
                    ' A non-success status throws here, so an error page is never written to the
                    ' temp file.
                    response.EnsureSuccessStatusCode()

                    Dim contentLength = response.Content.Headers.ContentLength
                    ' When the server omits Content-Length, totalMB is 0, so the status reads like
                    ' "3.2 MB / 0.0 MB" while the percentage stays 0.
                    Dim totalMB    As Double = If(contentLength.HasValue, contentLength.Value / 1024.0 / 1024.0, 0)

                    Using stream As Stream = Await response.Content.ReadAsStreamAsync()
                        ' A 64 KB buffer with async I/O; FileShare.None keeps other processes from
                        ' opening the file mid-download, and FileMode.Create truncates any
                        ' leftover file.
                        Using fileStream = New FileStream(_tempFile, FileMode.Create, FileAccess.Write, FileShare.None, 65536, True)
                            ' New Byte(65535) gives an upper bound of 65535, which is 65,536
                            ' bytes, matching the file stream's buffer size.
                            Dim buffer      As Byte() = New Byte(65535) {}
                            Dim totalRead   As Long   = 0
                            Dim bytesRead   As Integer
                            Dim lastSample  As DateTime = DateTime.Now
                            ' lastSample and lastSampled hold the time and byte count of the
                            ' previous progress sample, so the speed covers only the bytes read
                            ' since then.
                            Dim lastSampled As Long    = 0

                            Do
                                ' Check cancellation between reads
                                If _cancelled Then
                                    ' Closed first: the file is open for writing and can't be deleted until then.
                                    fileStream.Close()
                                    ' Delete failures are ignored; the Return leaves _downloadDone
                                    ' false, so the timer never shows a result for a cancelled
                                    ' download.
                                    Try : File.Delete(_tempFile) : Catch : End Try
                                    Return
                                End If

                                bytesRead = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                ' ReadAsync returns 0 only at the end of the stream, which ends
                                ' the loop normally.
                                If bytesRead = 0 Then Exit Do

                                Await fileStream.WriteAsync(buffer, 0, bytesRead)
                                totalRead += bytesRead

                                ' Update progress every ~150 ms
                                Dim elapsed = (DateTime.Now - lastSample).TotalMilliseconds
                                ' Progress is written at most about every 150 ms rather than after
                                ' every chunk; if 2,097,152 bytes arrived over 0.5 s since the
                                ' last sample, the speed is 4,194,304 B/s, shown as "4.0 MB/s".
                                If elapsed > 150 Then
                                    ' secs is taken from a fresh clock reading, so it can be
                                    ' slightly larger than elapsed; the secs > 0 check guards the
                                    ' division.
                                    Dim secs  = (DateTime.Now - lastSample).TotalSeconds
                                    Dim speed = If(secs > 0, (totalRead - lastSampled) / secs, 0)

                                    ' With Long operands VB's / yields a Double that CInt rounds:
                                    ' 5,242,880 of 20,971,520 bytes gives 25, and 1,000 of 3,000
                                    ' gives 33.33, rounded to 33.
                                    _pct = If(contentLength.HasValue AndAlso contentLength.Value > 0,
                                              CInt(totalRead * 100L / contentLength.Value),
                                              0)

                                    ' For example, 5,242,880 bytes read of a 20,971,520-byte file
                                    ' shows "5.0 MB / 20.0 MB".
                                    _statusText = $"{totalRead / 1024.0 / 1024.0:F1} MB / {totalMB:F1} MB"
                                    _speedText  = FormatSpeed(speed)

                                    ' The next interval starts from this point, so bytes read
                                    ' while the fields were being written count toward the next
                                    ' speed sample.
                                    lastSample  = DateTime.Now
                                    lastSampled = totalRead
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            End Using

            ' Reached only after every Using block has closed, so the file is flushed and released
            ' before the timer hands it to the updater or Explorer.
            _pct            = 100
            _downloadDone   = True

        Catch ex As Exception
            ' Errors after a cancel are not stored, because the dialog is already closing and
            ' nothing would show them.
            If Not _cancelled Then
                _downloadError  = ex.Message
                _downloadDone   = True
            End If
        End Try
    End Sub
End Class
