' Stand-in for the terminal bridge library, which is not to be had here. The remote-settle bridge
' listens on TCP where the program subscribes it. Whatever connects (a terminal or a test harness)
' sends UTF-8 lines: a callback method's name, a space, and its one argument as XmlSerializer XML.
' Each line is answered with one line: the returned value as XML, OK for a Sub, or ERROR and why.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization

Public MustInherit Class PS_Terminal_Link_RemoteSettle_Callback
    Public MustOverride Function GetRemoteStationList(request As RemoteSettleTerminalService.RemoteStationListRequest) As RemoteSettleTerminalService.RemoteStationList
    Public MustOverride Function RemoteStationLock(request As RemoteSettleTerminalService.RemoteStationLockRequest) As RemoteSettleTerminalService.RemoteStationBillResponse
    Public MustOverride Sub RemoteStationUnLock(request As RemoteSettleTerminalService.RemoteStationLockRequest)
    Public MustOverride Function GetReceipt(request As RemoteSettleTerminalService.ReceiptRequest) As RemoteSettleTerminalService.Receipt
    Public MustOverride Sub RemoteStationOutcome(outcome As RemoteSettleTerminalService.TransactionFinalize)
    Public MustOverride Sub RemoteStationEOD(eodReport As RemoteSettleTerminalService.EODReport)
End Class

Public MustInherit Class PS_Terminal_Link_Callback
    Public MustOverride Function VerifySignature(signatureDetails As Service.SignatureDetails) As Service.SetSignatureState
    Public MustOverride Sub ReceivePrintRequest(request As Service.PrintIn)
    Public MustOverride Sub TerminalStatusReceived(status As Service.DeviceStatus)
    Public MustOverride Sub SubscribeStatus(comPort As String)
    Public MustOverride Function VerifyVoiceService(voiceDetails As Service.VoiceServiceDetails) As Service.SetVoiceState
End Class

Public Class PS_Terminal_Link_Bridge
    Public Shared ReadOnly Instance As New PS_Terminal_Link_Bridge()
    Friend Callback As PS_Terminal_Link_Callback

    Public Sub SetCallback(callback As PS_Terminal_Link_Callback)
        Me.Callback = callback
    End Sub
End Class

Public Class PS_Terminal_Link_RemoteSettleBridge
    Public Shared ReadOnly Instance As New PS_Terminal_Link_RemoteSettleBridge()
    Private _callback As PS_Terminal_Link_RemoteSettle_Callback
    Private _listener As TcpListener

    Public Sub SetCallback(callback As PS_Terminal_Link_RemoteSettle_Callback)
        _callback = callback
    End Sub

    Public Function Subscribe(authentication As RemoteSettleTerminalService.AuthenticationDetails, port As RemoteSettleTerminalService.TCPPortConfiguration, application As RemoteSettleTerminalService.ApplicationConfiguration) As RemoteSettleTerminalService.SubscriptionResultTypes
        Dim listener As New TcpListener(IPAddress.Any, port.Port)
        Try
            listener.Start()
        Catch e As SocketException
            Return RemoteSettleTerminalService.SubscriptionResultTypes.Failure
        End Try
        _listener = listener
        StartBackground(Sub()
                            Try
                                Do
                                    Dim client = listener.AcceptTcpClient()
                                    StartBackground(Sub() Serve(client))
                                Loop
                            Catch e As SocketException
                                ' Unsubscribe stopped the listener.
                            End Try
                        End Sub)
        Return RemoteSettleTerminalService.SubscriptionResultTypes.Success
    End Function

    Public Function Unsubscribe() As RemoteSettleTerminalService.UnsubscribeResultTypes
        _listener.Stop()
        Return RemoteSettleTerminalService.UnsubscribeResultTypes.Success
    End Function

    Private Shared Sub StartBackground(work As ThreadStart)
        Dim thread As New Thread(work) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim utf8 As New UTF8Encoding(False)
        Try
            Using client
                Dim reader As New StreamReader(client.GetStream(), utf8)
                Dim writer As New StreamWriter(client.GetStream(), utf8) With {.AutoFlush = True, .NewLine = vbLf}
                Dim line = reader.ReadLine()
                Do Until line Is Nothing
                    writer.WriteLine(Answer(line))
                    line = reader.ReadLine()
                Loop
            End Using
        Catch e As IOException
            ' The other side went away.
        End Try
    End Sub

    Private Function Answer(line As String) As String
        Dim name = line.Split(" "c)(0)
        Dim flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly
        Dim target As Object = _callback
        Dim method = GetType(PS_Terminal_Link_RemoteSettle_Callback).GetMethod(name, flags)
        If method Is Nothing Then
            target = PS_Terminal_Link_Bridge.Instance.Callback
            method = GetType(PS_Terminal_Link_Callback).GetMethod(name, flags)
        End If
        If method Is Nothing Then Return "ERROR Unknown request " & name
        Try
            Dim argument = New XmlSerializer(method.GetParameters()(0).ParameterType).Deserialize(New StringReader(line.Substring(name.Length)))
            Dim result = method.Invoke(target, {argument})
            If method.ReturnType Is GetType(Void) Then Return "OK"
            Dim text As New StringWriter()
            Using xml = XmlWriter.Create(text, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                Call New XmlSerializer(method.ReturnType).Serialize(xml, result)
            End Using
            Return text.ToString()
        Catch e As Exception
            Return "ERROR " & If(TypeOf e Is TargetInvocationException, e.InnerException, e).Message
        End Try
    End Function
End Class
