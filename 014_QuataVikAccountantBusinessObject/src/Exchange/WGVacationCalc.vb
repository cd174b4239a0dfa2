' Receives a vacation calculation through the exchange contract and turns it into a
' WG_VacationCalc document. Import creates the store request, validates the attributes, builds the
' document and stores it. InitializeDocument is overridable, so derived imports such as the social
' benefit calculation can reuse the whole mapping and then add fields to their own document
' subtype. Header values are copied straight across, and each monthly average row is converted
' into the document's nested row type, with a comment text chosen from its code.
Imports System.Runtime.Serialization

Namespace Exchange

    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class WGVacationCalc
        Inherits ExchangeBaseDoc

        <DataMember(IsRequired:=True, Order:=0)>
        <DateValidator(False)>
        Public Property DocumentDate() As Date

        <DataMember(IsRequired:=False, Order:=1)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=True, Order:=2)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property EmployeeCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=3)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String = String.Empty

        <DataMember(IsRequired:=False, Order:=4)>
        <DateValidator(False)>
        Public Property PeriodStart() As Date?

        <DataMember(IsRequired:=False, Order:=5)>
        <DateValidator(False)>
        Public Property PeriodEnd() As Date?

        <DataMember(IsRequired:=False, Order:=6)>
        Public Property MonthQuantity() As Integer

        <DataMember(IsRequired:=False, Order:=7)>
        <NumberValidator(16, 2, False, False)>
        Public Property AverageCoefficient() As Decimal = 0


        <DataMember(IsRequired:=False, Order:=8)>
        <NumberValidator(16, 2, False, False)>
        Public Property AverageWage() As Decimal

        <DataMember(IsRequired:=False, Order:=9)>
        <NumberValidator(16, 2, False, False)>
        Public Property DailyAverage() As Decimal

        <DataMember(IsRequired:=False, Order:=11)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property SyntExpenseAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=12)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property SyntTransitAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=13)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=14)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=15)>
        Public Property MonthsDaySpecification() As List(Of MonthsDaySumm)

        ''' <summary>
        ''' IsRequired only demands that the element be present; a nil element still deserializes to
        ''' Nothing, which InitializeDocument checks for.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=16)>
        Public Property MonthAverageSpecification() As List(Of WGAvgWagesSpecificationRow)

        Public Overrides Sub Import(ByVal bosBase As QuataVik.Core.BusinessObjectsServerBase, ByVal mode As QuataVik.Core.Exchange.ImportMode)
            Dim req = CreateStoreRequest(mode)
            ' CreateStoreRequest must run first, because the validation flag is read from the
            ' request's MakeDraft.
            Me.DoAttributeValidations(req.MakeDraft OrElse Me.IsDeleted)

            ' CType throws InvalidCastException when the server is not a BusinessObjectsServer,
            ' the same outcome as the DirectCast in the derived imports.
            Dim bos = CType(bosBase, BusinessObjectsServer)

            Dim doc As New WG_VacationCalc(bos)
            Me.InitializeDocument(bos, doc)

            StoreDocument(bos, doc, req, False)
        End Sub

        ''' <summary>
        ''' Inside the With block, only dotted names bind to doc. Unqualified names such as
        ''' PeriodEnd or AverageWage read this object's own properties, so each line copies a value
        ''' from Me to the document.
        ''' </summary>
        Protected Overridable Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_VacationCalc)
            With doc
                .DocNum = Me.DocumentNumber
                .DocDate = Me.DocumentDate
                .Comment = Me.Comment
                .EmplCode = Me.EmployeeCode
                .PeriodEnd = PeriodEnd
                .PeriodStart = PeriodStart
                .WGAvgCoeff = AverageCoefficient
                .WGAvgWage = AverageWage
                .WGDailyAvg = DailyAverage
                .WGMonthQty = MonthQuantity
                .SyntExpAcc = SyntExpenseAccount
                .SyntTransitAcc = SyntTransitAccount

                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2

                If Not MonthAverageSpecification Is Nothing Then
                    For Each spec As WGAvgWagesSpecificationRow In MonthAverageSpecification
                        Dim row As New WG_VacationCalc.WGAvgWagesSpecificationRow()
                        With row
                            .AvgYearMonth = spec.AverageYearMonth
                            .AvgSumm = spec.AverageAmount
                            .AvgInclude = spec.AverageInclude
                            .AvgBonusSumm = spec.AverageBonusAmount
                            .AvgCommentCode = spec.AverageCommentCode

                            ' The Select reads row.AvgCommentCode, which was set from the exchange
                            ' row on the line above. For example, code 2 gives the NotFullMonth
                            ' resource text, while 0 or any code above 3 gives an empty comment.
                            Select Case .AvgCommentCode
                                Case 1
                                    .AvgComment = Resources.Resources.NotValidAbsenc
                                Case 2
                                    .AvgComment = Resources.Resources.NotFullMonth
                                Case 3
                                    .AvgComment = Resources.Resources.WgNoInform
                                Case Else
                                    .AvgComment = String.Empty
                            End Select
                        End With
                        ' This call sits after the inner End With, so the leading dot refers to
                        ' doc again, and the row is added to the document's AvgSummsList in input
                        ' order.
                        .AvgSummsList.Add(row)
                    Next spec
                End If
            End With
        End Sub

    End Class

End Namespace
