''' <summary>
''' Returns True when the value is not Nothing.
''' </summary>
Module Extensions
    Function IsSomething(obj) As Boolean
        If IsNothing(obj) Then
            Return False
        Else
            Return True
        End If
    End Function
End Module
