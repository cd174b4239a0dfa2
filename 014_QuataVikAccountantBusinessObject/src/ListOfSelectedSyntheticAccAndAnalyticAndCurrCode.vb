''' <summary>
''' Holds three string codes, which the constructor sets to empty strings rather than leaving as
''' Nothing.
''' </summary>
Public Class ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
  Public AccCode, AnalyticCode, CurrCode As String
  Public Sub New()
    AccCode = ""
    AnalyticCode = ""
    CurrCode = ""
  End Sub

End Class
