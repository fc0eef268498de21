Imports System.Net.Sockets

Public Module Program
    ''' <summary>
    ''' True once the till has connected on ACTIVETCPCLIENT; TerminalCallback passes its events on then.
    ''' </summary>
    Public ACTIVECBSTATUS As Boolean
    Public ACTIVETCPCLIENT As TcpClient

    Sub Main()
        Dim sample As New RemoteSettleSample()
        sample.Run()
    End Sub

End Module
