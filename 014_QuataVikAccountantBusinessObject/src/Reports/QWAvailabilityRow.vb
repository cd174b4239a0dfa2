' Holds one row of a material availability report as a plain property bag with no logic of its
' own. Every string property starts as an empty string and every numeric one at zero, so a reader
' sees "" rather than Nothing for any column that is never filled. IncomeDate is nullable, so a
' row can have no income date. The Party* members carry per-party details alongside the totals in
' Quantity, Cost and CostSumma.
Namespace Reports

    Public Class QWAvailabilityRow

        Public Property QWID() As Integer 'fQWID
        Public Property QWCode() As String = ""
        Public Property Caption() As String = ""
        Public Property Unit() As String = ""
        Public Property UnitBrief() As String = ""
        Public Property Department() As String = ""
        Public Property EmployeeCode() As String = ""
        Public Property EmployeeName() As String = ""
        Public Property QWAccCode() As String = ""
        Public Property Group() As String = ""
        Public Property Description() As String = ""
        Public Property MTExpMethod() As String = ""
        Public Property Quantity() As Decimal
        Public Property Cost() As Decimal
        Public Property CostSumma() As Decimal
        Public Property IncomeDate() As Nullable(Of Date)
        Public Property PartyPartID() As Integer
        Public Property PartyPartCode() As String = ""
        Public Property PartyPartCaption() As String = ""
        Public Property DocNum() As String = ""
        Public Property DocType() As String = ""
        Public Property PartyBase() As Guid
        Public Property PartyRow() As Integer
        Public Property PartyCost() As Decimal = 0
        Public Property PartyCostVAT() As Decimal = 0
        Public Property PartyVAT() As Boolean = False

    End Class

End Namespace
