' A flat row for one item in a reconstruction printout, carrying identifying text, before and
' after values, and balance sums. None of the values is derived from another, so the filler sets
' each one.
Namespace PrintUtils
    Public Class FARECGridRow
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
        ''' Each row gets its own new BeforeReconstruction and AfterReconstruction, so rows never
        ''' share them and they are not Nothing unless a caller replaces them.
        ''' </summary>
        Public Property BeforeRec As BeforeReconstruction = New BeforeReconstruction()
        Public Property AfterRec As AfterReconstruction = New AfterReconstruction()
        Public Property UseFulLife As Short = 0
        Public Property UseFulLifeRem As Short = 0
        Public Property BalSumAfterOp As Decimal = 0D
        Public Property BalSumBeforeOp As Decimal = 0D
        Public Property BalSumOff As Decimal = 0D
        Public Property CalcDepSum As Decimal = 0D
        Public Property WrittenOffDepSum As Decimal = 0D
        Public Property IncomeDate As String = ""
        Public Property DocNum As String = ""
    End Class
End Namespace
