''' <summary>
''' A map record with id, name and timestamps that default to local construction time; ToString
''' returns the name.
''' </summary>
Public Class MapData
    Public Property Id As Integer
    Public Property Name As String = ""
    Public Property CreatedAt As DateTime = DateTime.Now
    Public Property UpdatedAt As DateTime = DateTime.Now

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
