' Handles terminal-link callbacks by logging them to the console. When ACTIVECBSTATUS is True,
' each event is also relayed as a CRLF-terminated ASCII message over the stream of
' ACTIVETCPCLIENT. Signature verification is the only callback here that reads a reply from that
' stream and turns it into a signature state. Print requests are appended to a receipt file, and
' its directory is announced afterwards. Status updates are also kept in LastStatus.
Imports PS.Terminal.Link.Bridge
Imports System.Net.Sockets

Public Class TerminalCallback
    Inherits PS_Terminal_Link_Callback
    ''' <summary>
    ''' _terminalId is Shared, so each new instance overwrites it with the TerminalId app setting.
    ''' </summary>
    Private Shared _terminalId As String
    ''' <summary>
    ''' Holds the most recent status passed to TerminalStatusReceived and is set before anything is
    ''' sent or printed.
    ''' </summary>
    Public LastStatus As Service.DeviceStatus

    Public Sub New()
        _terminalId = Configuration.ConfigurationManager.AppSettings("TerminalId")
    End Sub

    Public Overrides Function VerifySignature(ByVal signatureDetails As Service.SignatureDetails) As Service.SetSignatureState
        Dim RESPnum As Int16
        Dim SignatureResponse As Service.SignatureState

        'Callback result selection
        If ACTIVECBSTATUS = True Then
            Dim stream As NetworkStream = ACTIVETCPCLIENT.GetStream()

            Dim request As [Byte]() = System.Text.Encoding.ASCII.GetBytes("PS/VERIFYSIGNATURE:" & vbCrLf)
            stream.Write(request, 0, request.Length)

            Dim hReply As String = ""
            ' VB array bounds are inclusive, so this buffer holds 10025 bytes, and the whole
            ' buffer is decoded on each pass.
            Dim response As [Byte]() = New [Byte](10024) {}
            Try
                RESPnum = 0
                ' Reads at most three times, until the marker is found.
                Do While hReply.IndexOf("PS_CON_RESP:") < 0 And RESPnum < 3
                    ' Read blocks until data arrives; if three passes never contain PS_CON_RESP:,
                    ' the reply falls through to the NotAccepted branch.
                    stream.Read(response, 0, response.Length)
                    hReply = System.Text.Encoding.ASCII.GetString(response)    'translate the response buffer into a string
                    RESPnum = RESPnum + 1
                Loop
                ' Only the digit after PS_CON_RESP: picks the state: 0 gives Accepted, 1 gives
                ' Cancelled, and anything else or no marker gives NotAccepted. For example, a
                ' reply containing PS_CON_RESP:1 returns Cancelled and sends back INFO/Signature
                ' Rejected.
                If hReply.IndexOf("PS_CON_RESP:0") >= 0 Then
                    SignatureResponse = Service.SignatureState.Accepted
                    request = System.Text.Encoding.ASCII.GetBytes("INFO/Signature Confirmed" & vbCrLf)
                ElseIf hReply.IndexOf("PS_CON_RESP:1") >= 0 Then
                    SignatureResponse = Service.SignatureState.Cancelled
                    request = System.Text.Encoding.ASCII.GetBytes("INFO/Signature Rejected" & vbCrLf)
                Else
                    SignatureResponse = Service.SignatureState.NotAccepted
                    request = System.Text.Encoding.ASCII.GetBytes("INFO/Signature Not Accepted" & vbCrLf)
                End If
                stream.Write(request, 0, request.Length)
            Catch e As Exception
                ' Any exception while reading or writing the stream yields NotAccepted instead of
                ' escaping the callback.
                SignatureResponse = Service.SignatureState.NotAccepted
            End Try
        Else
            Console.WriteLine("Specify transaction type:")
            Console.WriteLine("0 - Accepted")
            Console.WriteLine("1 - Cancelled")
            Console.WriteLine("2 - NotAccepted")
            Dim item = "2"
            Select Case item
                Case "0"
                    SignatureResponse = Service.SignatureState.Accepted
                Case "1"
                    SignatureResponse = Service.SignatureState.Cancelled
                Case "2"
                    SignatureResponse = Service.SignatureState.NotAccepted
            End Select
        End If

        Return New Service.SetSignatureState With {.State = SignatureResponse}
    End Function

    Public Overrides Sub ReceivePrintRequest(ByVal request As Service.PrintIn)
        ' The printed path and the relative paths below all resolve against the current directory.
        Console.WriteLine("Writing print request to " & IO.Directory.GetCurrentDirectory() & "\..\PSConnect\Logs\receipt.txt")
        System.IO.Directory.CreateDirectory("..\PSConnect\Logs\")
        ' AppendText keeps earlier receipts, so each print request adds its receipts after them.
        Dim logFile As System.IO.StreamWriter = System.IO.File.AppendText("..\PSConnect\Logs\receipt.txt")
        For Each receipt As Service.Receipt In request.Receipts
            ' Receipts of any other type get no header line, but their lines are still written.
            If receipt.Type = Service.ReceiptType.Customer Then
                logFile.WriteLine("Customer copy")
            ElseIf receipt.Type = Service.ReceiptType.Merchant Then
                logFile.WriteLine("Merchant copy")
            End If

            For Each lineItem As Service.LineItem In receipt.Lines
                logFile.WriteLine(lineItem.Text)
                ' For a VoidWhenCopy graphic, the line's Text is written first and a [VOID BOX]
                ' marker follows it.
                If (lineItem.ContentType = Service.ContentType.Graphic AndAlso lineItem.GraphicType = Service.GraphicType.VoidWhenCopy) Then
                    logFile.WriteLine("[VOID BOX]")
                End If
            Next
        Next
        logFile.Close()

        If ACTIVECBSTATUS = True Then
            Dim stream As NetworkStream = ACTIVETCPCLIENT.GetStream()
            ' Only the directory is sent; the file was closed above, so its content is flushed
            ' before it is announced.
            Dim printMessage As Byte() = System.Text.Encoding.ASCII.GetBytes("PRINT/DIR:" & IO.Directory.GetCurrentDirectory() & "\..\PSConnect\Logs\" & vbCrLf)
            stream.Write(printMessage, 0, printMessage.Length)
            Threading.Thread.Sleep(10)
        End If
        Console.WriteLine("Receipts Attached = " & ACTIVECBSTATUS.ToString())

    End Sub

    Public Overrides Sub TerminalStatusReceived(ByVal status As Service.DeviceStatus)
        LastStatus = status
        If ACTIVECBSTATUS = True Then
            Dim stream As NetworkStream = ACTIVETCPCLIENT.GetStream()
            Dim request As [Byte]() = System.Text.Encoding.ASCII.GetBytes("INFO/STATUS:" & status.ToString & vbCrLf)
            stream.Write(request, 0, request.Length)
        End If
        Console.WriteLine(String.Format("Terminal Status callback - {0}", status.ToString()))
    End Sub

    ''' <summary>
    ''' Relays the port being scanned to the TCP client when active, and always logs it to the
    ''' console.
    ''' </summary>
    Public Overrides Sub SubscribeStatus(ByVal comPort As String)
        If ACTIVECBSTATUS = True Then
            Dim stream As NetworkStream = ACTIVETCPCLIENT.GetStream()
            Dim request As [Byte]() = System.Text.Encoding.ASCII.GetBytes("INFO/Detecting Paymentsense terminal on " & comPort & " Port." & vbCrLf)
            stream.Write(request, 0, request.Length)
        End If
        Console.WriteLine(String.Format("SubscribeStatus Status callback - Detecting Paymentsense terminal on {0} Port. Please wait...", comPort))
    End Sub

    Public Overrides Function VerifyVoiceService(ByVal voiceDetails As Service.VoiceServiceDetails) As Service.SetVoiceState
        ' Always declines voice authorisation, returning an empty code.
        Return New Service.SetVoiceState() With {.State = Service.VoiceState.NotAccepted, .Code = ""}
    End Function

End Class
