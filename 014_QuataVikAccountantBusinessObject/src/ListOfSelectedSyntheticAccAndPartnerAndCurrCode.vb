''' <summary>
''' Holds account, partner, currency and analytic codes. The constructor sets PartID to 0 and every
''' string to empty.
''' </summary>
Public Class ListOfSelectedSyntheticAccAndPartnerAndCurrCode
  Public AccCode As String
  Public PartID As Integer
  Public CurrCode, AnalyticCode As String
  Public Sub New()
    AccCode = ""
    PartID = 0
    CurrCode = ""
    AnalyticCode = ""
  End Sub

End Class
