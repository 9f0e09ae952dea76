''' <summary>
''' Checks the licence flow as FormMain meets it. A first start runs the trial with every paid
''' feature. A start after the trial has been moved fifteen days back opens the licence dialog and
''' falls to the free tier. Activation refuses a malformed key before asking any server. ExpireTrial
''' rewrites TrialStarted in the License table and then calls Init again, because the service keeps
''' the current licence in memory. ActivateInDialog raises the top-bar button's click, while a timer
''' fills in and submits the dialog once it appears and reads its message before closing it.
''' </summary>
Public Class LicenseTests
    ''' <summary>Moves the trial's start 15 days back and reads the licence again.</summary>
    Private Shared Sub ExpireTrial(db As SQLiteService)
        Using cmd = db.GetConnection().CreateCommand()
            cmd.CommandText = "UPDATE License SET TrialStarted=@t"
            ' Fifteen days back puts the start past the fourteen-day trial shown in the window
            ' caption as Trial (14d).
            cmd.Parameters.AddWithValue("@t", Date.Now.AddDays(-15).ToString("o"))
            cmd.ExecuteNonQuery()
        End Using
        ' Without Init the licence held in memory would still show the trial.
        LicenseService.Init(db)
    End Sub

    ''' <summary>Opens the licence dialog with the top-bar button, types the key, clicks Activate
    ''' and gives back the message the dialog shows.</summary>
    Private Shared Function ActivateInDialog(form As FormMain, key As String) As String
        Dim shown As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dlg = Application.OpenForms.OfType(Of LicenseForm)().FirstOrDefault()
                                   If dlg Is Nothing Then Return
                                   ' Stopped as soon as the dialog is found, so the key is typed
                                   ' and submitted only once.
                                   timer.Stop()
                                   Try
                                       GetField(Of TextBox)(dlg, "txtKey").Text = key
                                       GetField(Of Button)(dlg, "btnActivate").PerformClick()
                                       shown = GetField(Of Label)(dlg, "lblMessage").Text
                                   Finally
                                       ' Closing in Finally lets the modal click below return even
                                       ' when a field lookup throws.
                                       dlg.Close()
                                   End Try
                               End Sub
        timer.Start()
        ' PerformClick does nothing on a form never shown, so the click is raised directly.
        CallPrivate(GetField(Of Button)(form, "btnLicense"), "OnClick", EventArgs.Empty)
        ' Disposed once the dialog has closed, so no tick reaches the next test.
        timer.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub FirstStartOpensThePaidFeaturesForTheTrial()
        Dim form = StartForm()
        Try
            Assert.True(LicenseService.Current.IsTrialActive)
            ' Each feature name is passed as the assertion message, so a failure names the missing
            ' feature.
            For Each feature In {"export", "csv", "stats", "enrichment", "unlimited_zones"}
                Assert.True(LicenseService.HasFeature(feature), feature)
            Next
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub StartWithExpiredTrialOpensTheDialogAndLeavesTheFreeTier()
        ResetDatabase()
        Using db As New SQLiteService()
            LicenseService.Init(db)
            ExpireTrial(db)
        End Using
        Dim form As FormMain = Nothing
        ' The dialog opens during startup, so StartForm runs inside DismissDialogs, which returns
        ' the dialogs it dismissed.
        Dim seen = DismissDialogs(Sub() form = StartForm(fresh:=False))
        Try
            Assert.Contains(seen, Function(s) s.StartsWith("Zone Scraper Pro — License |"))
            Dim lic = LicenseService.Current
            Assert.Equal(LicenseTier.Free, lic.Tier)
            Assert.False(lic.IsValid)
            Assert.False(LicenseService.HasFeature("export"))
            ' The window caption ends with the tier name.
            Assert.EndsWith("Free", form.Text)
        Finally
            Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ActivationRejectsAMalformedKeyAndTheServerRefusesAWellFormedOne()
        Dim form = StartForm()
        Try
            Dim before = LicenseService.Current
            ' The refusing server would answer "Connection error: ...", so this message shows it was not asked.
            Assert.Equal("Invalid key format.", ActivateInDialog(form, "ABCD-1234"))
            ' A well-formed key is sent to the server, and its refusal comes back as a connection
            ' error.
            Assert.StartsWith("Connection error", ActivateInDialog(form, "ZSPPRO-AAAA-BBBB"))
            ' The failed activations leave the licence untouched: the same instance, no key, and
            ' the trial still in the caption.
            Assert.Same(before, LicenseService.Current)
            Assert.Equal("", LicenseService.Current.Key)
            Assert.EndsWith("Trial (14d)", form.Text)
        Finally
            Finish(form)
        End Try
    End Sub
End Class
