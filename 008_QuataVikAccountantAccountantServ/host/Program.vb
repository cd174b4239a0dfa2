Imports System.ServiceModel
Imports System.ServiceModel.Description

''' <summary>
''' Opens AccountantService with ServiceHost at the base address and endpoint of its config
''' (the service's Web.config) and serves until the process is stopped.
''' </summary>
Module Program

    Sub Main()
        Dim host As New ServiceHost(GetType(AccountantService))
        ' Mono's ServiceHost takes no behaviour attribute of the service class but ServiceBehavior;
        ' the others (ExceptionShielding) are added here as .NET adds them.
        For Each behavior As IServiceBehavior In GetType(AccountantService).GetCustomAttributes(GetType(IServiceBehavior), True)
            If Not host.Description.Behaviors.Contains(behavior.GetType()) Then host.Description.Behaviors.Add(behavior)
        Next
        host.Open()
        For Each endpoint In host.Description.Endpoints
            Console.WriteLine("AccountantService listening at " & endpoint.Address.ToString())
        Next
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
