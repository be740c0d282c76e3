' Wraps one stored camera record, plays its video feed and counts people passing through three
' motion zones. Each frame goes to newFrame, which runs the detector with settings rebuilt from
' the record, turns the zone movement values into the letters a, b or c, and keeps a rolling
' sequence of up to three letters. When the sequence reads "abc", a DetectedObject is saved and
' PersonDetected is raised. A 500 ms timer clears the sequence after quiet frames. Property
' setters and actions such as Invert, Reorient and Delete change the record and commit through the
' shared context.
Imports System.Drawing.Imaging
Imports System.Data.Entity
Imports AForge.Vision.Motion
Imports AForge.Video
Imports AForge.Video.DirectShow
Imports AForge.Video.VFW
Imports Directory = System.IO.Directory
Imports System.Windows.Threading

Public Class Camera

    Public objCamera As Settings_Camera
    Private _ctx As FootfallCounterEntities
    Public ReadOnly Property ctx As FootfallCounterEntities
        Get
            Return _ctx
        End Get
    End Property

    Public Property URL As String
        Get
            Return objCamera.CameraURL
        End Get
        Set(value As String)
            objCamera.CameraURL = value
        End Set
    End Property


    Private _PeopleCounted As Integer
    Public Property PeopleCounted As Integer
        Get
            Return _PeopleCounted
        End Get
        Set(value As Integer)
            _PeopleCounted = value
        End Set
    End Property

    Private _Sequence As String = ""
    Public Property Sequence As String
        Get
            Return _Sequence
        End Get
        Set(value As String)
            _Sequence = value
        End Set
    End Property

    Private _VideoPlayer As AForge.Controls.VideoSourcePlayer
    Public Property VideoPlayer As AForge.Controls.VideoSourcePlayer
        Get
            Return _VideoPlayer
        End Get
        Set(value As AForge.Controls.VideoSourcePlayer)
            _VideoPlayer = value
        End Set
    End Property

    Public Event ExceededMotionLevel(motionLevel As Double)
    Public Event GotNewFrame(ProcessOutput As AForge.Vision.Motion.ProcessOutput)
    Public Event FramerateUpdated()

    Public Property LastEntry As DateTime
    ' Hold this in memory so we don't have to keep the camera running.
    Dim _lastFrame As Bitmap
    Public ReadOnly Property LastFrame As Bitmap
        Get
            Return _lastFrame
        End Get
    End Property
    ' For tracking the total number of frames we're currently receiving from the camera
    Dim lstFrameTimes As New List(Of DateTime)
    ''' <summary>
    ''' Averages the gaps between stored frame timestamps and returns 0 until more than 5 are held.
    ''' For example, timestamps 100 ms apart give an average of 100, so 1000/100 = 10 fps.
    ''' </summary>
    Public ReadOnly Property Framerate As Double
        Get
            If lstFrameTimes.Count > 5 Then
                ' Calculate frame rate based on last 10 frames.
                Dim lstFramerateValues As New List(Of Double)
                For iFrameIndex As Integer = 0 To lstFrameTimes.Count - 2
                    Dim dt As TimeSpan = lstFrameTimes(iFrameIndex + 1) - lstFrameTimes(iFrameIndex)
                    lstFramerateValues.Add(dt.TotalMilliseconds)
                Next
                Return Math.Round(1000 / lstFramerateValues.Average, 0)
            Else
                Return 0
            End If
        End Get
    End Property
    Private Sub incrementFrameRate()
        ' Trimming happens before the add, so the list holds at most 11 timestamps, which is 10
        ' intervals.
        If lstFrameTimes.Count > 10 Then
            lstFrameTimes.Remove(lstFrameTimes.First)
        End If
        lstFrameTimes.Add(Now)
        RaiseEvent FramerateUpdated()
    End Sub
    Public Sub Delete()
        objCamera.isDeleted = 1
        SaveChanges()
    End Sub
    ''' <summary>
    ''' A new object is built on every read, so each frame picks up the record's current
    ''' orientation, inversion and centre pixel. An empty orientation is read as "horizontal" and a
    ''' null isInverse as False.
    ''' </summary>
    Public ReadOnly Property DetectionSettings As DetectionSettings
        Get
            Dim settings As New DetectionSettings
            With settings
                .separation = Me.Distance
                .orientation = objCamera.Orientation
                If objCamera.Orientation = "" Then
                    ' Legacy value for horizontal.
                    .orientation = "horizontal"
                Else
                    .orientation = objCamera.Orientation
                End If
                If IsNothing(objCamera.isInverse) Then
                    .isInverse = False
                Else
                    .isInverse = objCamera.isInverse
                End If

                .centrePixel = Me.CentrePixel
                .isDebug = My.Settings.isDebug
            End With

            Return settings
        End Get
    End Property
    ''' <summary>
    ''' A null stored value reads as 0. The setter commits straight away, as the Distance setter
    ''' does.
    ''' </summary>
    Public Property CentrePixel As Integer
        Get
            If Not IsNothing(objCamera.CenterPixel) Then
                Return objCamera.CenterPixel
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            objCamera.CenterPixel = value
            SaveChanges()
        End Set
    End Property
    Public Property Distance As Integer
        Get
            Return CInt(objCamera.Separation)
        End Get
        Set(value As Integer)
            objCamera.Separation = value
            SaveChanges()
        End Set
    End Property

    Private _CameraName As String
    Public ReadOnly Property CameraName As String
        Get
            Return objCamera.CameraName
        End Get
    End Property

    ''' <summary>
    ''' A null flag counts as not local, so the constructor opens the URL as an MJPEG stream.
    ''' </summary>
    Public ReadOnly Property isLocal As Boolean
        Get
            If IsNothing(objCamera.isLocal) Then
                Return False
            Else
                Return objCamera.isLocal
            End If
        End Get
    End Property

    Public Event SequenceChanged(sender As Camera, sequence As String)
    Public Event PersonDetected(sender As Camera, detectedObject As DetectedObject)
    Dim detector As New MotionDetector(New TwoFramesDifferenceDetector(), New MotionAreaHighlighting())
    ''' <summary>
    ''' Started on quiet frames and stopped on frames with motion, so its tick, which clears the
    ''' sequence, only fires after motion has stopped.
    ''' </summary>
    Dim tmr As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 500)}
    Dim aviWriter As New AVIWriter()


    ''' <summary>
    ''' objCamera must be non-null, because isLocal and URL read it. For a local camera, URL is
    ''' passed to VideoCaptureDevice as the device moniker.
    ''' </summary>
    Public Sub New(objCamera As Settings_Camera, ctx As FootfallCounterEntities)
        Me.objCamera = objCamera
        _ctx = ctx
        Dim ids As New FilterInfoCollection(FilterCategory.VideoInputDevice)
        Dim names As New List(Of String)
        For Each id As FilterInfo In ids
            names.Add(id.MonikerString)
        Next
        VideoPlayer = New AForge.Controls.VideoSourcePlayer()
        Dim _source As Object
        If Not isLocal Then
            _source = New AForge.Video.MJPEGStream(URL)
        Else
            _source = New AForge.Video.DirectShow.VideoCaptureDevice(URL)
        End If


        VideoPlayer.VideoSource = _source
        VideoPlayer.Start()
        AddHandler VideoPlayer.NewFrame, AddressOf newFrame
        AddHandler tmr.Tick, AddressOf tmr_Tick
    End Sub

    ''' <summary>
    ''' Stopping the timer here makes a tick clear the sequence once rather than repeatedly.
    ''' </summary>
    Private Sub ResetSequence()
        Sequence = ""
        RaiseEvent SequenceChanged(Me, Sequence)
        tmr.Stop()
    End Sub


    ''' <summary>
    ''' Runs for every frame the player delivers and stores it as LastFrame.
    ''' </summary>
    Private Sub newFrame(ByVal sender As Object, ByRef image As System.Drawing.Bitmap)
        _lastFrame = image
        If Not IsNothing(detector) Then
            Dim output As ProcessOutput = detector.ProcessFrame(image, DetectionSettings)
            Dim intMotionLevel As Integer = 1
            ' A letter is added only when its zone is at least 1 and strictly greater than both
            ' other zones. Ties add nothing: A=3, B=3, C=0 appends no letter.
            If output.movementA >= intMotionLevel Then
                If output.movementA > output.movementB And output.movementA > output.movementC Then
                    SequenceAppend("a")
                End If
            End If
            If output.movementB >= intMotionLevel Then

                If output.movementB > output.movementA And output.movementB > output.movementC Then
                    SequenceAppend("b")
                End If
            End If
            If output.movementC >= intMotionLevel Then
                If output.movementC > output.movementA And output.movementC > output.movementB Then
                    SequenceAppend("c")
                End If
            End If
            ' The test uses <=, so a frame with A=1, B=0, C=0 both appends "a" and starts the
            ' quiet timer.
            If output.movementA <= intMotionLevel And output.movementB <= intMotionLevel And output.movementC <= intMotionLevel Then
                tmr.Start()
            Else
                tmr.Stop()
            End If
            ' Only the exact order "abc" counts. Movement in the opposite direction builds "cba",
            ' which never matches.
            If Sequence = "abc" Then
                PeopleCounted += 1
                LastEntry = Now
                Dim objDetected As New DetectedObject()
                objDetected.CameraID = objCamera.CameraID
                objDetected.Time = Now
                objDetected.MotionLevel = Math.Round(output.motionLevel, 4)
                ' In debug mode a copy of the player's current frame is written as a JPEG named by
                ' TimeStampFileString, and its path is stored on the detection.
                If My.Settings.isDebug Then
                    ' Save the camera frame.
                    Dim strPath As String = "c:\temp\frames\"
                    If Not Directory.Exists(strPath) Then
                        Directory.CreateDirectory(strPath)
                    End If
                    Dim currentFrame As Bitmap = VideoPlayer.GetCurrentVideoFrame()
                    Dim bmFrame As New Bitmap(currentFrame)
                    Dim strTargetFilename As String = strPath & TimeStampFileString & ".jpg"
                    bmFrame.Save(strTargetFilename, Drawing.Imaging.ImageFormat.Jpeg)
                    bmFrame.Dispose()
                    currentFrame.Dispose()


                    objDetected.FileName = strTargetFilename

                End If
                ' The detection is saved and announced before the reset, so PersonDetected
                ' handlers still see the "abc" sequence.
                objDetected.Save()
                RaiseEvent PersonDetected(Me, objDetected)
                ResetSequence()

            End If
            RaiseEvent GotNewFrame(output)

        End If
        ' The frame time is recorded even when no detector is present, so Framerate reflects every
        ' frame received.
        incrementFrameRate()
    End Sub

    ''' <summary>
    ''' Below three letters every letter is appended, repeats included ("a" then "a" gives "aa"). At
    ''' three letters the window slides unless the new letter matches the last one. For example,
    ''' "bab" plus "c" becomes "abc" and is counted, while "abc" plus "c" stays unchanged.
    ''' </summary>
    Private Sub SequenceAppend(letter As String)
        If _Sequence.Length < 3 Then
            _Sequence = _Sequence & letter
        Else
            If _Sequence.Substring(_Sequence.Length - 1) <> letter Then
                _Sequence = _Sequence.Substring(1) & letter
            End If
        End If
        RaiseEvent SequenceChanged(Me, Sequence)

    End Sub


    ''' <summary>
    ''' This commits every pending change in the shared context, not just this camera's record.
    ''' </summary>
    Public Sub SaveChanges()
        ctx.SaveChanges()
    End Sub

    ''' <summary>
    ''' Polls up to 51 times at 100 ms intervals and returns early once the player reports that it
    ''' has stopped.
    ''' </summary>
    Public Sub CloseVideoSource()
        VideoPlayer.SignalToStop()
        ' wait up to ~ 5 seconds
        For i = 0 To 50
            Threading.Thread.Sleep(100)
            If VideoPlayer.IsRunning = False Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' A null isInverse is treated as False in the If test, so the first call sets it to True.
    ''' </summary>
    Public Sub Invert()
        If objCamera.isInverse Then
            objCamera.isInverse = False
        Else
            objCamera.isInverse = True
        End If
        SaveChanges()
    End Sub

    Public Sub Reorient()
        ' Will likely only ever have to reverse the subtraction order - vertical and horizontal.
        If objCamera.Orientation = "vertical" Then
            objCamera.Orientation = "horizontal"
        Else
            ' Handles the difference between Nothing and "horizontal", since not all cameras will have the Orientation value set.
            objCamera.Orientation = "vertical"
        End If
        SaveChanges()
    End Sub

    ''' <summary>
    ''' Fires only while the timer runs, which happens only after a frame with all zones at or below
    ''' 1.
    ''' </summary>
    Private Sub tmr_Tick()
        ResetSequence()
    End Sub
End Class
