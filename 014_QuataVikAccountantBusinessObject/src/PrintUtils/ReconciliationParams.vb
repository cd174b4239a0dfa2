' Row types for two reconciliation grids: account rows with a decimal Summ, and dated rows with
' separate debit and credit sums.
Namespace PrintUtils
  Public Class ReconciliationAccGridRow
    Public Property Account As String = ""
    Public Property AccType As String = ""
    Public Property AccTypeCaption As String = ""
    Public Property Summ As Decimal = 0
  End Class
  Public Class ReconciliationCalcGridRow
    Public Property RowNumber As Integer = 0
    ''' <summary>
    ''' Date is bracketed because it is a keyword, and unlike its neighbours it has no initializer.
    ''' </summary>
    Public Property [Date] As Date
    Public Property DocDescr As String = ""
    Public Property TransComment As String = ""
    Public Property DBSumm As Decimal = 0
    Public Property CRSumm As Decimal = 0
  End Class
End Namespace
