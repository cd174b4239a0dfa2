' Plain data holders for an expense report printout: expense rows and the received sums with their
' dates and balances. Fields default to empty strings or zero, so unset values print blank or
' zero.
Imports QuataVik.Core

Namespace PrintUtils
    Public Class ExpenseReportExpenseGridRow
        Public Property RowNumber As Integer = 1
        Public Property Document As String = ""
        Public Property Comment As String = ""
        Public Property Quantity As Decimal = 0D
        Public Property Price As Decimal = 0D
        Public Property Summ As Decimal = 0D
    End Class

    Public Class ExpenseReportReceivedSumms
        Public Property InitRem As Decimal = 0D
        Public Property Date1 As String = ""
        Public Property Summ1 As Decimal = 0D
        Public Property Date2 As String = ""
        Public Property Summ2 As Decimal = 0D
        Public Property Date3 As String = ""
        Public Property Summ3 As Decimal = 0D
        ''' <summary>
        ''' Adds only the three dated amounts, leaving out InitRem, ExpSumm and EndRem, then rounds
        ''' with RoundAs(2); it is recomputed on each read.
        ''' </summary>
        Public ReadOnly Property Total As Decimal
            Get
                Return (Summ1 + Summ2 + Summ3).RoundAs(2)
            End Get
        End Property
        Public Property ExpSumm As Decimal = 0D
        Public Property EndRem As Decimal = 0D
    End Class
End Namespace
