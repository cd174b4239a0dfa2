' Holds one report line with inventory number ID and code, operation, group, balance sum,
' quantity, purchase year and sum; InvNumID defaults to -1, others empty or zero.
Namespace Reports

    Public Class FAOpDataRow

        Public Property InvNumID As Integer = -1
        Public Property InvNumCode As String = ""
        Public Property FAOp As String = ""
        Public Property FAGroup As String = ""
        Public Property FAOpBalSum As Decimal = 0
        Public Property FAOpQty As Integer = 0

        Public Property FAPurYear As Integer = 0
        Public Property FAPurSum As Decimal = 0

        End Class

End Namespace
