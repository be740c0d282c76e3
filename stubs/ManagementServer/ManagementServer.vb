' Stand-in for the management server, a server that commands other machines and is not rebuilt here: a
' console program hosting the duplex service that the counter joins. It only records who has joined.
Imports System.ServiceModel

Namespace ManagementService
    <ServiceContract(CallbackContract:=GetType(IServiceCallback))>
    Public Interface IService
        <OperationContract(IsOneWay:=True)>
        Sub Join()
    End Interface

    Public Interface IServiceCallback
    End Interface

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class Service
        Implements IService

        Private ReadOnly members As New List(Of IServiceCallback)

        Public Sub Join() Implements IService.Join
            Dim member As IServiceCallback = OperationContext.Current.GetCallbackChannel(Of IServiceCallback)()
            SyncLock members
                If Not members.Contains(member) Then members.Add(member)
                Console.WriteLine("{0:T} a counter joined ({1} joined)", Now, members.Count)
            End SyncLock
        End Sub
    End Class

    Module Program
        Public Const Address As String = "net.tcp://localhost:8733/ManagementService"

        Sub Main()
            Using host As New ServiceHost(New Service())
                host.AddServiceEndpoint(GetType(IService), New NetTcpBinding(), Address)
                host.Open()
                Console.WriteLine("Management service at " & Address & ". Press Enter to stop.")
                Console.ReadLine()
            End Using
        End Sub
    End Module
End Namespace
