Imports System.Windows

''' <summary>
''' The part of Globals that handles the tray icon and the windows.
''' </summary>
Partial Module Globals
    Private taskbarIcon As Forms.NotifyIcon
    Private showTaskbarWindow As Action

    ''' <summary>
    ''' Shows the one tray icon; double-clicking it shows the window again.
    ''' </summary>
    Public Sub CreateTaskbarIcon(window As Window)
        If taskbarIcon Is Nothing Then
            taskbarIcon = New Forms.NotifyIcon With {
                .Icon = Drawing.Icon.ExtractAssociatedIcon(Reflection.Assembly.GetExecutingAssembly().Location),
                .Text = "Footfall Counter"}
            AddHandler taskbarIcon.DoubleClick, Sub() showTaskbarWindow()
        End If
        showTaskbarWindow = Sub()
                                window.Show()
                                window.WindowState = WindowState.Normal
                                window.Activate()
                            End Sub
        taskbarIcon.Visible = True
    End Sub

    ''' <summary>
    ''' Removes the tray icon and shuts the program down; Application_Exit then closes the cameras.
    ''' </summary>
    Public Sub CloseApp()
        If taskbarIcon IsNot Nothing Then taskbarIcon.Dispose()
        System.Windows.Application.Current.Shutdown()
    End Sub
End Module
