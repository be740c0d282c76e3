Imports AForge.Video.DirectShow

Public Class AddCamera


    Public Property newCamera As New Settings_Camera

    ''' <summary>
    ''' Lists the DirectShow video input devices and adds one LocalVideoSource per device, keeping
    ''' its moniker so the device can be reopened; items are appended without clearing, so each call
    ''' adds another full set.
    ''' </summary>
    Public Sub PopulateCombo()
        Dim VideoCaptureDevices As New AForge.Video.DirectShow.FilterInfoCollection(AForge.Video.DirectShow.FilterCategory.VideoInputDevice)
        For Each videoDevice As AForge.Video.DirectShow.FilterInfo In VideoCaptureDevices
            Dim lvs As New LocalVideoSource
            With lvs
                .Name = videoDevice.Name
                .Moniker = videoDevice.MonikerString
            End With
            cmbLocalSource.Items.Add(lvs)
        Next
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        PopulateCombo()


    End Sub

    Private Sub Save_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Save.Click
        ' A typed URL takes precedence: the local device is used only when the URL box is empty,
        ' and having both empty is rejected.
        If txtURL.Text = "" And IsNothing(cmbLocalSource.SelectedItem) Then
            MessageBox.Show("Select a camera from the drop down or enter an MJPEG URL.", "Error Adding Camera", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        With newCamera
            .CameraName = "New Camera"
            .Separation = 75


            If txtURL.Text = "" Then
                .isLocal = True
                ' For local cameras the moniker string is stored as CameraURL and the device name
                ' replaces the default name.
                .CameraURL = cmbLocalSource.SelectedItem.Moniker
                .CameraName = cmbLocalSource.SelectedItem.Name
            Else
                .CameraURL = txtURL.Text
            End If
        End With


        ' Setting DialogResult closes the dialog as a success, leaving newCamera filled in.
        Me.DialogResult = True
    End Sub

End Class

Public Class LocalVideoSource
    Public Property Name As String
    Public Property Moniker As String
End Class
