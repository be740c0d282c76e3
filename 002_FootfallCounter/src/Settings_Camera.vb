Option Strict On
Option Explicit On

Imports System

Partial Public Class Settings_Camera
    Public Property CameraID() As Long
    Public Property CameraName() As String
    ''' <summary>
    ''' An MJPEG URL, or a local device's moniker when isLocal.
    ''' </summary>
    Public Property CameraURL() As String
    Public Property Separation() As Long
    Public Property Orientation() As String
    Public Property isInverse() As Nullable(Of Boolean)
    Public Property CenterPixel() As Nullable(Of Long)
    Public Property isLocal() As Nullable(Of Boolean)
    Public Property isDeleted() As Nullable(Of Boolean)

End Class
