' Clicking the updating label opens a new debug window each time.
Imports System.Windows.Input

Class MainWindow

    Private Sub lblUpdating_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lblUpdating.MouseLeftButtonUp
        Dim dbg As New Debug
        dbg.Show()
    End Sub
End Class
