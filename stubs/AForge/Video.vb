' Stand-in for AForge.Video, which no registry serves: the video-source interface and an MJPEG stream
' reader, with only the members that the counter calls.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Threading

Namespace AForge.Video
    Public Delegate Sub NewFrameEventHandler(sender As Object, frame As Bitmap)

    ''' <summary>
    ''' What MJPEGStream and VideoCaptureDevice share: frames arrive through NewFrame on a thread of
    ''' the source's own.
    ''' </summary>
    Public Interface IVideoSource
        Event NewFrame As NewFrameEventHandler
        Sub Start()
        Sub SignalToStop()
        ReadOnly Property IsRunning As Boolean
    End Interface

    ''' <summary>
    ''' Reads a multipart MJPEG stream over HTTP and raises NewFrame with each part's JPEG image. A lost
    ''' connection is opened again until SignalToStop.
    ''' </summary>
    Public Class MJPEGStream
        Implements IVideoSource

        Private ReadOnly source As String
        Private worker As Thread
        Private stopEvent As ManualResetEvent
        Private request As HttpWebRequest

        Public Event NewFrame As NewFrameEventHandler Implements IVideoSource.NewFrame

        Public Sub New(source As String)
            Me.source = source
        End Sub

        Public ReadOnly Property IsRunning As Boolean Implements IVideoSource.IsRunning
            Get
                Return worker IsNot Nothing AndAlso worker.IsAlive
            End Get
        End Property

        Public Sub Start() Implements IVideoSource.Start
            If IsRunning Then Exit Sub
            stopEvent = New ManualResetEvent(False)
            worker = New Thread(AddressOf ReadStream) With {.IsBackground = True, .Name = source}
            worker.Start()
        End Sub

        Public Sub SignalToStop() Implements IVideoSource.SignalToStop
            If stopEvent Is Nothing Then Exit Sub
            stopEvent.Set()
            Dim current = request
            If current IsNot Nothing Then current.Abort()
        End Sub

        Private Sub ReadStream()
            Do Until stopEvent.WaitOne(0)
                Try
                    request = CType(WebRequest.Create(source), HttpWebRequest)
                    Using response As WebResponse = request.GetResponse(),
                          stream As New BufferedStream(response.GetResponseStream())
                        Dim contentType As String = response.ContentType
                        Dim boundary As String = contentType.Substring(contentType.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase) + 9).Trim(""""c).TrimStart("-"c)
                        ReadParts(stream, boundary)
                    End Using
                Catch ex As Exception
                    ' Refused, lost or stopped: tried again after a pause unless stopping.
                End Try
                stopEvent.WaitOne(500)
            Loop
        End Sub

        ''' <summary>
        ''' Each part: the boundary line (dashes, then the boundary), headers up to a blank line, then the JPEG image, as long as
        ''' Content-Length says or, without it, up to the image's end marker.
        ''' </summary>
        Private Sub ReadParts(stream As Stream, boundary As String)
            Do Until stopEvent.WaitOne(0)
                Dim line As String = ReadLine(stream)
                If line Is Nothing Then Exit Sub
                If line.StartsWith("--") AndAlso line.TrimStart("-"c).StartsWith(boundary) Then
                    Dim length As Integer = -1
                    Do
                        line = ReadLine(stream)
                        If line Is Nothing Then Exit Sub
                        If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim())
                    Loop Until line = ""
                    Dim jpeg As Byte() = If(length >= 0, ReadBytes(stream, length), ReadToImageEnd(stream))
                    If jpeg Is Nothing Then Exit Sub
                    Using memory As New MemoryStream(jpeg), decoded As Image = Image.FromStream(memory)
                        RaiseEvent NewFrame(Me, New Bitmap(decoded))
                    End Using
                End If
            Loop
        End Sub

        Private Shared Function ReadLine(stream As Stream) As String
            Dim bytes As New MemoryStream
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            Do Until b < 0 OrElse b = 10
                If b <> 13 Then bytes.WriteByte(CByte(b))
                b = stream.ReadByte()
            Loop
            Return System.Text.Encoding.ASCII.GetString(bytes.ToArray())
        End Function

        Private Shared Function ReadBytes(stream As Stream, length As Integer) As Byte()
            Dim buffer(length - 1) As Byte
            Dim done As Integer = 0
            Do While done < length
                Dim count As Integer = stream.Read(buffer, done, length - done)
                If count <= 0 Then Return Nothing
                done += count
            Loop
            Return buffer
        End Function

        Private Shared Function ReadToImageEnd(stream As Stream) As Byte()
            Dim bytes As New MemoryStream
            Dim previous As Integer = -1
            Do
                Dim b As Integer = stream.ReadByte()
                If b < 0 Then Return Nothing
                bytes.WriteByte(CByte(b))
                If previous = &HFF AndAlso b = &HD9 Then Return bytes.ToArray()
                previous = b
            Loop
        End Function
    End Class
End Namespace
