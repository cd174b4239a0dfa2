' A flat row of values for one item in a movement printout, with text and dates kept as
' preformatted strings and amounts as Decimal. Nothing is computed here: CurrentBalCost, the
' balance sums and the depreciation sums are all set by whoever fills the row.
Namespace PrintUtils
    Public Class FAMoveGridRow
        Public Property FAInvNum As String = ""
        Public Property FASerialNumber As String = ""
        Public Property FAPassport As String = ""
        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property FAType As String = ""
        Public Property FABrand As String = ""
        Public Property MakeYear As String = ""
        Public Property ExploitDate As String = ""
        ''' <summary>
        ''' Declared as Short, so both life values must fit within 32767.
        ''' </summary>
        Public Property UseFulLife As Short = 0
        Public Property UseFulLifeRem As Short = 0
        Public Property TotalBalCost As Decimal = 0D
        Public Property AmortSumm As Decimal = 0D
        Public Property CurrentBalCost As Decimal = 0D
        Public Property IncomeDate As String = ""
        Public Property DocNum As String = ""

        Public Property BalSumAfterOp As Decimal = 0D
        Public Property BalSumBeforeOp As Decimal = 0D
        Public Property BalSumOff As Decimal = 0D
        Public Property CalcDepSum As Decimal = 0D
        Public Property WrittenOffDepSum As Decimal = 0D
    End Class
End Namespace
