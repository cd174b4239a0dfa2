' Extends BenCalcGridRow with one extra amount, SummWithPartial, which defaults to zero.
Namespace PrintUtils
    Public Class VacCalcGridRow
        Inherits BenCalcGridRow

        Public Property SummWithPartial As Decimal = 0@
    End Class
End Namespace
