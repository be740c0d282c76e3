Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Serves one MJPEG stream on 127.0.0.1: each frame once, as a part of its own, then holds the
''' connection open until disposed.
''' </summary>
Friend Class MjpegServer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which the constructor reads back after Start to
    ''' build Url.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Keeps the serving thread, and so the open connection, waiting until Dispose sets it.
    ''' </summary>
    Private ReadOnly closing As New ManualResetEvent(False)
    ''' <summary>
    ''' Set once the last frame has been written, so a test can wait until every frame has gone out.
    ''' </summary>
    Public ReadOnly Sent As New ManualResetEvent(False)
    Public ReadOnly Url As String

    Public Sub New(frames As IEnumerable(Of Bitmap))
        Dim jpegs As New List(Of Byte())
        For Each frame In frames
            Using memory As New MemoryStream
                frame.Save(memory, ImageFormat.Jpeg)
                jpegs.Add(memory.ToArray())
            End Using
        Next
        listener.Start()
        Url = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/video.mjpg"
        ' A background thread does not keep the test process alive if Dispose is never called.
        Call New Thread(Sub() Serve(jpegs)) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve(jpegs As List(Of Byte()))
        ' Only one client is ever accepted; later connections get no reply.
        Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
            Dim request As New StreamReader(stream)
            ' Skips the request headers up to the blank line; at end of stream ReadLine gives
            ' Nothing, which VB compares equal to "", so the loop also ends there.
            Do While request.ReadLine() <> ""
            Loop
            Write(stream, "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: multipart/x-mixed-replace; boundary=frame" & vbCrLf & vbCrLf)
            ' The pauses here and after each part spread the writes out in time, rather than
            ' sending all parts in one burst.
            Thread.Sleep(300)
            For Each jpeg In jpegs
                Write(stream, "--frame" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: " & jpeg.Length & vbCrLf & vbCrLf)
                stream.Write(jpeg, 0, jpeg.Length)
                Write(stream, vbCrLf)
                Thread.Sleep(100)
            Next
            Sent.Set()
            ' After Dispose, the Using closes the client and stream.
            closing.WaitOne()
        End Using
    End Sub

    Private Shared Sub Write(stream As Stream, text As String)
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closing.Set()
        listener.Stop()
    End Sub
End Class
