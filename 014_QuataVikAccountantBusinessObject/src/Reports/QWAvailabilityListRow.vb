' Holds one row of the item list, with text fields defaulting to empty strings so that unmatched
' values stay non-null.
Namespace Reports

    Public Class QWAvailabilityListRow

        Public Property MTID As Integer
        Public Property MTCode As String = ""
        Public Property Caption As String = ""
        Public Property Unit As String = ""
        Public Property UnitBrief As String = ""
        Public Property Group As String = ""
        Public Property MTAccCode As String = ""
        Public Property Description As String = ""
        Public Property Quantity As Decimal

    End Class
    
End Namespace
