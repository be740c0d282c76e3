Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Timers
Module ManagementServiceHandler
    Private client As New Footfall_Counter.ManagementService.ServiceClient(New InstanceContext(New ManagementServiceCallback))
    Public Event LoggedIn()
    Public Sub InitManagementServiceHandler()
        Dim tmr As New Timer
        AddHandler tmr.Elapsed, Sub()
                                    ' Only a faulted, closed or never-opened client is replaced, and
                                    ' the old one aborted. A failed Open or Join aborts the client,
                                    ' so both are retried on the next tick, every 3 seconds.
                                    If client.State = CommunicationState.Faulted Or client.State = CommunicationState.Closed Or client.State = CommunicationState.Created Then
                                        client.Abort()
                                        client = New Footfall_Counter.ManagementService.ServiceClient(New InstanceContext(New ManagementServiceCallback))
                                        Try
                                            client.Open()
                                            client.Join()
                                        Catch ex As Exception
                                            client.Abort()
                                        End Try
                                    End If
                                End Sub
        tmr.AutoReset = True
        tmr.Interval = 3000
        ' In low CPU mode the timer never starts, so no connection is attempted here.
        If My.Application.isLowCPUMode = False Then
            tmr.Start()
        End If
    End Sub
End Module
