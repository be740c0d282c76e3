''' <summary>
''' Local row that the sync engine reads and then marks with isDBSynced 1 once it is copied.
''' </summary>
Public Class Entry
    Public Property EntryID As Long
    Public Property EntryTime As DateTime
    Public Property ImageURL As String
    Public Property EntryDate As System.Nullable(Of Date)
    Public Property isDBSynced As System.Nullable(Of Long)
End Class
