''' <summary>
''' Print model for automatic fee hold documents, built entirely by WG_ConstFeeHoldPrint.
''' </summary>
Public Class WG_AutoFeeHoldPrint
    Inherits WG_ConstFeeHoldPrint
    Public Sub New(doc As WG_AutoFeeHold, BOS As BusinessObjectsServer)
        MyBase.New(doc, BOS)
    End Sub

End Class
