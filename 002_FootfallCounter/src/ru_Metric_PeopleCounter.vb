' Entity class for one counted entry, holding its time and location.
Option Strict On
Option Explicit On

Imports System

Partial Public Class ru_Metric_PeopleCounter
    Public Property PeopleCounterID() As Long
    Public Property EntryTime() As Nullable(Of Date)
    Public Property LocationID() As Long

End Class
