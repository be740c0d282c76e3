Option Strict On
Option Explicit On

Namespace ManagementService

    ''' <summary>
    ''' The counter's contract; CallbackContract lets the service reach each caller back over the
    ''' channel it opened.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ManagementService.IService", CallbackContract:=GetType(ManagementService.IServiceCallback))>
    Public Interface IService

        ''' <summary>
        ''' One-way: Join returns once sent, awaiting no reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(IsOneWay:=True, Action:="http://tempuri.org/IService/Join")>
        Sub Join()
    End Interface

    ''' <summary>
    ''' With no operations, the service can hold callback channels but call nothing on them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    Public Interface IServiceCallback
    End Interface

    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    Partial Public Class ServiceClient
        Inherits System.ServiceModel.DuplexClientBase(Of ManagementService.IService)
        Implements ManagementService.IService

        ''' <summary>
        ''' The instance context holds the object answering callbacks; the duplex base needs it to
        ''' open the link.
        ''' </summary>
        Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext)
            MyBase.New(callbackInstance)
        End Sub

        Public Sub Join() Implements ManagementService.IService.Join
            MyBase.Channel.Join()
        End Sub
    End Class
End Namespace
