''' <summary>
''' Supplies a fixed palette of ten hex colour strings; GetColor wraps any non-negative index around
''' it, so index 12 gives the third colour.
''' </summary>
Public Module ZoneColors
    ''' <summary>Standard zone color palette.</summary>
    Public ReadOnly Colors As String() = {
        "#6366f1", "#10b981", "#f59e0b", "#0ea5e9",
        "#ec4899", "#8b5cf6", "#14b8a6", "#f97316",
        "#06b6d4", "#e11d48"
    }

    Public Function GetColor(index As Integer) As String
        Return Colors(index Mod Colors.Length)
    End Function
End Module
