Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' What the windows and engines share: the cameras, the logged-in customer and location, the count
''' since start, and the helpers they call. The tray icon's part is in TaskbarIcon.vb.
''' </summary>
Partial Module Globals
    Public camlist As New List(Of Camera)
    Public currentCamera As Camera
    Public currentCustomer As ru_Customers
    Public currentLocation As ru_Customers_Location
    Public peopleCounted As Integer
    Public Event NewEntryDetected()

    ''' <summary>
    ''' Creates the camera for a stored record and joins its detections to the count that MainWindow
    ''' shows.
    ''' </summary>
    Public Function newCamera(record As Settings_Camera, ctx As FootfallCounterEntities) As Camera
        Dim cam As New Camera(record, ctx)
        AddHandler cam.PersonDetected, Sub()
                                           System.Threading.Interlocked.Increment(peopleCounted)
                                           RaiseEvent NewEntryDetected()
                                       End Sub
        Return cam
    End Function

    ''' <summary>
    ''' The number of local entries whose EntryDate falls on the day of the given date.
    ''' </summary>
    Public Function get_EntryCount(day As Date) As Integer
        Dim dayStart As Date = day.Date
        Dim dayEnd As Date = dayStart.AddDays(1)
        Using ctx As New FootfallCounterEntities
            Return (From tbl In ctx.Entries Where tbl.EntryDate >= dayStart AndAlso tbl.EntryDate < dayEnd).Count()
        End Using
    End Function

    ''' <summary>
    ''' The time now, safe in a file name.
    ''' </summary>
    Public ReadOnly Property TimeStampFileString As String
        Get
            Return Now.ToString("yyyyMMdd-HHmmss-fff")
        End Get
    End Property

    Public ReadOnly Property CurrentVersion As Version
        Get
            Return Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End Get
    End Property

    ''' <summary>
    ''' The time from the NTP server pool.ntp.org over UDP port 123. It throws when the server can't be
    ''' reached: there is no fallback to the local clock.
    ''' </summary>
    Public Function GetNetworkTime() As Date
        Dim ntpData(47) As Byte
        ' Leap indicator 0, version 3, mode 3 (client).
        ntpData(0) = &H1B
        Dim server As IPAddress = Dns.GetHostAddresses("pool.ntp.org").First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        Using socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            socket.ReceiveTimeout = 5000
            socket.Connect(New IPEndPoint(server, 123))
            socket.Send(ntpData)
            socket.Receive(ntpData)
        End Using
        ' The transmit timestamp at byte 40: big-endian seconds, then the fraction, since 1900.
        Dim seconds As ULong = CULng(ntpData(40)) << 24 Or CULng(ntpData(41)) << 16 Or CULng(ntpData(42)) << 8 Or ntpData(43)
        Dim fraction As ULong = CULng(ntpData(44)) << 24 Or CULng(ntpData(45)) << 16 Or CULng(ntpData(46)) << 8 Or ntpData(47)
        Dim milliseconds As ULong = seconds * 1000UL + (fraction * 1000UL) \ &H100000000UL
        Return New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(milliseconds).ToLocalTime()
    End Function
End Module
