' Row and key types for the editable wage-entry list loaded by WEditEntriesDataProvider.
' WEditEntriesRowKey carries the four values the provider's single-row query filters on.
' WEditEntriesRow exposes Matched so that a row can be paired with such a key. Several row
' properties, such as Year, Month and the FH and Empl flags, are not filled by that provider's
' reader and keep their defaults there.
Namespace Reports

    Public Class WEditEntriesRowKey
        Public Property EmplID As Integer
        Public Property Department As String
        Public Property OPISN As Guid
        Public Property FeeHoldCode As String

        ''' <summary>
        ''' Copies the four values one by one; the strings are shared, but since they are immutable
        ''' the copy can be changed without affecting the source.
        ''' </summary>
        Public Function Clone() As WEditEntriesRowKey
            Return New WEditEntriesRowKey With {
                .EmplID = EmplID,
                .Department = Department,
                .OPISN = OPISN,
                .FeeHoldCode = FeeHoldCode
            }
        End Function
    End Class

    Public Class WEditEntriesRow
        Implements Core.IMatchedUpdateKey
        Public Property Year As Integer
        Public Property Month As String
        Public Property Department As String
        Public Property EmployeeCode As String
        Public Property EmplID As Integer
        Public Property EmployeeName As String
        Public Property FeeHoldCode As String
        Public Property FeeHoldName As String
        Public Property SummaR As Decimal 'accounting summa
        Public Property Summ As Decimal
        Public Property AccDb As String 'acc code
        Public Property AccCr As String 'acc code
        Public Property EntryDate As Date
        Public Property FactDate As Date
        Public Property VacDate As Date?
        Public Property GenDays As Decimal
        Public Property Days As Decimal
        Public Property GenHours As Decimal
        Public Property Hours As Decimal
        Public Property FHType As String
        Public Property TabCode As String
        Public Property Coeff As Decimal
        Public Property FHVarrs As Boolean
        Public Property FHIncomeTax As Boolean
        Public Property FHCalcDue As Boolean
        Public Property FHTradeunionDues As Boolean
        Public Property FHIncomeType As String
        Public Property FHReducedIncome As Boolean
        Public Property FHAverageWages As String
        Public Property EmplRezidence As Boolean
        Public Property EmplIncomeTax As Boolean
        Public Property OPISN As Guid
        Public Property Entries As Boolean
        Public Property Base As Guid

        ''' <summary>
        ''' Compares OPISN, EmplID and FeeHoldCode but not Department, so keys differing only in
        ''' department match the same row. The implicit narrowing from Object throws
        ''' InvalidCastException for other key types, and a Nothing key gives a
        ''' NullReferenceException. VB string equality treats a Nothing FeeHoldCode as equal to an
        ''' empty one.
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
            Dim rowKey As WEditEntriesRowKey = Key
            Return rowKey.OPISN = OPISN AndAlso
                rowKey.EmplID = EmplID AndAlso
                rowKey.FeeHoldCode = FeeHoldCode
        End Function
    End Class


End Namespace
