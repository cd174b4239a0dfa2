' Rows for two stock-taking printouts, pairing the actual quantity and value with the accounted
' quantity and value for each item. The two classes are independent flat holders with no
' inheritance, so a field added to one must be added to the other by hand.
Namespace PrintUtils
    Public Class FAStockTakingFAListGridRow
        ''' <summary>
        ''' Starts at 0, so the filler must number the rows itself.
        ''' </summary>
        Public Property RowNumber As Integer = 0
        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property MakeYear As String = ""
        Public Property FAInvNum As String = ""
        Public Property ActualQty As Decimal = 0D
        Public Property ActualValue As Decimal = 0D
        Public Property AccQty As Decimal = 0D
        Public Property AccValue As Decimal = 0D
        Public Property FASerialNumber As String = ""
        Public Property Passport As String = ""
        Public Property IncomeDate As String = ""
    End Class

    Public Class FAColStListGridRow
        Public Property RowNumber As Integer = 0
        Public Property Name As String = ""
        Public Property FullName As String = ""
        Public Property MakeYear As String = ""
        Public Property FAInvNum As String = ""
        Public Property ActualQty As Decimal = 0D
        Public Property ActualValue As Decimal = 0D
        Public Property AccQty As Decimal = 0D
        Public Property AccValue As Decimal = 0D
        Public Property FASerialNumber As String = ""
        Public Property Passport As String = ""
        ''' <summary>
        ''' Surplus and deficit figures are stored rather than derived from the actual and accounted
        ''' pairs, so the filler must compute them consistently.
        ''' </summary>
        Public Property SurplusQty As Decimal = 0D
        Public Property SurplusValue As Decimal = 0D
        Public Property DeficitQty As Decimal = 0D
        Public Property DeficitValue As Decimal = 0D
        Public Property IncomeDate As String = ""
    End Class

End Namespace
