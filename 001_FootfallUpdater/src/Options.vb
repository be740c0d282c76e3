' Holds the updater's command-line switches: -p, -z and -e fill the three properties. AllPopulated
' tells the caller whether every one was given.
Imports CommandLine
Imports System.Collections.Generic
Public Class Options


    <ValueList(GetType(List(Of String)))> _
        Public Property Items As IList(Of String) = Nothing
    <[Option]("p")> _
    Public Property pidToClose As String
    <[Option]("z")> _
    Public Property zipFileName As String
    <[Option]("e")> _
    Public Property exeFileName As String

    Public ReadOnly Property AllPopulated As Boolean
        Get
            ' If any property is Nothing, the result is False.
            If IsSomething(pidToClose) And IsSomething(zipFileName) And IsSomething(exeFileName) Then
                Return True
            End If
            Return False
        End Get
    End Property
End Class
