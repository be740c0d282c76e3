''' <summary>
''' The counter's end of the management service's duplex link.
''' </summary>
Public Class ManagementServiceCallback
    Implements ManagementService.IServiceCallback
End Class
