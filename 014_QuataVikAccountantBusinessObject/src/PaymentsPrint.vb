''' <summary>
''' Payments printout that relies entirely on the base class constructor.
''' </summary>
Public Class PaymentsPrint
    Inherits WG_ConstFeeHoldPrint
    Sub New(Doc As WG_Payments, BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)
    End Sub
End Class
