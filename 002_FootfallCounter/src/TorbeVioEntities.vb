Option Strict On
Option Explicit On
Imports System
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

'Added manually to support custom DB connection string

Public Partial Class TorbeVioEntities

    ''' <summary>
    ''' Takes a full connection string at runtime instead of the config entry name.
    ''' </summary>
    Public Sub New(ByVal connectionStr As String)
        MyBase.New(connectionStr)
    End Sub
End Class
