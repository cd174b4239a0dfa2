' One grid row of month, year and sum; IncludeInAvg starts as "-", other text as empty.
Namespace PrintUtils
    Public Class BenCalcGridRow
        Public Property Month As String = ""
        Public Property Year As String = ""
        Public Property Summ As Decimal = 0@
        Public Property IncludeInAvg As String = "-"
        Public Property Comment As String = ""
    End Class
End Namespace
