Partial Class UpdateDownloadForm
    Inherits Form

    Private lblTitle   As Label
    Private lblStatus  As Label
    Private lblSpeed   As Label
    Private lblPercent As Label
    Private progressBar As ProgressBar
    Private btnCancel  As Button
    Private _timer     As Timer
End Class
