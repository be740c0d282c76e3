Imports System.Configuration
Imports System.Linq.Expressions
Imports log4net

Class Application
    Inherits System.Windows.Application
    ''' <summary>
    ''' Read once when the Application object is constructed; Login builds both of its entity
    ''' contexts from this string.
    ''' </summary>
    Public TorbeVioConnString As String = ConfigurationManager.ConnectionStrings("TorbeVioEntities").ConnectionString
    Public Property isLowCPUMode As Boolean = False
    Public Property ReportEng As ReportingEngine
    Public Property DBSyncEngine As DatabaseSyncEngine
    Public Property UpdateEngine As Updater


    Private m_SingleInstance As Threading.Mutex

    ''' <summary>
    ''' Backing field for isAuthenticated, whose setter raises isAuthenticatedChanged on every
    ''' assignment, even when the value is unchanged.
    ''' </summary>
    Private _isAuthenticated As Boolean

    Public Property isAuthenticated As Boolean
        Get
            Return _isAuthenticated
        End Get
        Set(value As Boolean)
            _isAuthenticated = value
            RaiseEvent isAuthenticatedChanged()
        End Set
    End Property


    ''' <summary>
    ''' Closes every camera's video source before clearing the list, then rebuilds it from the
    ''' settings table. Only rows whose isDeleted is explicitly False are kept, because rows with a
    ''' null flag fail the Nothing check. All cameras are built against the one shared entity
    ''' context.
    ''' </summary>
    Public Sub LoadCameras()
        Dim cam As Camera
        For Each cam In camlist
            cam.CloseVideoSource()
        Next
        camlist.Clear()
        Dim entity As New FootfallCounterEntities
        Dim qCameras = From tbl In entity.Settings_Camera
                       Where tbl.isDeleted <> True And Not tbl.isDeleted Is Nothing

        For Each v In qCameras
            camlist.Add(newCamera(v, entity))
        Next

    End Sub

    Public Function Login(ByVal username As String, ByVal password As String) As Boolean
        Return Login(username, password, True)
    End Function

    ''' <summary>
    ''' A matching email/password pair marks the app authenticated and stores the customer. Trial
    ''' accounts are compared against network time, and the process ends once that time is more than
    ''' 30 days past the sign-up date. With fullLogin False it returns there. Otherwise the saved
    ''' location ID must match a location row or the result is False.
    ''' </summary>
    Public Function Login(ByVal username As String, ByVal password As String, ByVal fullLogin As Boolean)
        Dim e As New TorbeVioEntities(My.Application.TorbeVioConnString)
        Dim q = From tbl In e.ru_Customers
            Where tbl.LoginEmail = username And tbl.LoginPassword = password
        If q.Count > 0 Then
            isAuthenticated = True
            currentCustomer = q.First()
            If q.First.is30DayTrial = True Then
                If GetNetworkTime() > DateAdd(DateInterval.Day, 30, CDate(currentCustomer.SignUpDate)) Then
                    MessageBox.Show("Your 30 day trial has expired. Please visit http://www.vendor.example to buy a licence.")
                    End
                End If
            End If
            If fullLogin = False Then Return True
            Dim eLocations As New TorbeVioEntities(My.Application.TorbeVioConnString)
            Dim qLocations = From tbl In eLocations.ru_Customers_Location
                Where tbl.LocationID = My.Settings.Location
            If qLocations.Count > 0 Then
                currentLocation = qLocations.First()
                Return True
            Else
                MessageBox.Show("Current Location Not Selected. Please select a location.")
                Return False
            End If
        Else
            MessageBox.Show("No matching email / password combination found")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the saved username and password with a full login, including the location check;
    ''' StartupApp repeats this until it returns True.
    ''' </summary>
    Public Function Login()
        Return Login(My.Settings.Username, My.Settings.Password)
    End Function

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' log exception here
        Dim x As New ExceptionHandler(e.Exception)

        ' Marking the exception handled keeps the dispatcher running instead of letting WPF shut
        ' the application down.
        e.Handled = True
    End Sub

    Private Sub MakeSingleInstance()
        ' check if already running
        Dim alreadyExisted As Boolean
        ' create a new mutex and specify a name
        m_SingleInstance = New Threading.Mutex(True, "TorbeVioFootfallCounter", alreadyExisted)
        ' if a mutex already exists with this name, it means we are already running
        If Not alreadyExisted Then
            ' then kill the instance
            End
        End If
    End Sub

    <Flags()> Public Enum EXECUTION_STATE As UInteger
        ES_SYSTEM_REQUIRED = &H1
        ES_DISPLAY_REQUIRED = &H2
        ES_CONTINUOUS = &H80000000UI
    End Enum
    Private Declare Auto Function SetThreadExecutionState Lib "Kernel32.DLL" (state As EXECUTION_STATE) As EXECUTION_STATE

    Public Event isAuthenticatedChanged()
    ''' <summary>
    ''' The order matters here: single-instance check, settings upgrade, logging, power and
    ''' autostart setup, and the database path all come before login. The main window, cameras and
    ''' engines are created only after login.
    ''' </summary>
    Private Sub StartupApp()
        MakeSingleInstance()
        ' Upgrade carries user settings over from a previous install; clearing the flag and saving
        ' makes this happen only once.
        If My.Settings.UpdateRequired Then
            My.Settings.Upgrade()
            My.Settings.UpdateRequired = False
            My.Settings.Save()
        End If

        log4net.Config.XmlConfigurator.Configure()

        Logger.Log.Debug("Application Starting")

        Dim dbm As New DatabaseMigrator()

        Logger.Log.Info("System Started.  Version: " & CurrentVersion.Build)

        Logger.Log.Debug("Preventing System from Sleeping")
        ' With ES_CONTINUOUS the system-required flag stays in effect until changed, so the
        ' machine is kept from sleeping while the app runs.
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_SYSTEM_REQUIRED)

        Logger.Log.Debug("Setting Application to Load At Startup")
        Dim rkApp As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        Dim sExePath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Writing the executable path under the current user's Run key makes Windows launch the
        ' app at each logon.
        rkApp.SetValue("TorbeVio Footfall Counter", sExePath)
        rkApp.Close()

        Logger.Log.Debug("Setting DB Path")
        Dim config As System.Configuration.Configuration = _
            ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim section As ConnectionStringsSection = _
            DirectCast(config.GetSection("connectionStrings"), ConnectionStringsSection)

        ' The SQLite file is expected in a DB folder beside the executable, so the stored
        ' connection string is rewritten on every start to follow the install location.
        Dim dbPath As String = System.IO.Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly().Location).FullName & "\DB\" & "db.s3db"
        Dim connectionString As String = "metadata=res://*/FootfallCounterModel.csdl|res://*/FootfallCounterModel.ssdl|res://*/FootfallCounterModel.msl;provider=System.Data.SQLite;provider connection string='data source=" & dbPath & "'"
        section.ConnectionStrings("FootfallCounterEntities").ConnectionString = connectionString

        config.Save()
        ' Without the refresh, ConfigurationManager would keep returning the cached section and
        ' miss the new path.
        ConfigurationManager.RefreshSection("connectionStrings")

        Logger.Log.Debug("DB Path Set")
        Logger.Log.Debug("Loading reporting engine")
        ReportEng = New ReportingEngine
        Dim noLoginMW As Boolean = False

        ' On first run the wizard is shown before the first login attempt, and each failed login
        ' reopens it. noLoginMW then shows the main window directly, while a normal start only
        ' gets a taskbar icon.
        If My.Settings.isSetupComplete = False Then
            Logger.Log.Info("Setup Not Complete")
            Dim s As New SetupWizard
            Logger.Log.Debug("Showing Setup Wizard")
            s.ShowDialog()

            Do While Me.Login() = False
                Logger.Log.Info("Setup Wizard Error, Restarting Dialog")
                Dim s1 As New SetupWizard
                s1.ShowDialog()
            Loop
            noLoginMW = True

        Else
            Logger.Log.Info("Initial Setup Complete")
            Logger.Log.Debug("Attempting to Login")
            Do While Me.Login() = False
                Logger.Log.Info("Login Failed, Showing Setup Wizard")
                Dim s1 As New SetupWizard
                s1.ShowDialog()
            Loop
            Logger.Log.Info("Logged In, Initialising MainWindow")
        End If

        Dim MainWindow As New MainWindow

        Logger.Log.Debug("Loading Cameras")
        LoadCameras()

        Logger.Log.Debug("Loading Management Service")
        ManagementServiceHandler.InitManagementServiceHandler()

        Logger.Log.Debug("Loading DB Sync Engine")

        DBSyncEngine = New DatabaseSyncEngine

        Logger.Log.Debug("Loading Update Engine")
        UpdateEngine = New Updater

        If noLoginMW = True Then
            Logger.Log.Debug("Showing MainWindow")
            MainWindow.Show()
        Else
            Logger.Log.Debug("Creating TaskBar Icon")
            CreateTaskbarIcon(MainWindow)
        End If

        ' The reporting timer starts last, once cameras and engines exist.
        ReportEng.StartTimer()
    End Sub

    ''' <summary>
    ''' Releases each camera's video source when the application exits.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.[Exit]
        Dim cam As Camera
        For Each cam In camlist
            cam.CloseVideoSource()
        Next
    End Sub
End Class
