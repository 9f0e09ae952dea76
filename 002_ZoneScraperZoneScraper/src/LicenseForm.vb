Public Class LicenseForm
    Inherits Form

End Class
