''' <summary>
''' Starts the main form on a fresh database, checks its title ends with the trial tier, then closes
''' it.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FirstStartBeginsTheTrialAndShowsItsTierInTheTitle()
        Dim form = StartForm()
        Try
            Assert.EndsWith("Trial (14d)", form.Text)
        Finally
            Finish(form)
        End Try
    End Sub
End Class
