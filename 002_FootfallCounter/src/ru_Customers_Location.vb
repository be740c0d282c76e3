Option Strict On
Option Explicit On

Imports System

Partial Public Class ru_Customers_Location
    Public Property LocationID() As Long
    Public Property CustomerID() As Long
    Public Property LocationName() As String

    ''' <summary>
    ''' The customer this location belongs to; Overridable, so a derived class can supply it on
    ''' demand.
    ''' </summary>
    Public Overridable Property ru_Customers() As ru_Customers

End Class
