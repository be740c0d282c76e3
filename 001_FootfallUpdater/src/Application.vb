' Shows any unhandled UI exception in a message box and keeps the application running. At startup
' it parses the command-line switches into an Options object. When all three values are given, it
' builds an UpdateEngine, which does the whole update in its constructor and then ends the
' process.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class Application
    Inherits System.Windows.Application
    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Try
            Dim message As String = e.Exception.Message
            If e.Exception.InnerException IsNot Nothing Then
                ' For example, "Load failed" with inner "Access denied" is shown as "Load failed
                ' (Access denied)".
                message &= " (" & e.Exception.InnerException.Message & ")"
            End If
            System.Windows.MessageBox.Show(message)
            ' Marking the exception handled stops WPF from shutting the application down after the
            ' message box closes.
            e.Handled = True
        Catch ex As Exception

        End Try
    End Sub
    Property CommandLineArguments As New Options
    Property isDebugging = False

    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        Dim parser = New CommandLine.Parser

        parser.ParseArguments(e.Args, CommandLineArguments)

        If CommandLineArguments.AllPopulated Then
            With CommandLineArguments
                Dim eng As New UpdateEngine(.pidToClose, .zipFileName, .exeFileName)
            End With
        End If

        ' This line runs only when the engine did not run, because the engine ends the process.
        ' During an engine run the flag is therefore still False.
        isDebugging = True
    End Sub

    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
