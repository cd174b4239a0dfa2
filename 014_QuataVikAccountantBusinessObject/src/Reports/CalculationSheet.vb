' Plain data holders for an employee calculation sheet report: a CalculationSheet carries the
' employee code, name and department and collects CalculationSheetRow items, each holding one fee
' or hold line with its days, hours, amounts and fact date.
Namespace Reports

    Public Class CalculationSheet


        Public CalculationSheetRows As New System.Collections.Generic.List(Of CalculationSheetRow)

        Public EmployeeCode As String
        Public EmployeeName As String
        Public Department As String

        ''' <summary>
        ''' Appends in call order, with no check for null or duplicate rows.
        ''' </summary>
        Public Sub Add(ByVal Row As CalculationSheetRow)
            CalculationSheetRows.Add(Row)
        End Sub

    End Class

    Public Class CalculationSheetRow
        Public FeeHoldCode As String
        Public FeeHoldCaption As String
        Public Days As Decimal
        Public Hours As Decimal
        Public Summa As Decimal
        Public SummaR As Decimal
        Public IncomeTaxSumm As Decimal
        Public SummMandPens As Decimal
        Public SummStampFee As Decimal
        Public FeeHoldType As BusinessObjects.Common.CommonConst.FeeHoldType
        Public CalcDue As Boolean
        Public FactDate As Date
    End Class
End Namespace
