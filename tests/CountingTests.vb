Imports System.Drawing
Imports Xunit

''' <summary>
''' A camera as LoadCameras makes it, watching an MJPEG stream of a white block on black that crosses
''' zones a [20, 40), b [40, 60) and c [60, 80) of a 100-pixel-wide frame (centre 50, separation 20).
''' </summary>
Public Class CountingTests
    Private Shared Function Frame(blockLeft As Integer) As Bitmap
        Dim image As New Bitmap(100, 40)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(Color.Black)
            If blockLeft >= 0 Then g.FillRectangle(Brushes.White, blockLeft, 0, 20, 40)
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Streams a blank frame, then the block in each given place followed by a blank frame, and
    ''' returns the camera once every frame has been through it.
    ''' </summary>
    Private Shared Function WatchCrossing(ByRef entriesRaised As Integer, isInverse As Boolean, ParamArray blockLefts As Integer()) As Camera
        UseFreshCopy()
        Dim frames As New List(Of Bitmap) From {Frame(-1)}
        For Each blockLeft In blockLefts
            frames.Add(Frame(blockLeft))
            frames.Add(Frame(-1))
        Next
        Dim raised As Integer = 0
        Dim onEntry As NewEntryDetectedEventHandler = Sub() raised += 1
        AddHandler NewEntryDetected, onEntry
        Using server As New MjpegServer(frames)
            Dim ctx As New FootfallCounterEntities
            Dim record As New Settings_Camera With {.CameraName = "Door", .CameraURL = server.Url, .Separation = 20, .CenterPixel = 50, .Orientation = "horizontal", .isInverse = isInverse, .isDeleted = False}
            ctx.Settings_Camera.Add(record)
            ctx.SaveChanges()
            Dim cam As Camera = newCamera(record, ctx)
            Assert.True(server.Sent.WaitOne(15000))
            Threading.Thread.Sleep(500)
            cam.CloseVideoSource()
            RemoveHandler NewEntryDetected, onEntry
            entriesRaised = raised
            Return cam
        End Using
    End Function

    Private Shared Function UnsyncedEntries() As Integer
        Using ctx As New FootfallCounterEntities
            Return (From tbl In ctx.Entries Where tbl.isDBSynced = 0).Count()
        End Using
    End Function

    <SkippableFact>
    Public Sub BlockCrossingABCIsCountedOnceAndSaved()
        Dim raised As Integer
        Dim cam As Camera = WatchCrossing(raised, False, 20, 40, 60)

        Assert.Equal(1, cam.PeopleCounted)
        Assert.Equal(1, raised)
        Assert.Equal(1, UnsyncedEntries())

        cam.URL = "http://localhost/door.mjpg"
        Assert.Equal("http://localhost/door.mjpg", cam.objCamera.CameraURL)
    End Sub

    <SkippableFact>
    Public Sub BlockCrossingCBAIsNotCounted()
        Dim raised As Integer
        Dim cam As Camera = WatchCrossing(raised, False, 60, 40, 20)

        Assert.Equal(0, cam.PeopleCounted)
        Assert.Equal(0, raised)
        Assert.Equal(0, UnsyncedEntries())
    End Sub

    <SkippableFact>
    Public Sub InvertedCameraCountsBlockCrossingCBA()
        Dim raised As Integer
        Dim cam As Camera = WatchCrossing(raised, True, 60, 40, 20)

        Assert.Equal(1, cam.PeopleCounted)
        Assert.Equal(1, UnsyncedEntries())
    End Sub
End Class
