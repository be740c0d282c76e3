Imports System.Windows
Class Debug
    ''' <summary>
    ''' Runs a full update with the typed values. The process ends when it finishes.
    ''' </summary>
    Private Sub Button_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim Eng As UpdateEngine
        Eng = New UpdateEngine(txtPID.Text, txtZipPath.Text, txtEXEName.Text)
    End Sub

    Public Sub New()

        ' This call is required by the InitializeComponent method.
        InitializeComponent()
        ' Prefilled values for a manual run.
        With My.Application.CommandLineArguments
            txtEXEName.Text = "Footfall Counter.exe"
            txtPID.Text = 3932
            txtZipPath.Text = "footfallupdate.zip"
        End With
        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
