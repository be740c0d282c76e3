' Entity class for one customer row, where nullable properties map to nullable columns.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Partial Public Class ru_Customers
    Public Property CustomerID() As Long
    Public Property FirstName() As String
    Public Property LastName() As String
    Public Property Email() As String
    Public Property BusinessName() As String
    Public Property LoginEmail() As String
    Public Property LoginPassword() As String
    Public Property Licences() As Nullable(Of Integer)
    Public Property is30DayTrial() As Boolean
    Public Property SignUpDate() As Nullable(Of Date)

    ''' <summary>
    ''' It starts as an empty set so that locations can be added without a null check, and
    ''' Overridable lets Entity Framework use a lazy-loading proxy.
    ''' </summary>
    Public Overridable Property ru_Customers_Location() As ICollection(Of ru_Customers_Location) = New HashSet(Of ru_Customers_Location)

End Class
