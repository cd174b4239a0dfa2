' Builds print data for a customer return entirely through the invoice print base, adding nothing
' of its own.
Imports QuataVik.Core

Public Class MTReturnFromCustomerGEPrint
    Inherits MTInvoiceGEPrint
    Public Sub New(ByVal Doc As MTReturnFromCustomer, ByVal BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)
    End Sub
End Class
