' Stand-in for the terminal bridge library: the request, reply and report types that the program
' uses, as plain classes that XmlSerializer reads and writes.
Namespace RemoteSettleTerminalService

    Public Enum SubscriptionResultTypes
        Success
        Failure
    End Enum

    Public Enum UnsubscribeResultTypes
        Success
    End Enum

    Public Enum TerminalBrandType
        PAYMENTSENSE
    End Enum

    Public Enum Confirmation
        Lock
    End Enum

    Public Enum ContentType
        Text
        Graphic
        BarCode
        Logo
    End Enum

    Public Enum GraphicType
        AuthoristionCode
    End Enum

    Public Enum BarcodeType
        Code39
    End Enum

    Public Enum TransactionResponse
        Accepted
        Declined
    End Enum

    Public Class AuthenticationDetails
    End Class

    Public Class TCPPortConfiguration
        Public Port As Integer
        Public TerminalId As String
    End Class

    Public Class ApplicationConfiguration
        Public TerminalBrandType As TerminalBrandType
    End Class

    Public Class RemoteStationListRequest
        Public ClerkID As Integer
    End Class

    Public Class RemoteStationList
        Public Stations As String()
    End Class

    Public Class RemoteStationLockRequest
        Public StationID As String
    End Class

    Public Class RemoteStationBillResponse
        Public Amount As Integer
        Public Confirmation As Confirmation
        Public Currency As String
    End Class

    Public Class ReceiptRequest
    End Class

    Public Class TextFormat
    End Class

    Public Class LineItem
        Public Text As String
        Public Format As TextFormat()
        Public ContentType As ContentType
        Public GraphicType As GraphicType
        Public BarcodeType As BarcodeType
        Public SortOrderId As Integer
    End Class

    Public Class Receipt
        Public Lines As LineItem()
    End Class

    Public Class SplitBillTransaction
        Public Amount As Integer
        Public PaymentType As String
        Public TransactionType As String
    End Class

    Public Class TransactionFinalize
        Public AuthCode As String
        Public Currency As String
        Public GratuityAmount As Integer
        Public InputType As String
        Public IsSplitBill As Boolean
        Public OriginalAmount As Integer
        Public Status As TransactionResponse
        Public TerminalId As String
        Public UnpaidAmount As Integer
        Public PaymentType As String
        Public TransactionType As String
        Public SplitBillTransactions As SplitBillTransaction()
    End Class

    Public Class GrandTotal
        Public CardScheme As String
        Public Refunds As Integer
        Public Sales As Integer
        Public Total As Integer
    End Class

    Public Class TransactionSummary
        Public TransactionNumber As String
        Public TransactionOutcome As TransactionResponse
        Public TransactionAmount As Integer
        Public AuthCode As String
    End Class

    Public Class EODReport
        Public ReportIsValid As Boolean
        Public SalesTotal As Integer
        Public RefundsTotal As Integer
        Public CashBackTotal As Integer
        Public Total As Integer
        Public IssuerTotals As GrandTotal()
        Public Transactions As TransactionSummary()
    End Class

End Namespace

Namespace Service

    Public Enum SignatureState
        Accepted
        Cancelled
        NotAccepted
    End Enum

    Public Enum VoiceState
        NotAccepted
    End Enum

    Public Enum ReceiptType
        Customer
        Merchant
    End Enum

    Public Enum ContentType
        Text
        Graphic
    End Enum

    Public Enum GraphicType
        VoidWhenCopy
    End Enum

    Public Enum DeviceStatus
        Disconnected
        Connected
    End Enum

    Public Class SignatureDetails
    End Class

    Public Class SetSignatureState
        Public State As SignatureState
    End Class

    Public Class VoiceServiceDetails
    End Class

    Public Class SetVoiceState
        Public State As VoiceState
        Public Code As String
    End Class

    Public Class LineItem
        Public Text As String
        Public ContentType As ContentType
        Public GraphicType As GraphicType
    End Class

    Public Class Receipt
        Public Type As ReceiptType
        Public Lines As LineItem()
    End Class

    Public Class PrintIn
        Public Receipts As Receipt()
    End Class

End Namespace
