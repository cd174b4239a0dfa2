' One row of an employee payment list, with identifying fields plus calculated, payable and
' in-hand amounts, all defaulting to empty or zero.
Namespace PrintUtils
    Public Class PaymentEmplListRow
        Public Property RowNumber As Integer = 0
        Public Property Code As String = ""
        Public Property SocCard As String = ""
        Public Property AccountInBank As String = ""
        Public Property FIO As String = ""
        Public Property InHand As Decimal = 0@
        Public Property Department As String = ""
        Public Property CalculatedSalary As Decimal = 0@
        Public Property PayableSalary As Decimal = 0@
        Public Property Position As String = ""
    End Class
End Namespace
