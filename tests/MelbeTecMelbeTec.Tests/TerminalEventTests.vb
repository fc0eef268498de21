Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>The terminal's events, sent to the running program, and what a connected till gets of them.</summary>
Public Class TerminalEventTests

    ''' <summary>
    ''' Each row gives what the till sends back, the signature state the terminal should get, and
    ''' the info line the till then receives. A reply without the PS_CON_RESP: marker ends as
    ''' NotAccepted.
    ''' </summary>
    <Theory>
    <InlineData("PS_CON_RESP:0", "Accepted", "INFO/Signature Confirmed")>
    <InlineData("xPS_CON_RESP:1", "Cancelled", "INFO/Signature Rejected")>
    <InlineData("xNO ANSWER", "NotAccepted", "INFO/Signature Not Accepted")>
    Public Sub VerifiesASignatureWithTheTill(answer As String, state As String, info As String)
        Dim tillLines As StreamReader = Nothing
        ' ConnectTill waits half a second so that the program's background accept has stored the
        ' till connection and set ACTIVECBSTATUS before the terminal event is sent.
        Using program As New RunningProgram(), till = RunningProgram.ConnectTill(tillLines)
            ' Send blocks until VerifySignature returns, and that waits on the till's answer
            ' written below. It therefore runs on a task, and its result is read only after the
            ' till has answered.
            Dim reply = Task.Run(Function() program.Send("VerifySignature <SignatureDetails />"))
            Assert.Equal("PS/VERIFYSIGNATURE:", tillLines.ReadLine())
            ' The answer is written without a line ending, so the program must find the marker in
            ' the raw bytes rather than in a whole line.
            Dim bytes = Encoding.ASCII.GetBytes(answer)
            till.GetStream().Write(bytes, 0, bytes.Length)
            ' With no marker the program reads on, so the till says it has no more to say.
            If Not answer.Contains("PS_CON_RESP:") Then till.Client.Shutdown(SocketShutdown.Send)
            Assert.Contains("<State>" & state & "</State>", reply.Result)
            Assert.Equal(info, tillLines.ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub DoesNotAcceptASignatureWithNoTill()
        ' No till connects, so ACTIVECBSTATUS stays False and the signature must come back as
        ' NotAccepted without any till exchange.
        Using program As New RunningProgram()
            Assert.Contains("<State>NotAccepted</State>", program.Send("VerifySignature <SignatureDetails />"))
        End Using
    End Sub

    <Fact>
    Public Sub LogsAPrintRequestAndTellsTheTillWhere()
        ' Folder is src/bin/Debug, so the log folder is src/bin/PSConnect/Logs. The old
        ' receipt.txt is removed so that the content check sees only this run's file.
        Dim logs = Path.GetFullPath(Path.Combine(RunningProgram.Folder, "..", "PSConnect", "Logs"))
        File.Delete(Path.Combine(logs, "receipt.txt"))
        Dim tillLines As StreamReader = Nothing
        Using program As New RunningProgram(), till = RunningProgram.ConnectTill(tillLines)
            Assert.Equal("OK", program.Send("ReceivePrintRequest <PrintIn><Receipts>" &
                "<Receipt><Type>Customer</Type><Lines><LineItem><Text>Thank you</Text></LineItem><LineItem><ContentType>Graphic</ContentType><GraphicType>VoidWhenCopy</GraphicType></LineItem></Lines></Receipt>" &
                "<Receipt><Type>Merchant</Type><Lines><LineItem><Text>Signed</Text></LineItem></Lines></Receipt></Receipts></PrintIn>"))
            Dim directory = tillLines.ReadLine()
            Assert.StartsWith("PRINT/DIR:", directory)
            ' The folder the till is told about may use backslashes. It is turned into forward
            ' slashes, made full and stripped of a trailing slash before being compared with the
            ' expected path.
            Assert.Equal(logs, Path.GetFullPath(directory.Substring("PRINT/DIR:".Length).Replace("\"c, "/"c)).TrimEnd("/"c))
            ' Each receipt starts with a line naming its type and " copy", and text lines follow
            ' as sent. The VoidWhenCopy graphic line has no text and shows as an empty line
            ' followed by "[VOID BOX]".
            Assert.Equal({"Customer copy", "Thank you", "", "[VOID BOX]", "Merchant copy", "Signed"}, File.ReadAllLines(Path.Combine(logs, "receipt.txt")))
            ' The console message joins Folder with a backslash-separated relative path, so the
            ' expected text is built the same way rather than normalised.
            Assert.Contains("Writing print request to " & RunningProgram.Folder & "\..\PSConnect\Logs\receipt.txt", program.WaitFor("Receipts Attached = True"))
        End Using
    End Sub

    <Fact>
    Public Sub PassesTheTerminalStatusToTheTill()
        Dim tillLines As StreamReader = Nothing
        Using program As New RunningProgram(), till = RunningProgram.ConnectTill(tillLines)
            ' XmlSerializer writes an enum argument as an element named after its type, so the
            ' status travels as <DeviceStatus>Connected</DeviceStatus>.
            Assert.Equal("OK", program.Send("TerminalStatusReceived <DeviceStatus>Connected</DeviceStatus>"))
            Assert.Equal("INFO/STATUS:Connected", tillLines.ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub PassesTheTerminalDetectionToTheTill()
        Dim tillLines As StreamReader = Nothing
        Using program As New RunningProgram(), till = RunningProgram.ConnectTill(tillLines)
            ' A String argument is serialised as a <string> element. The till line is checked only
            ' at its start and end, since the middle is not fixed here.
            Assert.Equal("OK", program.Send("SubscribeStatus <string>COM3</string>"))
            Dim line = tillLines.ReadLine()
            Assert.StartsWith("INFO/Detecting ", line)
            Assert.EndsWith(" on COM3 Port.", line)
        End Using
    End Sub

    <Fact>
    Public Sub DeclinesAVoiceReferral()
        Using program As New RunningProgram()
            ' XmlSerializer writes an empty string as <Code /> and leaves out a null one, so this
            ' expects the Code to be empty, not missing.
            Assert.Contains("<State>NotAccepted</State><Code />", program.Send("VerifyVoiceService <VoiceServiceDetails />"))
        End Using
    End Sub

End Class
