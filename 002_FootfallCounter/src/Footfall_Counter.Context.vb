' Entity Framework context for the local store, bound to the connection string named
' FootfallCounterEntities in configuration.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Public Class FootfallCounterEntities
    Inherits DbContext

    Public Sub New()
        MyBase.New("name=FootfallCounterEntities")
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Throwing here blocks code-first model building, so the model must come from the mapping
        ' in the connection string.
        Throw New UnintentionalCodeFirstException()
    End Sub

    Public Property Settings_Camera As DbSet(Of Settings_Camera)
    Public Property Entries As DbSet(Of Entry)

End Class
