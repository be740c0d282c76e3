' Stand-in for AForge.Video.VFW, which no registry serves: the counter only creates an AVIWriter.
Namespace AForge.Video.VFW
    Public Class AVIWriter
    End Class
End Namespace
