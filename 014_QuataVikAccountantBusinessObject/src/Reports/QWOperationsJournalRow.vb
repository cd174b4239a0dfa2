' Holds one row of the operations journal: the operation's date, document and direction, the
' department and employee, the item and its unit, the corresponding object, the cost and quantity
' amounts, and party details. Rows are identified for matched updates by their Base Guid through
' IMatchedUpdateKey, so several rows that share one Base all match the same key. Text properties
' default to empty strings and amounts default to zero. IncomeDate is nullable so that a row can
' carry no income date at all.
Imports QuataVik.Core

Namespace Reports

    Public Class QWOperationsJournalRow
        Implements IMatchedUpdateKey

        ''' <summary>
        ''' The property names are bracketed, which lets names such as Date and Group be used even
        ''' where they clash with keywords or types.
        ''' </summary>
        Public Property [Date] As Date
        Public Property [DocNum] As String = ""
        Public Property [Base] As Guid
        Public Property [OpType] As String = ""
        Public Property [OperationCaption] As String = ""
        Public Property [DbCr] As Boolean
        Public Property [InputOutput] As String = ""
        Public Property [Department] As String = ""
        Public Property [EmployeeCode] As String = ""
        Public Property [EmployeeName] As String = ""
        Public Property [QWID] As Integer
        Public Property [QWCode] As String = ""
        Public Property [Caption] As String = ""
        Public Property [Unit] As String = ""
        Public Property [UnitBrief] As String = ""
        Public Property [QWAccCode] As String = ""
        Public Property [PartIDCorrObject] As Integer
        Public Property [OtherCorrObject] As String = ""
        Public Property [CorrObjectCode] As String = ""
        Public Property [CorrObjectCaption] As String = ""
        Public Property [Cost] As Decimal = 0
        Public Property [Quantity] As Decimal = 0
        Public Property [CostSumm] As Decimal = 0
        Public Property [CurrCode] As String = ""
        Public Property [CurrCost] As Decimal = 0
        Public Property [Comment] As String = ""
        Public Property [Group] As String = ""
        Public Property [Description] As String = ""
        Public Property [MTExpMethod] As String = ""
        Public Property [IncomeDate] As Date?
        Public Property [PartyPartID] As Integer
        Public Property [PartyPartCode] As String = ""
        Public Property [PartyPartCaption] As String = ""
        Public Property [PartyDocNum] As String = ""
        Public Property [DocType] As String = ""
        Public Property [PartyCost] As Decimal = 0
        Public Property [PartyCostVAT] As Decimal = 0
        Public Property [PartyVAT] As Boolean = False

        Public Function Matched(key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
            ' The key must be a boxed Guid. Any other type makes DirectCast throw
            ' InvalidCastException, and Nothing converts to Guid.Empty.
            Return DirectCast(key, Guid) = Me.Base
        End Function

    End Class

End Namespace
