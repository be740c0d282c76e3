' Stand-in for AForge.Vision.Motion, which no registry serves, with the zone split that the counter's
' Camera reads: the motion detector marks what changed between frames and measures it in zones a, b, c.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace AForge.Vision.Motion
    ''' <summary>
    ''' The camera's settings for one frame. Zones are separation pixels wide.
    ''' </summary>
    Public Class DetectionSettings
        Public Property separation As Integer
        Public Property orientation As String
        Public Property isInverse As Boolean
        Public Property centrePixel As Integer
        Public Property isDebug As Boolean
    End Class

    ''' <summary>
    ''' Movements are the percentage of each zone's pixels that changed; motionLevel is the fraction of
    ''' the whole frame that changed.
    ''' </summary>
    Public Class ProcessOutput
        Public Property movementA As Double
        Public Property movementB As Double
        Public Property movementC As Double
        Public Property motionLevel As Double
    End Class

    ''' <summary>
    ''' Marks the pixels whose grey level changed by more than DifferenceThreshold since the previous
    ''' frame. The first frame, or one of another size, marks nothing.
    ''' </summary>
    Public Class TwoFramesDifferenceDetector
        Public Property DifferenceThreshold As Integer = 15
        Private previous As Byte()

        Public Function ProcessFrame(grey As Byte()) As Boolean()
            Dim changed(grey.Length - 1) As Boolean
            If previous IsNot Nothing AndAlso previous.Length = grey.Length Then
                For i As Integer = 0 To grey.Length - 1
                    changed(i) = Math.Abs(CInt(grey(i)) - CInt(previous(i))) > DifferenceThreshold
                Next
            End If
            previous = grey
            Return changed
        End Function
    End Class

    ''' <summary>
    ''' Paints the changed pixels of a 24-bit frame in red.
    ''' </summary>
    Public Class MotionAreaHighlighting
        Public Sub ProcessFrame(pixels As Byte(), stride As Integer, width As Integer, changed As Boolean())
            For i As Integer = 0 To changed.Length - 1
                If changed(i) Then
                    Dim offset As Integer = (i \ width) * stride + (i Mod width) * 3
                    pixels(offset) = 0
                    pixels(offset + 1) = 0
                    pixels(offset + 2) = 255
                End If
            Next
        End Sub
    End Class

    Public Class MotionDetector
        Private ReadOnly detector As TwoFramesDifferenceDetector
        Private ReadOnly highlighting As MotionAreaHighlighting

        Public Sub New(detector As TwoFramesDifferenceDetector, highlighting As MotionAreaHighlighting)
            Me.detector = detector
            Me.highlighting = highlighting
        End Sub

        ''' <summary>
        ''' Zones lie along x ("horizontal", also when empty) or along y ("vertical"): b centred on
        ''' centrePixel, a before it and c after it; isInverse swaps a and c. Outside debug the frame
        ''' is changed in place to show its motion; in debug it is left as it came.
        ''' </summary>
        Public Function ProcessFrame(image As Bitmap, settings As DetectionSettings) As ProcessOutput
            Dim width As Integer = image.Width, height As Integer = image.Height
            Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Try
                Dim pixels(data.Stride * height - 1) As Byte
                Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
                Dim grey(width * height - 1) As Byte
                For y As Integer = 0 To height - 1
                    For x As Integer = 0 To width - 1
                        Dim offset As Integer = y * data.Stride + x * 3
                        grey(y * width + x) = CByte((pixels(offset + 2) * 299 + pixels(offset + 1) * 587 + pixels(offset) * 114) \ 1000)
                    Next
                Next
                Dim changed As Boolean() = detector.ProcessFrame(grey)

                Dim vertical As Boolean = settings.orientation = "vertical"
                Dim zoneStart As Integer = settings.centrePixel - (3 * settings.separation) \ 2
                Dim zonePixels(2), zoneChanged(2), totalChanged As Integer
                For i As Integer = 0 To changed.Length - 1
                    Dim position As Integer = If(vertical, i \ width, i Mod width)
                    If changed(i) Then totalChanged += 1
                    If settings.separation > 0 AndAlso position >= zoneStart AndAlso position < zoneStart + 3 * settings.separation Then
                        Dim zone As Integer = (position - zoneStart) \ settings.separation
                        zonePixels(zone) += 1
                        If changed(i) Then zoneChanged(zone) += 1
                    End If
                Next
                Dim movement(2) As Double
                For zone As Integer = 0 To 2
                    If zonePixels(zone) > 0 Then movement(zone) = 100.0 * zoneChanged(zone) / zonePixels(zone)
                Next
                If settings.isInverse Then Array.Reverse(movement)

                If Not settings.isDebug Then
                    highlighting.ProcessFrame(pixels, data.Stride, width, changed)
                    Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
                End If
                Return New ProcessOutput With {.movementA = movement(0), .movementB = movement(1), .movementC = movement(2),
                                               .motionLevel = If(changed.Length = 0, 0, totalChanged / changed.Length)}
            Finally
                image.UnlockBits(data)
            End Try
        End Function
    End Class
End Namespace
