Imports PS.Terminal.Link.Bridge
Imports System.IO
Imports System.Reflection
Imports System.Configuration

''' <summary>
''' Answers pay-at-table requests. The station list, bill amount and receipt are fixed values rather
''' than looked up.
''' </summary>
Public Class RemoteSettleTerminalCallback
    Inherits PS_Terminal_Link_RemoteSettle_Callback

    ''' <summary>
    ''' Get Remote Station List Call back handler
    ''' </summary>
    ''' <param name="request">Request</param>
    ''' <returns>Returns the list of open Remote Stations for the given ClerkID</returns>
    Public Overrides Function GetRemoteStationList(request As RemoteSettleTerminalService.RemoteStationListRequest) As RemoteSettleTerminalService.RemoteStationList
        Console.WriteLine("RemoteStations requested for ClerkID " & request.ClerkID.ToString)

        Dim reply As New RemoteSettleTerminalService.RemoteStationList

        ' Station IDs are strings, and the same five are returned whatever ClerkID asks.
        Dim stations As New List(Of String) From {"1", "4", "7", "9", "15"}
        reply.Stations = stations.ToArray

        Return reply
    End Function

    ''' <summary>
    ''' Remote Station Lock Call back handler, must lock the given Remote Station for the given ClerkID and return the bill amount. 
    ''' </summary>
    ''' <param name="request">Request</param>
    ''' <returns>Returns the bill amount if currency is known if not must return null currency</returns>
    Public Overrides Function RemoteStationLock(request As RemoteSettleTerminalService.RemoteStationLockRequest) As RemoteSettleTerminalService.RemoteStationBillResponse
        Console.WriteLine("Locked Station " & request.StationID.ToString)

        'reply that we locked the station and found the amount 
        Dim reply As New RemoteSettleTerminalService.RemoteStationBillResponse
        ' Every station reports the same amount, 112, whichever StationID is locked.
        reply.Amount = 112
        reply.Confirmation = RemoteSettleTerminalService.Confirmation.Lock
        ' Read from the CurrencyCode app setting. If the key is missing, AppSettings returns
        ' Nothing, which is the null currency the summary allows for an unknown currency.
        reply.Currency = ConfigurationManager.AppSettings("CurrencyCode")

        Return reply
    End Function

    ''' <summary>
    ''' Remote Station UnLock Call back handler, BridgeService must unlock the given Remote Station for the given ClerkID.
    ''' </summary>
    ''' <param name="request">Request</param>
    Public Overrides Sub RemoteStationUnLock(request As RemoteSettleTerminalService.RemoteStationLockRequest)
        Console.WriteLine("Unlocked")
    End Sub

    ''' <summary>
    ''' Print Receipt Call back handler, BridgeService must return a receipt for the given ClerkID and Station and TransactionID
    ''' </summary>
    ''' <param name="request">Request</param>
    ''' <returns>Returns the receipt</returns>
    Public Overrides Function GetReceipt(request As RemoteSettleTerminalService.ReceiptRequest) As RemoteSettleTerminalService.Receipt
        Console.WriteLine("Receipt requested")

        'build array of receipt lines
        Dim lines As New List(Of RemoteSettleTerminalService.LineItem)

        'text line
        lines.Add(New RemoteSettleTerminalService.LineItem With {.Text = "PaymentSense", .Format = New RemoteSettleTerminalService.TextFormat(0) {}, .ContentType = RemoteSettleTerminalService.ContentType.Text, .SortOrderId = 1})
        'item pricing lines 
        lines.Add(New RemoteSettleTerminalService.LineItem With {.Text = "Supr SA15-A-L     119.99", .ContentType = RemoteSettleTerminalService.ContentType.Text, .SortOrderId = 1})
        lines.Add(New RemoteSettleTerminalService.LineItem With {.Text = "Supr-JD SS13-D-XL  89.99", .ContentType = RemoteSettleTerminalService.ContentType.Text, .SortOrderId = 1})
        lines.Add(New RemoteSettleTerminalService.LineItem With {.Text = "Tax                41.99", .ContentType = RemoteSettleTerminalService.ContentType.Text, .SortOrderId = 1})
        'graphics tag must be a graphics type
        lines.Add(New RemoteSettleTerminalService.LineItem With {.ContentType = RemoteSettleTerminalService.ContentType.Graphic, .GraphicType = RemoteSettleTerminalService.GraphicType.AuthoristionCode, .SortOrderId = 1})
        'transaction total
        Dim currency = "£"
        ' The total must match the lines above: 119.99 + 89.99 + 41.99 = 251.97. Changing an item
        ' or tax line means editing this text too.
        lines.Add(New RemoteSettleTerminalService.LineItem With {.Text = "TOTAL           " & currency & "251.97", .ContentType = RemoteSettleTerminalService.ContentType.Text, .SortOrderId = 1})
        'barcode tag must be a barcode type
        lines.Add(New RemoteSettleTerminalService.LineItem With {.ContentType = RemoteSettleTerminalService.ContentType.BarCode, .BarcodeType = RemoteSettleTerminalService.BarcodeType.Code39, .SortOrderId = 1})
        'logo - received as Base64 encoded string 
        Dim logo = Convert.ToBase64String(File.ReadAllBytes(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location) & "\..\..\PSConnectSampleLogo.bmp"))
        ' The logo is read from two folders above the entry assembly's folder. If the file is
        ' missing, File.ReadAllBytes throws and no receipt is returned.
        lines.Add(New RemoteSettleTerminalService.LineItem With {.ContentType = RemoteSettleTerminalService.ContentType.Logo, .Text = logo, .SortOrderId = 1})

        Dim receipt As New RemoteSettleTerminalService.Receipt With {.Lines = lines.ToArray}

        Return receipt
    End Function

    ''' <summary>
    ''' Remote Station Outcome Call back handler, BridgeService outcome of the given ClerkID and Station and TransactionID
    ''' </summary>
    ''' <param name="outcome">Transaction Outcome</param>
    Public Overrides Sub RemoteStationOutcome(outcome As RemoteSettleTerminalService.TransactionFinalize)
        Console.WriteLine("RemoteStationOutcome requested")
        Console.WriteLine("AuthCode: " & outcome.AuthCode)
        Console.WriteLine("Currency: " & outcome.Currency.ToString())
        Console.WriteLine("GratuityAmount: " & outcome.GratuityAmount.ToString())
        Console.WriteLine("InputType: " & outcome.InputType.ToString())
        Console.WriteLine("IsSplitBill: " & outcome.IsSplitBill.ToString())
        Console.WriteLine("OriginalAmount: " & outcome.OriginalAmount.ToString())
        Console.WriteLine("Status: " & outcome.Status.ToString())
        Console.WriteLine("TerminalId: " & outcome.TerminalId.ToString())
        Console.WriteLine("UnpaidAmount: " & outcome.UnpaidAmount.ToString())

        ' A single payment prints its own payment and transaction type, showing "null" when either
        ' is blank.
        If outcome.IsSplitBill = False Then
            Console.WriteLine("AuthCode: " & outcome.AuthCode)
            Console.WriteLine("InputType: " & outcome.InputType.ToString())
            Console.WriteLine("     PaymentType: " & If(String.IsNullOrWhiteSpace(outcome.PaymentType), "null", outcome.PaymentType))
            Console.WriteLine("     TransactionType: " & If(String.IsNullOrWhiteSpace(outcome.TransactionType), "null", outcome.TransactionType))
        End If

        ' Each part of a split bill is printed and numbered from 1. A Nothing array prints no
        ' parts.
        If outcome.IsSplitBill = True Then
            If outcome.SplitBillTransactions IsNot Nothing Then
                For i = 0 To outcome.SplitBillTransactions.Length - 1
                    Dim tran = outcome.SplitBillTransactions(i)
                    Console.WriteLine(String.Format("Split Bill Transaction {0}: ", i + 1))
                    Console.WriteLine("     Amount: " & tran.Amount.ToString())
                    Console.WriteLine("     PaymentType: " & tran.PaymentType)
                    Console.WriteLine("     TransactionType: " & tran.TransactionType)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Remote Station EOD Call back handler, BridgeService will get and return EOD Rpt
    ''' </summary>
    ''' <param name="eodReport">EODRecord</param>
    Public Overrides Sub RemoteStationEOD(eodReport As RemoteSettleTerminalService.EODReport)
        Console.WriteLine("RemoteStationEOD received")

        ' An invalid report is ignored entirely.
        If eodReport.ReportIsValid Then
            Console.WriteLine(vbCrLf & "Sales Total = " & eodReport.SalesTotal.ToString)
            Console.WriteLine("Refunds Total = " & eodReport.RefundsTotal.ToString)
            Console.WriteLine("CashBack Total = " & eodReport.CashBackTotal.ToString)
            Console.WriteLine("Total = " & eodReport.Total.ToString)

            ' When the report is valid, IssuerTotals and Transactions must not be Nothing, since
            ' reading Length on Nothing throws.
            For issuerIndex = 0 To eodReport.IssuerTotals.Length - 1
                Dim total As RemoteSettleTerminalService.GrandTotal = eodReport.IssuerTotals(issuerIndex)
                Console.WriteLine(vbCrLf & "CardScheme (Issuer)= " & total.CardScheme)
                Console.WriteLine("Refunds Total = " & total.Refunds.ToString)
                Console.WriteLine("Sales Total = " & total.Sales.ToString)
                Console.WriteLine("Total = " & total.Total.ToString)
            Next

            For transactionIndex = 0 To eodReport.Transactions.Length - 1
                Dim summary As RemoteSettleTerminalService.TransactionSummary = eodReport.Transactions(transactionIndex)
                Console.WriteLine(vbCrLf & "Transaction Number= " & summary.TransactionNumber)
                Console.WriteLine("Transaction Outcome = " & summary.TransactionOutcome.ToString)
                Console.WriteLine("Transaction Amount = " & summary.TransactionAmount.ToString)

                ' An auth code is printed only for accepted transactions.
                If summary.TransactionOutcome = RemoteSettleTerminalService.TransactionResponse.Accepted Then
                    Console.WriteLine("AuthCode = " & summary.AuthCode.ToString)
                End If
            Next
        End If
    End Sub

End Class
