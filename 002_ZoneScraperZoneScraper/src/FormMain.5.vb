Imports Microsoft.Web.WebView2.Core

Partial Public Class FormMain
    Inherits Form

    Private Sub BtnAddZone_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub RefreshZoneCards()
    End Sub

    Private Sub RedrawAllZonesOnMap()
    End Sub

    Private Sub WebView_MessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
    End Sub

End Class
