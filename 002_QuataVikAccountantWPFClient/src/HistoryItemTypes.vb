Namespace Global.QuataVik.Core.UI

    ''' <summary>
    ''' What a history entry written by this program points at; MainWindow.HistoryItemClick opens
    ''' it again. Document is 1, the type the document windows write.
    ''' </summary>
    Public Enum HistoryItemTypes
        Document = 1
        Partner
        Material
        Service
        Employee
        DailyExchangeRates
        OutdateSystem
        IncomingB2BInvoiceForPayment
        IncomingB2BWayBill
        IncomingB2BPurchaseOrder
        IncomingB2BReconciliationStatement
    End Enum

End Namespace
