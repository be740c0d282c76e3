' Entity Framework database-first context that exposes the location, customer and people-counter
' tables. The other partial class adds a constructor that takes a full connection string.
Option Strict On
Option Explicit On

Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Partial Public Class TorbeVioEntities
    Inherits DbContext
    
    Public Sub New()
        ' Needs a connection string named TorbeVioEntities in the application config.
        MyBase.New("name=TorbeVioEntities")
    End Sub
    
    Protected Overrides Sub OnModelCreating(ByVal modelBuilder As DbModelBuilder)
        ' Throwing here means the model must come from the database-first mapping and cannot be
        ' built by code-first conventions.
        Throw New UnintentionalCodeFirstException()
    End Sub
    
    Public Property ru_Customers_Location() As DbSet(Of ru_Customers_Location)
    Public Property ru_Customers() As DbSet(Of ru_Customers)
    Public Property ru_Metric_PeopleCounter() As DbSet(Of ru_Metric_PeopleCounter)

End Class
