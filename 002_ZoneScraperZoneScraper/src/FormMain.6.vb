Partial Public Class FormMain
    Inherits Form

    Private Sub SetupDrawer()
    End Sub

    Private Sub RefreshDrawerTabs()
    End Sub

    Private Sub ApplyFilter()
    End Sub

    Private Sub OpenInGoogleMaps(p As PlaceResult)
    End Sub

End Class
