''' <summary>
''' A purchase document based on InvNum that switches on financial and tax depreciation when created
''' new, and can be cloned or exported as one exchange record.
''' </summary>
Public Class FAPPP_PurchasePutting
	Inherits InvNum
	Public Property ExpDate As Date

	Public Sub New(BOS As BusinessObjectsServer)
		MyBase.New(BOS)
		FinIsDepreciate = True
		TaxIsDepreciate = True
	End Sub

	Public Sub New(BOS As BusinessObjectsServer, mISN As System.Guid)
		' Unlike the other constructor, this one leaves both depreciation flags to the base class.
		MyBase.New(BOS, mISN)
	End Sub

	Friend Overrides Function Clone() As Document
		Dim out As New FAPPP_PurchasePutting(BOS)
		CopyDoc(out)
		Return out
	End Function


	Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
		Dim ExchangeRec As New Exchange.FAPPP_PurchasePutting
		CopyDocForExport(ExchangeRec)
		Return New Core.Exchange.ExchangeBase() {ExchangeRec}
	End Function
End Class
