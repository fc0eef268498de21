' Runs a console session against the remote-settle bridge singleton. It registers a
' RemoteSettleTerminalCallback, subscribes with a TCP port configuration, waits for a key press,
' then unsubscribes. The callback is set before Subscribe so that requests arriving once the
' subscription is live have a handler. Run pauses two seconds after Unsubscribe before returning.
Imports PS.Terminal.Link.Bridge

Public Class RemoteSettleSample
    Public Sub Run()
        Dim ecrService = PS_Terminal_Link_RemoteSettleBridge.Instance

        SetCallback(ecrService)

        Console.WriteLine("Executing Subscribe.")

        ' Only the Subscribe call is timed, and the elapsed TimeSpan prints in its default
        ' hh:mm:ss.fffffff form.
        Dim s As DateTime = DateTime.Now
        Subscribe(ecrService)
        Console.WriteLine("That took " + DateTime.Now.Subtract(s).ToString())

        Console.WriteLine("The client has started, Please initiate requests from the TestHarness or a Terminal.")
        Console.WriteLine("Press any key to Unsubscribe and exit.")

        Console.ReadKey()

        Unsubscribe(ecrService)

        Threading.Thread.Sleep(2000)
    End Sub

    Private Sub SetCallback(ByVal ecrService As PS_Terminal_Link_RemoteSettleBridge)
        ecrService.SetCallback(New RemoteSettleTerminalCallback())
    End Sub

    ''' <summary>
    ''' service is typed Object, so Subscribe and Unsubscribe are bound at run time, and each
    ''' returned value is converted to the result enum on assignment.
    ''' </summary>
    Private Shared Sub Subscribe(ByVal service As Object)
        Dim result As RemoteSettleTerminalService.SubscriptionResultTypes
        result = service.Subscribe(New RemoteSettleTerminalService.AuthenticationDetails(), New RemoteSettleTerminalService.TCPPortConfiguration() With {.Port = 18101, .TerminalId = "TERMINAL_ID"}, New RemoteSettleTerminalService.ApplicationConfiguration() With {.TerminalBrandType = RemoteSettleTerminalService.TerminalBrandType.PAYMENTSENSE})
        Console.WriteLine("SubscribeResult - " + result.ToString())
    End Sub

    Private Shared Sub Unsubscribe(ByVal service As Object)
        Dim result As RemoteSettleTerminalService.UnsubscribeResultTypes = service.Unsubscribe()
        Console.WriteLine("Unsubscribe Result - " + result.ToString())
    End Sub

End Class
