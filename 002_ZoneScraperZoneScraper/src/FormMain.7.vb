Partial Public Class FormMain
    Inherits Form

    Private Sub ShowCategoryManager()
    End Sub

End Class
