''' <summary>
''' Dark modal licence dialog: shows the current licence from LicenseService.Current, activates a
''' key (closing with DialogResult.OK on success) and deactivates a stored one. French or English
''' as Loc.Language says; the messages of LicenseService are shown as they come.
''' </summary>
Public Class LicenseForm
    Inherits Form

    ' ── theme colours (as UpdateDownloadForm) ──
    Private Shared ReadOnly ColBg     As Color = Color.FromArgb(11, 15, 25)
    ''' <summary>
    ''' ColCard is the fill of the text boxes and of the Deactivate and Close buttons. ColBorder
    ''' frames every button whose fill is not ColAccent (see MakeButton).
    ''' </summary>
    Private Shared ReadOnly ColCard   As Color = Color.FromArgb(26, 32, 50)
    Private Shared ReadOnly ColBorder As Color = Color.FromArgb(40, 48, 72)
    Private Shared ReadOnly ColText   As Color = Color.FromArgb(226, 232, 240)
    Private Shared ReadOnly ColMuted  As Color = Color.FromArgb(148, 163, 184)
    Private Shared ReadOnly ColAccent As Color = Color.FromArgb(99, 102, 241)
    Private Shared ReadOnly ColGreen  As Color = Color.FromArgb(16, 185, 129)
    Private Shared ReadOnly ColRed    As Color = Color.FromArgb(239, 68, 68)

    ''' <summary>
    ''' InitDialog creates these controls once. After that, RefreshState and ShowResult only rewrite
    ''' their text, colour and visibility.
    ''' </summary>
    Private lblTier, lblDetail, lblMachine, lblMessage As Label
    Private txtKey, txtEmail, txtName As TextBox
    Private btnActivate, btnDeactivate, btnClose As Button

    Public Sub New()
        InitDialog()
        ' RefreshState reads lblTier, lblDetail, lblMachine and btnDeactivate, which exist only
        ' after InitDialog has run, so these two calls must stay in this order.
        RefreshState()
    End Sub

    ''' <summary>
    ''' Picks one of two inline strings rather than a Loc key. Only the exact value "fr" gives
    ''' French; any other language gives English.
    ''' </summary>
    Private Shared Function Fr(french As String, english As String) As String
        Return If(Loc.Language = "fr", french, english)
    End Function

    ' ─────────────────────────────────────────────────────────────────────
    '  UI construction
    ' ─────────────────────────────────────────────────────────────────────
    Private Sub InitDialog()
        Text            = "Zone Scraper Pro — " & Fr("Licence", "License")
        ' The layout is in fixed pixels: captions at x 20, boxes at x 140 and 310 wide, the
        ' message at y 238 and buttons at y 284 and 30 high. That leaves 330 − 314 = 16 pixels
        ' below the buttons, so moving a control means rechecking this size.
        ClientSize      = New Size(470, 330)
        StartPosition   = FormStartPosition.CenterScreen
        ' A fixed border with no maximize or minimize box keeps the user from resizing away that
        ' fixed layout.
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox     = False
        MinimizeBox     = False
        BackColor       = ColBg
        ForeColor       = ColText
        Font            = New Font("Segoe UI", 9.5F)
        ShowInTaskbar   = True

        Controls.Add(New Label With {
            .Text      = Fr("Licence Zone Scraper Pro", "Zone Scraper Pro License"),
            .Location  = New Point(20, 18),
            .AutoSize  = True,
            .Font      = New Font("Segoe UI", 11F, FontStyle.Bold),
            .ForeColor = ColAccent
        })

        ' ── Current state ──────────────────────────────────────────────
        lblTier = New Label With {.Location = New Point(20, 52), .AutoSize = True, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)}
        ' Only position and style are set here. RefreshState fills in the text of this label and
        ' of lblTier, and lblTier's colour.
        lblDetail = New Label With {.Location = New Point(20, 76), .AutoSize = True, .ForeColor = ColMuted}
        lblMachine = New Label With {.Location = New Point(20, 100), .AutoSize = True, .Font = New Font("Consolas", 8.5F), .ForeColor = ColMuted}
        Controls.AddRange({lblTier, lblDetail, lblMachine})

        ' ── Key, e-mail, name ──────────────────────────────────────────
        txtKey = AddField(Fr("Clé de licence", "License key"), 136)
        ' Rows are 34 pixels apart (136, 170, 204), and AddField places each caption 3 pixels
        ' lower than its box so the texts line up.
        txtEmail = AddField("E-mail", 170)
        txtName = AddField(Fr("Nom", "Name"), 204)

        ' A fixed 430 × 36 size, rather than AutoSize, lets a long message from LicenseService
        ' wrap onto a second line instead of running past the form's edge.
        lblMessage = New Label With {.Location = New Point(20, 238), .Size = New Size(430, 36), .ForeColor = ColMuted}
        Controls.Add(lblMessage)

        ' ── Buttons ────────────────────────────────────────────────────
        btnActivate = MakeButton(Fr("Activer", "Activate"), 20, ColAccent, Color.White)
        ' Deactivate sits between the other two buttons, and RefreshState hides it whenever no key
        ' is stored.
        btnDeactivate = MakeButton(Fr("Désactiver", "Deactivate"), 140, ColCard, ColRed)
        btnClose = MakeButton(Fr("Fermer", "Close"), 350, ColCard, ColMuted)
        AddHandler btnActivate.Click, AddressOf BtnActivate_Click
        AddHandler btnDeactivate.Click, AddressOf BtnDeactivate_Click
        ' Closing without setting DialogResult leaves a ShowDialog caller with Cancel, so only a
        ' successful activation reports OK.
        AddHandler btnClose.Click, Sub(s, e) Close()
        ' Enter in any text box runs Activate and Escape runs Close, as if the button were
        ' clicked.
        AcceptButton = btnActivate
        CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' The caption label is not kept because its text never changes. The box is returned so the
    ''' caller can read its text later.
    ''' </summary>
    Private Function AddField(caption As String, y As Integer) As TextBox
        Controls.Add(New Label With {.Text = caption, .Location = New Point(20, y + 3), .AutoSize = True, .ForeColor = ColMuted})
        Dim box As New TextBox With {
            .Location    = New Point(140, y),
            .Width       = 310,
            .BackColor   = ColCard,
            .ForeColor   = ColText,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Controls.Add(box)
        Return box
    End Function

    Private Function MakeButton(caption As String, x As Integer, bg As Color, fg As Color) As Button
        Dim b As New Button With {
            .Text      = caption,
            .Location  = New Point(x, 284),
            .Size      = New Size(110, 30),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = bg,
            .ForeColor = fg,
            .Cursor    = Cursors.Hand
        }
        ' The accent button gets a border of its own colour, so its edge disappears, while the
        ' others are outlined with ColBorder.
        b.FlatAppearance.BorderColor = If(bg = ColAccent, ColAccent, ColBorder)
        Controls.Add(b)
        Return b
    End Function

    ''' <summary>Shows the tier, the trial days left or the expiry date, and the machine id; the
    ''' deactivate button only while a key is stored.</summary>
    Private Sub RefreshState()
        ' Current is read again on each call, so after an activation or deactivation the labels
        ' show the licence as LicenseService now holds it.
        Dim lic = LicenseService.Current
        lblTier.Text = Fr("Licence actuelle : ", "Current license: ") & lic.DisplayTier
        lblTier.ForeColor = If(lic.IsValid, ColGreen, ColRed)
        ' Branch order matters. An active trial is shown first, then a Free tier is read as an
        ' ended trial, and Date.MaxValue marks a licence with no expiry, which must be tested
        ' before a date is formatted.
        If lic.IsTrialActive Then
            lblDetail.Text = Fr($"Essai : {lic.TrialDaysLeft} jours restants", $"Trial: {lic.TrialDaysLeft} days left")
        ElseIf lic.Tier = LicenseTier.Free Then
            lblDetail.Text = Fr("Essai terminé : les fonctions payantes sont fermées.", "Trial ended: the paid features are closed.")
        ElseIf lic.ExpiresAt = Date.MaxValue Then
            lblDetail.Text = Fr("Sans date d'expiration", "No expiry date")
        Else
            lblDetail.Text = If(lic.IsExpired, Fr("Expirée le ", "Expired on "), Fr("Expire le ", "Expires on ")) &
                             lic.ExpiresAt.ToString("yyyy-MM-dd")
        End If
        lblMachine.Text = Fr("ID machine : ", "Machine ID: ") & lic.MachineId
        ' A key that is Nothing or empty hides Deactivate, since there is nothing stored to
        ' release.
        btnDeactivate.Visible = Not String.IsNullOrEmpty(lic.Key)
    End Sub

    ''' <summary>
    ''' Item1 is the success flag and picks green or red; Item2 is LicenseService's message, shown
    ''' unchanged.
    ''' </summary>
    Private Sub ShowResult(result As Tuple(Of Boolean, String))
        lblMessage.Text = result.Item2
        lblMessage.ForeColor = If(result.Item1, ColGreen, ColRed)
    End Sub

    ''' <summary>
    ''' The button stays disabled during the await, so another click or Enter cannot start a second
    ''' activation while one is pending.
    ''' </summary>
    Private Async Sub BtnActivate_Click(sender As Object, e As EventArgs)
        btnActivate.Enabled = False
        Dim result = Await LicenseService.ActivateAsync(txtKey.Text, txtEmail.Text, txtName.Text)
        btnActivate.Enabled = True
        ShowResult(result)
        RefreshState()
        If result.Item1 Then
            ' The box is shown before DialogResult is set, because setting DialogResult on a modal
            ' form closes it.
            MessageBox.Show(Me, result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
        End If
    End Sub

    Private Async Sub BtnDeactivate_Click(sender As Object, e As EventArgs)
        ' Like activation, the button is disabled until the call returns. RefreshState afterwards
        ' hides it if the key is no longer stored.
        btnDeactivate.Enabled = False
        Dim result = Await LicenseService.DeactivateAsync()
        btnDeactivate.Enabled = True
        ShowResult(result)
        RefreshState()
    End Sub
End Class
