Imports System.IO
Imports Xunit

''' <summary>The terminal's pay-at-table requests, sent to the running program.</summary>
Public Class RemoteSettleTests

    ''' <summary>
    ''' The program is not opened in a Using block, because the unsubscribe line only appears after
    ''' Dispose has pressed the key and the program has exited; Output can still be read after that.
    ''' </summary>
    <Fact>
    Public Sub StartsSubscribedAndUnsubscribesOnAKey()
        Dim program As New RunningProgram()
        Assert.Contains("That took ", program.Output)
        ' Dispose writes "x" to the program's input and waits up to 20 seconds for it to exit.
        ' Only then is "Unsubscribe Result - Success" sure to be in the captured output.
        program.Dispose()
        Assert.Contains("Unsubscribe Result - Success", program.Output)
    End Sub

    <Fact>
    Public Sub ListsTheOpenStations()
        Using program As New RunningProgram()
            ' The reply is the RemoteStationList that the bridge serialises, and XmlSerializer
            ' writes each array entry as a <string> element. The expected list 1, 4, 7, 9, 15
            ' comes from the running program.
            Dim reply = program.Send("GetRemoteStationList <RemoteStationListRequest><ClerkID>3</ClerkID></RemoteStationListRequest>")
            Assert.Contains("<Stations><string>1</string><string>4</string><string>7</string><string>9</string><string>15</string></Stations>", reply)
            ' Console output arrives through the pseudo-terminal and the asynchronous reader, so
            ' it can lag behind the TCP reply. WaitFor is used here, not a direct Output check.
            program.WaitFor("RemoteStations requested for ClerkID 3")
        End Using
    End Sub

    <Fact>
    Public Sub LocksAStationAndReturnsItsBill()
        Using program As New RunningProgram()
            Dim reply = program.Send("RemoteStationLock <RemoteStationLockRequest><StationID>7</StationID></RemoteStationLockRequest>")
            ' The expected currency is read from the built exe's own config through
            ' RunningProgram.Setting. The assertion therefore follows whatever CurrencyCode holds
            ' there, while 112 is the amount the program gives for station 7.
            Assert.Contains("<Amount>112</Amount><Confirmation>Lock</Confirmation><Currency>" & RunningProgram.Setting("CurrencyCode") & "</Currency>", reply)
            program.WaitFor("Locked Station 7")
        End Using
    End Sub

    <Fact>
    Public Sub UnlocksAStation()
        Using program As New RunningProgram()
            ' RemoteStationUnLock is a Sub, so the bridge answers with "OK" rather than XML.
            Assert.Equal("OK", program.Send("RemoteStationUnLock <RemoteStationLockRequest><StationID>7</StationID></RemoteStationLockRequest>"))
            program.WaitFor("Unlocked")
        End Using
    End Sub

    <Fact>
    Public Sub BuildsTheReceipt()
        ' Folder is src/bin/Debug, so going up two levels reads src/PSConnectSampleLogo.bmp. The
        ' receipt must carry that file's bytes as Base64 text in a line whose ContentType is Logo.
        Dim logo = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(RunningProgram.Folder, "..", "..", "PSConnectSampleLogo.bmp")))
        Using program As New RunningProgram()
            Dim reply = program.Send("GetReceipt <ReceiptRequest />")
            Assert.Contains("<Text>Supr SA15-A-L     119.99</Text>", reply)
            Assert.Contains("<Text>Tax                41.99</Text>", reply)
            ' The "£" only matches because both the bridge and the test connection read and write
            ' UTF-8 without a byte-order mark.
            Assert.Contains("<Text>TOTAL           £251.97</Text>", reply)
            Assert.Contains("<ContentType>Graphic</ContentType>", reply)
            Assert.Contains("<ContentType>BarCode</ContentType>", reply)
            Assert.Contains("<Text>" & logo & "</Text><ContentType>Logo</ContentType>", reply)
        End Using
    End Sub

    <Fact>
    Public Sub PrintsTheOutcomeOfASinglePaymentOrASplitBill()
        ' {0} fills IsSplitBill and {1} optionally adds SplitBillTransactions. PaymentType holds a
        ' single space, and the program is expected to print that as "PaymentType: null".
        Const Outcome = "RemoteStationOutcome <TransactionFinalize><AuthCode>A1</AuthCode><Currency>GBP</Currency><InputType>Chip</InputType><IsSplitBill>{0}</IsSplitBill><Status>Accepted</Status><TerminalId>T1</TerminalId><PaymentType> </PaymentType><TransactionType>Sale</TransactionType>{1}</TransactionFinalize>"
        Using program As New RunningProgram()
            ' Two sends without parts: one marked as a split bill and one not. Neither may print a
            ' "Split Bill Transaction" heading, which shows that headings depend on the parts
            ' present, not on IsSplitBill.
            Assert.Equal("OK", program.Send(String.Format(Outcome, "true", "")))
            Assert.Equal("OK", program.Send(String.Format(Outcome, "false", "")))
            Dim printed = program.WaitFor("TransactionType: Sale")
            Assert.Contains("     PaymentType: null", printed)
            Assert.DoesNotContain("Split Bill Transaction", printed)

            ' Two parts of 60 and 52; the second has no PaymentType, so the program must still
            ' print a part whose fields are partly missing.
            Dim parts = "<SplitBillTransactions><SplitBillTransaction><Amount>60</Amount><PaymentType>Card</PaymentType></SplitBillTransaction><SplitBillTransaction><Amount>52</Amount></SplitBillTransaction></SplitBillTransactions>"
            Assert.Equal("OK", program.Send(String.Format(Outcome, "true", parts)))
            printed = program.WaitFor("Split Bill Transaction 2:")
            Assert.Contains("Split Bill Transaction 1:", printed)
            Assert.Contains("     Amount: 60", printed)
            ' The headings are numbered from 1. With two parts the output has headings 1 and 2 and
            ' never 0.
            Assert.DoesNotContain("Split Bill Transaction 0:", printed)
        End Using
    End Sub

    <Fact>
    Public Sub PrintsAValidEndOfDayReportAndIgnoresAnInvalidOne()
        Using program As New RunningProgram()
            ' The report is marked invalid. Its printed output is checked indirectly by the next
            ' steps.
            Assert.Equal("OK", program.Send("RemoteStationEOD <EODReport><ReportIsValid>false</ReportIsValid><SalesTotal>5</SalesTotal></EODReport>"))
            ' The lock acts as a marker: its reply is ignored, but once "Locked Station 1" is
            ' printed, everything from the EOD call is already in the output ahead of it.
            program.Send("RemoteStationLock <RemoteStationLockRequest><StationID>1</StationID></RemoteStationLockRequest>")
            Dim printed = program.WaitFor("Locked Station 1")
            Dim received = printed.IndexOf("RemoteStationEOD received") + "RemoteStationEOD received".Length
            ' Takes the text between "RemoteStationEOD received" and "Locked Station 1"; for the
            ' invalid report it must be blank after trimming. For example, "RemoteStationEOD
            ' received\nLocked Station 1" leaves an empty string.
            Assert.Equal("", printed.Substring(received, printed.IndexOf("Locked Station 1") - received).Trim())

            ' A valid report with one VISA issuer total and two transactions: number 1 accepted
            ' with AUTH1, and number 2 declined with AUTH2.
            Assert.Equal("OK", program.Send("RemoteStationEOD <EODReport><ReportIsValid>true</ReportIsValid><SalesTotal>300</SalesTotal><Total>300</Total>" &
                "<IssuerTotals><GrandTotal><CardScheme>VISA</CardScheme><Sales>300</Sales><Total>300</Total></GrandTotal></IssuerTotals><Transactions>" &
                "<TransactionSummary><TransactionNumber>1</TransactionNumber><TransactionOutcome>Accepted</TransactionOutcome><AuthCode>AUTH1</AuthCode></TransactionSummary>" &
                "<TransactionSummary><TransactionNumber>2</TransactionNumber><TransactionOutcome>Declined</TransactionOutcome><AuthCode>AUTH2</AuthCode></TransactionSummary>" &
                "</Transactions></EODReport>"))
            program.Send("RemoteStationLock <RemoteStationLockRequest><StationID>2</StationID></RemoteStationLockRequest>")
            printed = program.WaitFor("Locked Station 2")
            Assert.Contains("CardScheme (Issuer)= VISA", printed)
            Assert.Contains("AuthCode = AUTH1", printed)
            Assert.Contains("Transaction Number= 2", printed)
            ' The declined transaction's number is printed but its auth code is not, whereas the
            ' accepted one's code appears.
            Assert.DoesNotContain("AUTH2", printed)
        End Using
    End Sub

End Class
