' Stand-in for AForge.Video.DirectShow, which no registry serves. There is no DirectShow here and a
' capture device is not rebuilt: the collection lists no devices, and a device delivers no frames.
Imports System.Collections.ObjectModel

Namespace AForge.Video.DirectShow
    Public Class FilterCategory
        ''' <summary>
        ''' The DirectShow category of video input devices.
        ''' </summary>
        Public Shared ReadOnly VideoInputDevice As New Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86")
    End Class

    Public Class FilterInfo
        Public Property Name As String
        Public Property MonikerString As String
    End Class

    Public Class FilterInfoCollection
        Inherits Collection(Of FilterInfo)

        Public Sub New(category As Guid)
        End Sub
    End Class

    Public Class VideoCaptureDevice
        Implements IVideoSource

        Private running As Boolean

        Public Event NewFrame As NewFrameEventHandler Implements IVideoSource.NewFrame

        Public Sub New(deviceMoniker As String)
        End Sub

        Public ReadOnly Property IsRunning As Boolean Implements IVideoSource.IsRunning
            Get
                Return running
            End Get
        End Property

        Public Sub Start() Implements IVideoSource.Start
            running = True
        End Sub

        Public Sub SignalToStop() Implements IVideoSource.SignalToStop
            running = False
        End Sub
    End Class
End Namespace
