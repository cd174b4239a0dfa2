' Declares two row contracts used inside the vacation calculation exchange document: per-month day
' amounts and per-month average wage entries. WGVacationCalc.InitializeDocument copies the average
' rows field by field into the document's own row type.
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange



Namespace Exchange

    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class MonthsDaySumm

        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(50, True, trimMode:=TrimMode.All)>
        Public Property YearMonth As String = String.Empty

        <DataMember(IsRequired:=False, Order:=1)>
        Public Property Day As Integer

        <DataMember(IsRequired:=False, Order:=2)>
        <NumberValidator(16, 2)>
        Public Property Amount As Decimal
    End Class

    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class WGAvgWagesSpecificationRow
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(7, True, trimMode:=TrimMode.All)>
        Public Property AverageYearMonth As String = String.Empty

        <DataMember(IsRequired:=False, Order:=1)>
        <NumberValidator(16, 2)>
        Public Property AverageAmount As Decimal

        ''' <summary>
        ''' Required, so the element must be present in the input for deserialization to succeed.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)>
        Public Property AverageInclude As Boolean

        <DataMember(IsRequired:=False, Order:=3)>
        <NumberValidator(16, 2)>
        Public Property AverageBonusAmount As Decimal

        ''' <summary>
        ''' Codes 1, 2 and 3 select a resource comment during import; any other value, including 0,
        ''' leaves the comment empty.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=4)>
        Public Property AverageCommentCode As Short
    End Class
End Namespace
