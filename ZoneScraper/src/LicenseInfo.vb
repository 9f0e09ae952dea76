''' <summary>
''' Holds a license record and derives its status from the tier and two dates: paid tiers are valid
''' until ExpiresAt passes, while the Free tier is valid only during a fourteen-day trial counted
''' from TrialStarted.
''' </summary>
Public Class LicenseInfo
    Public Property Key As String = ""
    Public Property Email As String = ""
    Public Property Name As String = ""
    Public Property Tier As LicenseTier = LicenseTier.Free
    Public Property ExpiresAt As Date = Date.MaxValue
    Public Property TrialStarted As Date = Date.MinValue
    Public Property MachineId As String = ""

    Public ReadOnly Property IsTrialActive As Boolean
        Get
            ' A TrialStarted still at Date.MinValue means no trial was begun, so the trial is
            ' inactive.
            If Tier = LicenseTier.Free AndAlso TrialStarted > Date.MinValue Then
                Return Date.Now < TrialStarted.AddDays(14)
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property TrialDaysLeft As Integer
        Get
            ' Days truncates, so a trial started 3.5 days ago gives 14 - 3 = 11 days left.
            If IsTrialActive Then Return Math.Max(0, 14 - (Date.Now - TrialStarted).Days)
            Return 0
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return (Tier <> LicenseTier.Free AndAlso Not IsExpired) OrElse IsTrialActive
        End Get
    End Property

    Public ReadOnly Property IsExpired As Boolean
        Get
            ' Free never expires, and the default ExpiresAt of Date.MaxValue keeps a paid license
            ' unexpired until a real date is set.
            Return Tier <> LicenseTier.Free AndAlso Date.Now > ExpiresAt
        End Get
    End Property

    Public ReadOnly Property DisplayTier As String
        Get
            Select Case Tier
                Case LicenseTier.Pro : Return "Pro"
                Case LicenseTier.Business : Return "Business"
                Case LicenseTier.Enterprise : Return "Enterprise"
                Case Else
                    If IsTrialActive Then Return $"Trial ({TrialDaysLeft}d)"
                    Return "Free"
            End Select
        End Get
    End Property
End Class
