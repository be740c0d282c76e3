' Stand-in for AForge.Controls, which no registry serves: a Windows Forms control that plays a video
' source, with only the members that the counter calls.
Imports System.Drawing
Imports System.Windows.Forms
Imports AForge.Video

Namespace AForge.Controls
    Public Delegate Sub NewFrameHandler(sender As Object, ByRef image As Bitmap)

    ''' <summary>
    ''' Shows the latest frame of its video source. NewFrame is raised for each frame, on the source's
    ''' thread, before the frame is painted, so a handler may change or replace the image shown.
    ''' </summary>
    Public Class VideoSourcePlayer
        Inherits Control

        Private _videoSource As IVideoSource
        Private currentFrame As Bitmap
        Private ReadOnly frameLock As New Object

        Public Event NewFrame As NewFrameHandler

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.Black
        End Sub

        Public Property VideoSource As IVideoSource
            Get
                Return _videoSource
            End Get
            Set(value As IVideoSource)
                If _videoSource IsNot Nothing Then RemoveHandler _videoSource.NewFrame, AddressOf videoSource_NewFrame
                _videoSource = value
                If _videoSource IsNot Nothing Then AddHandler _videoSource.NewFrame, AddressOf videoSource_NewFrame
            End Set
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _videoSource IsNot Nothing AndAlso _videoSource.IsRunning
            End Get
        End Property

        Public Sub Start()
            If _videoSource IsNot Nothing Then _videoSource.Start()
        End Sub

        Public Sub SignalToStop()
            If _videoSource IsNot Nothing Then _videoSource.SignalToStop()
        End Sub

        ''' <summary>
        ''' A copy of the frame shown, or Nothing before the first frame.
        ''' </summary>
        Public Function GetCurrentVideoFrame() As Bitmap
            SyncLock frameLock
                If currentFrame Is Nothing Then Return Nothing
                Return CType(currentFrame.Clone(), Bitmap)
            End SyncLock
        End Function

        Private Sub videoSource_NewFrame(sender As Object, frame As Bitmap)
            RaiseEvent NewFrame(Me, frame)
            SyncLock frameLock
                currentFrame = frame
            End SyncLock
            If IsHandleCreated Then Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            SyncLock frameLock
                If currentFrame IsNot Nothing Then e.Graphics.DrawImage(currentFrame, ClientRectangle)
            End SyncLock
            MyBase.OnPaint(e)
        End Sub
    End Class
End Namespace
