Imports PS.Terminal.Link.Bridge
Imports System.Net
Imports System.Net.Sockets

Public Module Program
    ''' <summary>
    ''' True once the till has connected on ACTIVETCPCLIENT; TerminalCallback passes its events on then.
    ''' </summary>
    Public ACTIVECBSTATUS As Boolean
    Public ACTIVETCPCLIENT As TcpClient

    Sub Main()
        ' One till, accepted in the background on the TillPort setting.
        Dim till As New TcpListener(IPAddress.Any, CInt(System.Configuration.ConfigurationManager.AppSettings("TillPort")))
        till.Start()
        till.BeginAcceptTcpClient(Sub(result)
                                      ACTIVETCPCLIENT = till.EndAcceptTcpClient(result)
                                      ACTIVECBSTATUS = True
                                  End Sub, Nothing)

        PS_Terminal_Link_Bridge.Instance.SetCallback(New TerminalCallback())

        Dim sample As New RemoteSettleSample()
        sample.Run()
    End Sub

End Module
