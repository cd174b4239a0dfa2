''' <summary>
''' Print model for account payment documents, built entirely by WG_ConstFeeHoldPrint.
''' </summary>
Public Class WG_PaymentsFromAccountPrint
    Inherits WG_ConstFeeHoldPrint
    Public Sub New(Doc As WG_PaymentsFromAccount, BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)


    End Sub
End Class
