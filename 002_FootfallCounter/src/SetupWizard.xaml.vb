Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Windows
Imports log4net
Imports log4net.Config
Imports AForge.Video
Imports AForge.Video.DirectShow
Imports AForge.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Data.Entity

Public Class SetupWizard
    ''' <summary>
    ''' Cameras shown in grdCameras: the non-deleted rows loaded from ctx plus any added in this
    ''' session. A camera is removed from this list when it is marked deleted.
    ''' </summary>
    Dim lstCameras As New ObservableCollection(Of Settings_Camera)
    ''' <summary>
    ''' Locations of the current customer, bound to lstLocation, and refilled from a fresh remote
    ''' context each time LoadLocations runs.
    ''' </summary>
    Dim lstLocations As New ObservableCollection(Of ru_Customers_Location)
    ''' <summary>
    ''' One context lives as long as the window. Camera rows loaded, added or flagged deleted
    ''' through it are written only when Finish calls SaveChanges, so Cancel discards those changes.
    ''' </summary>
    Dim ctx As New FootfallCounterEntities

    ''' <summary>
    ''' Moves one tab forward and stops at the last tab; with four tabs, index 3 stays at 3.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNext.Click
        If tabSetup.SelectedIndex <> tabSetup.Items.Count - 1 Then tabSetup.SelectedIndex += 1
    End Sub

    ''' <summary>
    ''' Moves one tab back and stops at index 0.
    ''' </summary>
    Private Sub cmdPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPrevious.Click
        If tabSetup.SelectedIndex > 0 Then tabSetup.SelectedIndex -= 1
    End Sub

    ''' <summary>
    ''' Commits the wizard only if My.Application.Login() returns True; otherwise nothing is saved
    ''' and the window stays open. Settings are saved before the camera changes in ctx. DialogResult
    ''' is set to True before Close, so the Closing handler leaves it alone. Any exception is passed
    ''' to ExceptionHandler and the window stays open.
    ''' </summary>
    Private Sub cmdFinish_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFinish.Click
        Try
            If My.Application.Login() = True Then
                ' In Gmail mode the sender email field is hidden, so the sender address is copied
                ' from the SMTP username.
                If chkGmail.IsChecked = True Then My.Settings.SMTPSenderEmail = My.Settings.SMTPUsername
                ' When the stored value still matches this literal, the last-report time is set to
                ' now before the report timer starts.
                If My.Settings.LastReportSent = "#12:00:00 AM#" Then My.Settings.LastReportSent = Now
                My.Application.ReportEng.StartTimer()
                My.Settings.isSetupComplete = True
                My.Settings.Save()
                ctx.SaveChanges()
                Me.DialogResult = True
                Me.Close()
            End If
        Catch ex As Exception
            Dim err As New ExceptionHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Binds the controls to My.Settings and copies the stored passwords into the password boxes.
    ''' It then lists the local DirectShow video devices and loads the saved cameras from ctx. Last,
    ''' it applies Gmail visibility and tab enabling.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Logger.Log.Debug("SetupWizard Dialog Init.")
        ' Controls bind straight to the settings object, so UI edits change My.Settings in memory
        ' before Finish saves them.
        DataContext = My.Settings


        ' Assigning these values raises the PasswordChanged handlers, which write the same values
        ' back to My.Settings.
        txtPassword.Password = My.Settings.Password
        txtSMTPPassword.Password = My.Settings.SMTPPassword

        '
        ' LOAD CAMERAS
        '
        Logger.Log.Debug("Reading Webcams")

        ' Load local cameras
        Dim vdevices As New FilterInfoCollection(FilterCategory.VideoInputDevice)
        ' Each video input device becomes a combo entry that holds its display name and the
        ' moniker string that identifies it.
        For Each videoDevice As FilterInfo In vdevices
            Dim LocalCam As New LocalVideoSource
            With LocalCam
                .Name = videoDevice.Name
                .Moniker = videoDevice.MonikerString
            End With
            cmbLocalCameras.Items.Add(LocalCam)
        Next

        Logger.Log.Debug("Loading Cameras")
        Try
            ' Soft-deleted cameras are filtered out; their rows stay in the table with isDeleted
            ' set.
            Dim q2 = From tbl In ctx.Settings_Camera
                Where tbl.isDeleted <> True
                Select tbl


            'For each camera
            Logger.Log.Debug("Adding Cameras To List")
            ' The query runs against the database here, during enumeration. Connection errors
            ' therefore surface inside this Try and appear in a message box, and the window still
            ' opens.
            For Each storedCamera In q2
                lstCameras.Add(storedCamera)
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' Bound after the Try, so the grid gets the list even when loading failed; in that case
        ' the list starts empty.
        grdCameras.ItemsSource = lstCameras

        Logger.Log.Debug("Setting GMAIL settings")
        ' Fix GMAIL settings
        SetGmail()

        ' Fix enabled tabs
        Logger.Log.Debug("Setting Enabled Tabs")
        ' Runs last because, when the user is already authenticated, it also loads locations.
        SetEnabled()

    End Sub

    ''' <summary>
    ''' Closes with a False result. ctx is never saved, so camera edits are dropped. Values the
    ''' handlers already wrote into My.Settings are not saved here.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' Cancel changes (don't save anything)
        Me.DialogResult = False
    End Sub


    ''' <summary>
    ''' Adds a camera from either a typed MJPEG URL or the selected local device; when both are
    ''' given, the URL wins. The camera goes into the grid list and into ctx, so it is stored only
    ''' when Finish saves.
    ''' </summary>
    Private Sub cmdAddCamera_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAddCamera.Click
        If txtMJPEGUrl.Text <> "" Or Not IsNothing(cmbLocalCameras.SelectedItem) Then

            ' Cameras are saved as generic camera drop downs and the Motion URL, either local or remote
            ' Camera is saved as a Local type camera if it's on a local URL.
            Dim NewCamera As New Settings_Camera
            With NewCamera
                .CameraName = txtNewCameraName.Text
                .isDeleted = False
                ' A local camera stores its DirectShow moniker in CameraURL and sets isLocal. A
                ' URL camera leaves isLocal unassigned.
                If txtMJPEGUrl.Text = "" Then
                    .CameraURL = CType(cmbLocalCameras.SelectedItem, LocalVideoSource).Moniker
                    .isLocal = True
                Else
                    .CameraURL = txtMJPEGUrl.Text
                End If
                ' Every new camera starts with these fixed CenterPixel and Separation values.
                .CenterPixel = 50
                .Separation = 25
            End With
            lstCameras.Add(NewCamera)
            ctx.Settings_Camera.Add(NewCamera)
        Else
            MessageBox.Show("Select a camera from the drop down or enter an MJPEG URL.", "Error Adding Camera", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub

    ''' <summary>
    ''' Soft delete: the row is flagged isDeleted, its name gets the TimeStampFileString value
    ''' appended, and it is dropped from the grid list. The change reaches the database only through
    ''' ctx.SaveChanges on Finish.
    ''' </summary>
    Private Sub cmdDeleteSelectedCamera_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDeleteSelectedCamera.Click
        If Not IsNothing(grdCameras.SelectedItem) Then
            With CType(grdCameras.SelectedItem, Settings_Camera)
                .isDeleted = True
                .CameraName += TimeStampFileString
                ' The object held by the With block is the same instance ctx tracks, so the flag
                ' and the rename still apply after it leaves the grid.
                lstCameras.Remove(CType(grdCameras.SelectedItem, Settings_Camera))
            End With

        End If
    End Sub

    ''' <summary>
    ''' Prefills the new camera name with the device name; the user can still edit it.
    ''' </summary>
    Private Sub cmbLocalCameras_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbLocalCameras.SelectionChanged
        If Not IsNothing(cmbLocalCameras.SelectedItem) Then
            txtNewCameraName.Text = CType(cmbLocalCameras.SelectedItem, LocalVideoSource).Name
        End If
    End Sub

    Private Sub chkGmail_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkGmail.Checked
        SetGmail()
    End Sub

    ''' <summary>
    ''' The decision comes from the isUsingGmail setting, not from the checkbox itself. Gmail mode
    ''' forces port 587, smtp.gmail.com and SSL, and hides the server, port, SSL and sender fields.
    ''' </summary>
    Private Sub SetGmail()
        With My.Settings
            If .isUsingGmail = True Then
                .SMTPPort = 587
                .SMTPServer = "smtp.gmail.com"
                .SMTPSSL = True
                lblSMTPPassword.Text = "Your Gmail Password"
                lblSMTPUsername.Text = "Your Gmail Email"
                txtSMTPServer.Visibility = Windows.Visibility.Collapsed
                lblPort.Visibility = Windows.Visibility.Collapsed
                lblSMTPServer.Visibility = Windows.Visibility.Collapsed
                txtPort.Visibility = Windows.Visibility.Collapsed
                chkSSL.Visibility = Windows.Visibility.Collapsed
                txtSendersEmail.Visibility = Windows.Visibility.Collapsed
                lblSendersEmail.Visibility = Windows.Visibility.Collapsed

            Else
                ' Leaving Gmail mode does not undo the server, port and SSL values written above;
                ' those fields simply become visible and editable again.
                lblSMTPPassword.Text = "Your Outgoing Mail (SMTP) Password"
                lblSMTPUsername.Text = "Your Outoging Mail (SMTP) Username"
                txtSMTPServer.Visibility = Windows.Visibility.Visible
                lblPort.Visibility = Windows.Visibility.Visible
                lblSMTPServer.Visibility = Windows.Visibility.Visible
                txtPort.Visibility = Windows.Visibility.Visible
                chkSSL.Visibility = Windows.Visibility.Visible
                txtSendersEmail.Visibility = Windows.Visibility.Visible
                lblSendersEmail.Visibility = Windows.Visibility.Visible

            End If
        End With

    End Sub

    ''' <summary>
    ''' Copies the PasswordBox into settings on every change, because PasswordBox has no bindable
    ''' password property.
    ''' </summary>
    Private Sub txtPassword_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtPassword.PasswordChanged
        My.Settings.Password = txtPassword.Password
    End Sub

    ''' <summary>
    ''' Enables or disables the four configuration tabs and all four navigation buttons together,
    ''' based on isAuthenticated. Locations are loaded only in the authenticated branch.
    ''' </summary>
    Public Sub SetEnabled()
        If My.Application.isAuthenticated = True Then
            tabAdministration.IsEnabled = True
            tabCameras.IsEnabled = True
            tabLocation.IsEnabled = True
            tabMailSettings.IsEnabled = True
            cmdNext.IsEnabled = True
            cmdPrevious.IsEnabled = True
            cmdFinish.IsEnabled = True
            cmdCancel.IsEnabled = True
            LoadLocations()
        Else
            tabAdministration.IsEnabled = False
            tabCameras.IsEnabled = False
            tabLocation.IsEnabled = False
            tabMailSettings.IsEnabled = False
            cmdCancel.IsEnabled = False
            cmdNext.IsEnabled = False
            cmdPrevious.IsEnabled = False
            cmdFinish.IsEnabled = False

        End If
    End Sub

    ''' <summary>
    ''' After a Yes answer, deletes the selected location from the remote database at once, whatever
    ''' happens later with Finish or Cancel; No or Cancel leave it untouched. A fresh context looks
    ''' the row up by LocationID, so a row that is already gone is skipped and SaveChanges has
    ''' nothing to write.
    ''' </summary>
    Private Sub cmdDeleteLocation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDeleteLocation.Click
        If Not IsNothing(lstLocation.SelectedItem) Then

            If MessageBox.Show("Are you sure? This is not undoable, and existing sites will need to be reconfigured.", "Confirm", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning) = MessageBoxResult.Yes Then

                ' Remove from DB
                Dim rampctx As New TorbeVioEntities(My.Application.TorbeVioConnString)
                Dim location = CType(lstLocation.SelectedItem, ru_Customers_Location)
                Dim q = From tbl In rampctx.ru_Customers_Location
                    Where tbl.LocationID = location.LocationID

                If q.Count > 0 Then
                    rampctx.ru_Customers_Location.Remove(q.First)
                End If
                rampctx.SaveChanges()

                ' Then remove it from the DataContext
                lstLocations.Remove(lstLocation.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces lstLocations with the current customer's locations from a new remote context and
    ''' rebinds the list box. It preselects the row whose ID matches My.Settings.Location. The list
    ''' panel is made visible only when such a match exists. If the IsSomething check on
    ''' currentCustomer fails, nothing changes.
    ''' </summary>
    Private Sub LoadLocations()
        ' Clear list and load customers/locations from DB
        If IsSomething(currentCustomer) Then
            lstLocations.Clear()
            Dim ctx As New TorbeVioEntities(My.Application.TorbeVioConnString)
            Dim q = From tbl In ctx.ru_Customers_Location
                Where tbl.CustomerID = currentCustomer.CustomerID
            For Each l As ru_Customers_Location In q
                lstLocations.Add(l)
            Next

            lstLocation.ItemsSource = lstLocations
            ' Searches the loaded list in memory; for example, a Location setting of 7 selects the
            ' loaded row with LocationID 7.
            Dim q2 = From tbl In lstLocations
                    Where tbl.LocationID = My.Settings.Location

            If q2.Count > 0 Then
                ' Setting SelectedItem raises lstLocation_SelectionChanged, which writes the same
                ' ID back to settings.
                lstLocation.SelectedItem = q2.First
                stkLocationList.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Logs in with the username and password held in settings; the password is mirrored there from
    ''' the box. On success it jumps to the location tab and enables the rest of the wizard.
    ''' </summary>
    Private Sub cmdLogin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLogin.Click
        If My.Application.Login(My.Settings.Username, My.Settings.Password, False) = True Then
            tabSetup.SelectedItem = tabLocation
            SetEnabled()
        End If
    End Sub

    Private Sub SetupWizard_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Finish has already set True; only a window closed without a result reports False.
        If IsNothing(Me.DialogResult) Then Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' End terminates the process at once, without saving settings or ctx.
    ''' </summary>
    Private Sub cmdQuit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdQuit.Click
        If MessageBox.Show("Are you sure you want to quit?", "Quit", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = Windows.MessageBoxResult.Yes Then
            End
        End If
    End Sub

    Private Sub cmdDemo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDemo.Click
        ' Create demo account if email doesn't already exist
        ' This creates a new account, sets up a 30 day trial on the account, and then logs them in.
        If txtEmail.Text = "" Then
            MessageBox.Show("Please enter an email address and password to create an account.", "Create account", MessageBoxButton.OK)
        Else

            ' Uniqueness is checked against LoginEmail. On a match, both the email and password
            ' boxes are cleared.
            Dim rampctx As New TorbeVioEntities(My.Application.TorbeVioConnString)
            Dim q = From tbl In rampctx.ru_Customers
                Where tbl.LoginEmail = txtEmail.Text
            If q.Count > 0 Then
                MessageBox.Show("An account with that email address already exists.", "Account already exists", MessageBoxButton.OK)
                txtEmail.Text = ""
                txtPassword.Password = ""
            Else
                ' The new customer gets the typed email and password, a fixed trial business name,
                ' the trial flag, and today's date with no time part.
                Dim newaccount As New ru_Customers
                With newaccount
                    .LoginEmail = txtEmail.Text
                    .LoginPassword = txtPassword.Password
                    .BusinessName = "30 Day Trial"
                    .is30DayTrial = True
                    .SignUpDate = Now.Date
                End With
                rampctx.ru_Customers.Add(newaccount)
                rampctx.SaveChanges()

                ' The login uses the Username and Password settings, not txtEmail, so it reaches
                ' the new account only when those settings hold the same credentials.
                If My.Application.Login(My.Settings.Username, My.Settings.Password, False) = True Then
                    tabSetup.SelectedItem = tabLocation
                    SetEnabled()
                End If
            End If
        End If
    End Sub

    Private Sub chkGmail_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkGmail.Unchecked
        SetGmail()
    End Sub

    Private Sub txtSMTPPassword_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtSMTPPassword.PasswordChanged
        My.Settings.SMTPPassword = txtSMTPPassword.Password
    End Sub

    ''' <summary>
    ''' Acts only while authenticated; before login, the buttons SetEnabled disabled stay disabled.
    ''' Previous is off on the first tab. On the last tab Next is off and Finish becomes the default
    ''' Enter button; on other tabs Next is the default.
    ''' </summary>
    Private Sub tabSetup_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles tabSetup.SelectionChanged
        ' Change next and previous button availability
        If My.Application.isAuthenticated = True Then
            If tabSetup.SelectedIndex = 0 Then
                cmdPrevious.IsEnabled = False
            Else
                cmdPrevious.IsEnabled = True
            End If
            If tabSetup.SelectedIndex = tabSetup.Items.Count - 1 Then
                cmdNext.IsEnabled = False
                cmdFinish.IsDefault = True
            Else
                cmdNext.IsEnabled = True
                cmdNext.IsDefault = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each selection writes its LocationID to settings. Clearing the selection keeps the previous
    ''' ID.
    ''' </summary>
    Private Sub lstLocation_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstLocation.SelectionChanged
        If Not IsNothing(lstLocation.SelectedItem) Then
            My.Settings.Location = CType(lstLocation.SelectedItem, ru_Customers_Location).LocationID
        End If
    End Sub

    ''' <summary>
    ''' Adds a location for the current customer after two checks against the remote database:
    ''' licence count and duplicate name. On success it stores the new ID in settings, reloads the
    ''' list and advances one tab.
    ''' </summary>
    Private Sub AddNewLocation()

        If txtNewLocationName.Text <> "" Then

            ' First check licences.
            ' Count the current locations and see if that number matches the current purchased licence count
            Dim rampctx As New TorbeVioEntities(My.Application.TorbeVioConnString)
            Dim q2 = From tbl In rampctx.ru_Customers_Location
                    Where tbl.CustomerID = currentCustomer.CustomerID
            ' Blocks when the existing count equals Licences; for example, Licences 3 with 3
            ' locations stops here, while 2 locations continue.
            If q2.Count() = currentCustomer.Licences Then
                MessageBox.Show("You have exceeded your licence count. Please purchase more or remove an unused location.", "Unable to save")
                Exit Sub
            End If

            ' Check if location name already exists
            Dim q = From tbl In q2
                    Where tbl.LocationName = txtNewLocationName.Text _
                        And tbl.CustomerID = currentCustomer.CustomerID
            ' The duplicate check is limited to this customer and compares the exact text typed.
            If q.Count > 0 Then
                MessageBox.Show("Location name already exists. Please use a unique location name.", "Unable to save")
                Exit Sub
            End If

            ' Add location
            Dim ctx As New TorbeVioEntities(My.Application.TorbeVioConnString)
            Dim newLocation As New ru_Customers_Location
            With newLocation
                .CustomerID = currentCustomer.CustomerID
                .LocationName = txtNewLocationName.Text
            End With
            ctx.ru_Customers_Location.Add(newLocation)
            ctx.SaveChanges()

            ' Read after SaveChanges, so any key the database generated is already on the object.
            My.Settings.Location = newLocation.LocationID

            ' Reload list of locations, and clear control
            LoadLocations()
            ' Cleared after the reload; the tab index then advances by one with no upper-bound
            ' check.
            txtNewLocationName.Text = ""
            ' Next tab
            tabSetup.SelectedIndex = tabSetup.SelectedIndex + 1

        End If

    End Sub

    ''' <summary>
    ''' Location adding lives in AddNewLocation, so this handler only delegates to it.
    ''' </summary>
    Private Sub cmdAddLocation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAddLocation.Click
        AddNewLocation()

    End Sub

End Class
