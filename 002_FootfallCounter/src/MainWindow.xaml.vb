' Hosts each camera's video player in its own tab, keeps the distance and centre sliders in step
' with whichever camera is selected, and offers menu commands for setup, exit, reporting,
' resyncing and updating. Closing or minimising only hides the window to the notification area, so
' the menu's exit command is the only way out. On load the window binds to the settings, builds
' the tabs with Refresh and subscribes to sync-status and new-entry events. Tab selection sets the
' shared currentCamera, which the slider and button handlers then read and change.
Imports System.Data.Entity
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration

Partial Public Class MainWindow
    Dim sequence As String = ""

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancelling the close keeps the window and its counting alive; the close button only
        ' hides it.
        e.Cancel = True
        MinimiseToTaskbar()
    End Sub

    ''' <summary>
    ''' Builds a tab for each camera and puts a windows forms control (VideoSourcePlayer) on it. Code
    ''' is then able to stream each video into the VideoPlayer controls.
    ''' </summary>
    Public Sub Refresh()
        ' Clearing first stops tabs from piling up when Refresh runs again after the setup wizard.
        tabWebcams.Items.Clear()
        For Each objCamera As Camera In camlist
            Dim host As New WindowsFormsHost
            Dim grid As New Grid
            Dim Tab As New TabItem

            Tab.Header = objCamera.CameraName
            Tab.Content = grid
            grid.Children.Add(host)
            ' A WindowsFormsHost is needed because WPF cannot place a Windows Forms control such
            ' as the player directly in its visual tree.
            host.Child = objCamera.VideoPlayer
            tabWebcams.Items.Add(Tab)
        Next
        If tabWebcams.Items.Count > 0 Then
            ' Setting SelectedIndex can raise SelectionChanged, which also calls setCurrentCamera;
            ' the explicit call below makes sure the camera is set even if no change event fires.
            tabWebcams.SelectedIndex = 0 'Select the first item in the tabwebcam.
            setCurrentCamera()
        End If
    End Sub

    ''' <summary>
    ''' When the user selects a different camera, we need to change the settings in the user control.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tabWebcams_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabWebcams.SelectionChanged
        Call setCurrentCamera()
    End Sub

    Private Sub setCurrentCamera()
        ' TryCast yields Nothing when no tab is selected, as when Clear in Refresh raises
        ' SelectionChanged on an empty list.
        Dim tab As TabItem = TryCast(tabWebcams.SelectedItem, TabItem)
        If IsNothing(tab) = False Then
            For Each cam As Camera In camlist
                ' Cameras are matched by name, so with two cameras of the same name the first in
                ' camlist wins; with no match currentCamera keeps its previous value.
                If tab.Header = cam.CameraName Then
                    currentCamera = cam
                    Exit For
                End If
            Next
            ' Setting the slider values raises their ValueChanged handlers, which write the same
            ' values straight back to the camera that was just chosen.
            lblLastLetter.Text = currentCamera.PeopleCounted
            sldDistance.Value = currentCamera.Distance
            sldCentre.Value = currentCamera.CentrePixel

            'Check if in debug - if so show the movement and framerate counter and change the live player to un processed images.
            If My.Settings.isDebug = True Then
                stkDebug.Visibility = Windows.Visibility.Visible
                ' Invoke runs the label updates on the window's UI thread, which WPF requires for
                ' touching controls, whichever thread raises the event.
                AddHandler currentCamera.GotNewFrame, Sub(processoutput)
                                                          Me.Dispatcher.Invoke(Sub()
                                                                                   lblMovementA.Text = processoutput.movementA
                                                                                   lblMovementB.Text = processoutput.movementB
                                                                                   lblMovementC.Text = processoutput.movementC
                                                                               End Sub)
                                                      End Sub
                AddHandler currentCamera.SequenceChanged, Sub()
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       lblLastLetter.Text = "Sequence: " & currentCamera.Sequence
                                                                                   End Sub)
                                                          End Sub



                AddHandler currentCamera.FramerateUpdated, Sub()
                                                               Me.Dispatcher.Invoke(Sub()
                                                                                        lblFramerate.Text = "Framerate: " & currentCamera.Framerate
                                                                                    End Sub)
                                                           End Sub
            Else
                ' Outside debug mode the movement, sequence and framerate panel stays hidden.
                stkDebug.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub


    ''' <summary>
    '''  Changes to distance value in the slider
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub sldDistance_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldDistance.ValueChanged
        ' The slider can change before any camera is selected, such as while the window
        ' initialises, so a missing camera is skipped.
        If IsNothing(currentCamera) = False Then
            currentCamera.Distance = sldDistance.Value
        End If
    End Sub

    Private Sub MinimiseToTaskbar()
        Me.Hide()
        CreateTaskbarIcon(Me) 'Create the notification icon
    End Sub

    ''' <summary>
    ''' Bind up everything that needs to be.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' With the settings as DataContext, XAML bindings can read and write settings such as
        ' isDebug directly.
        Me.DataContext = My.Settings
        Call Refresh()
        ' Only the build number is shown, so build 42 appears as "V42".
        statusVersion.Content = "V" & CurrentVersion.Build
        AddHandler My.Application.DBSyncEngine.StatusChanged, Sub(status As String)
                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           ' A null status leaves the last status text in place
                                                                                           ' rather than blanking it.
                                                                                           If Not IsNothing(status) Then
                                                                                               statusProgress.Content = status
                                                                                           End If

                                                                                       End Sub)
                                                              End Sub
        AddHandler NewEntryDetected, Sub()
                                         Me.Dispatcher.Invoke(Sub()
                                                                 ' In debug mode the time of the last detection is
                                                                 ' appended, giving for example "Counted Since Run:
                                                                 ' 5" followed by the short time in brackets.
                                                                 lblPeopleCounted.Text = "Counted Since Run: " & peopleCounted
                                                                 If My.Settings.isDebug = True Then
                                                                     lblPeopleCounted.Text = lblPeopleCounted.Text & " (" & My.Settings.LastDetection.ToShortTimeString & ")"
                                                                 End If
                                                             End Sub)
                                     End Sub

    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        Select Case Me.WindowState
            Case Windows.WindowState.Minimized
                ' Minimising behaves like closing: the window is hidden and only the notification
                ' icon remains.
                MinimiseToTaskbar()
        End Select
    End Sub

    Private Sub cmdInvert_Click(sender As Object, e As RoutedEventArgs) Handles cmdInvert.Click
        If IsNothing(currentCamera) Then Exit Sub
        ' The flag is flipped on the camera's stored record, then SaveChanges persists it.
        If currentCamera.objCamera.isInverse = True Then
            currentCamera.objCamera.isInverse = False
        Else
            currentCamera.objCamera.isInverse = True
        End If
        currentCamera.SaveChanges()
    End Sub

    Private Sub cmdOrient_Click(sender As Object, e As RoutedEventArgs) Handles cmdOrient.Click
        If IsNothing(currentCamera) Then Exit Sub
        ' An unset orientation counts as horizontal, so the first click on a new camera sets it to
        ' vertical.
        If currentCamera.objCamera.Orientation = "horizontal" Or IsNothing(currentCamera.objCamera.Orientation) Then
            currentCamera.objCamera.Orientation = "vertical"
        Else
            currentCamera.objCamera.Orientation = "horizontal"
        End If
        currentCamera.SaveChanges()
    End Sub

    Private Sub sldCentre_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldCentre.ValueChanged
        If IsNothing(currentCamera) = False Then
            currentCamera.CentrePixel = sldCentre.Value
        End If
    End Sub
    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Dim setup As New SetupWizard
        ' ShowDialog blocks until the wizard closes, so the cameras are reloaded and the tabs
        ' rebuilt only after setup is finished.
        setup.ShowDialog()
        My.Application.LoadCameras()
        Refresh()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        ' Only OK exits; Cancel leaves counting and reporting running.
        If MsgBox("Exiting wil stop counting and reporting. Are you sure?", MsgBoxStyle.OkCancel, "Warning") = MsgBoxResult.Ok Then
            Me.Hide()
            CloseApp()
        End If
    End Sub

    Private Sub mnuSendReport_Click(sender As Object, e As RoutedEventArgs) Handles mnuSendReport.Click
        Dim msg = MessageBox.Show("This will mark todays report as sent. Are you sure?", "Send report", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning, MessageBoxResult.None)
        ' Only Yes sends the report; No and Cancel both leave it untouched.
        If msg = MessageBoxResult.Yes Then
            My.Application.ReportEng.SendReportNow(Now, True)
        End If
    End Sub

    Private Sub mnuResyncAll_Click(sender As Object, e As RoutedEventArgs) Handles mnuResyncAll.Click
        Dim db As New FootfallCounterEntities
        ' The LINQ to Entities query is not run here; it is passed with its context so the sync
        ' engine enumerates every entry against that same context.
        Dim data = From tbl As Entry In db.Entries Select tbl
        My.Application.DBSyncEngine.SyncRecords(data, db)

    End Sub

    Private Sub mnuForceUpdate_Click(sender As Object, e As RoutedEventArgs) Handles mnuForceUpdate.Click
        ' Only Yes starts the update; No does nothing.
        If MessageBox.Show("This will install a prerelease version and may be unstable. Are you sure?", "Warning", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            My.Application.UpdateEngine.UpdateProgram()
        End If
    End Sub
End Class
