' Imports an exchange-format partner-group revaluation document into the accounting business
' layer. Two data-contract classes carry the input: a header with document date, number, income
' and expense account settings, rounding and rate options, and a list of specification rows.
' Import validates the attributes, creates a business-object revaluation document and fills it
' through InitializeDocument. InitializeDocument turns each specification row into a
' business-object row and resolves its partner ID. Import then stores the document with the
' request built from the import mode.
Imports System.Runtime.Serialization

Namespace Exchange

    ''' <summary>
    ''' One specification line: a currency and synthetic account, with an optional partner and two
    ''' optional analytic codes. InitializeDocument copies each one into a business-object row.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class RevaluationSpecificationRow

        ''' <summary>
        ''' CurrencyCode and SyntAcc have IsRequired set, so DataContractSerializer rejects input
        ''' that lacks them. The other three members may be omitted and then keep their empty-string
        ''' defaults.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property CurrencyCode() As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property SyntAcc() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property PartnerCode() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=3)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property Analytic1Code() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=4)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property Analytic2Code() As String = String.Empty

    End Class

    ''' <summary>
    ''' Header of the exchange document. Its Specification rows become the RevaluationList of the
    ''' stored document.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class SyntAccPartGroupRevaluation
        Inherits ExchangeBaseDoc

        <DataMember(IsRequired:=True, Order:=0)>
        <DateValidator(False)>
        Public Property DocumentDate() As Date

        <DataMember(IsRequired:=False, Order:=1)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property IncomeSyntAcc As String = String.Empty

        <DataMember(IsRequired:=False, Order:=3)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property IncomePartnerCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=4)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property IncomeAccAnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property IncomeAccAnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=6)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property ExpenseSyntAcc As String = String.Empty

        <DataMember(IsRequired:=False, Order:=7)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property ExpensePartnerCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=8)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property ExpenseAccAnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=9)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property ExpenseAccAnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=10)>
        <NumberValidator(1, 0, False, False)>
        Public Property RoundDegree As Integer = 0

        ''' <summary>
        ''' The element is required even though False is the default, so input must always state
        ''' PrevDayRate explicitly.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=11)>
        Public Property PrevDayRate As Boolean = False

        <DataMember(IsRequired:=False, Order:=12)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String = String.Empty

        ''' <summary>
        ''' This property has no initializer, so it stays Nothing unless deserialization fills it. A
        ''' required element can still arrive as nil, which is why InitializeDocument checks it
        ''' before looping.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=13)>
        Public Property Specification() As List(Of RevaluationSpecificationRow)

        ''' <summary>
        ''' The store request is created first because its MakeDraft flag feeds the validation call
        ''' below. The document is stored only after it is fully populated.
        ''' </summary>
        Public Overrides Sub Import(ByVal bosBase As QuataVik.Core.BusinessObjectsServerBase, ByVal mode As QuataVik.Core.Exchange.ImportMode)
            Dim req = CreateStoreRequest(mode)
            ' The flag passed is True when the request makes a draft or when this document is
            ' marked deleted.
            Me.DoAttributeValidations(req.MakeDraft OrElse Me.IsDeleted)

            ' CType throws InvalidCastException if the server passed in is not a
            ' BusinessObjectsServer.
            Dim bos = CType(bosBase, BusinessObjectsServer)

            Dim doc As New QuataVik.Accountant.BusinessObjects.SyntAccPartGroupRevaluation(bos)
            Me.InitializeDocument(bos, doc)

            StoreDocument(bos, doc, req, False)
        End Sub

        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As QuataVik.Accountant.BusinessObjects.SyntAccPartGroupRevaluation)
            With doc
                .DocDate = Me.DocumentDate
                .DocNum = Me.DocumentNumber

                ' When Specification is Nothing, no rows are added and only the header fields are
                ' set.
                If Not Specification Is Nothing Then
                    For Each spec As RevaluationSpecificationRow In Specification
                        Dim row As QuataVik.Accountant.BusinessObjects.SyntAccPartGroupRevaluation.RevaluationSpecificationRow =
                                    New QuataVik.Accountant.BusinessObjects.SyntAccPartGroupRevaluation.RevaluationSpecificationRow(doc)
                        row.CurrCode = spec.CurrencyCode
                        row.SyntAcc = spec.SyntAcc
                        row.PartCode = spec.PartnerCode
                        ' PartCode must be assigned before this lookup, because the lookup reads
                        ' row.PartCode. An empty partner code is still passed to the lookup.
                        row.PartID = GetPartnerIDFromPartnerCode(bos, row.PartCode, Nothing)
                        row.Analytic1Code = spec.Analytic1Code
                        row.Analytic2Code = spec.Analytic2Code
                        .RevaluationList.Add(row)
                    Next spec
                End If

                ' The income and expense account fields are copied one-to-one under the business
                ' object's shorter names.
                .IncomeSyntAcc = Me.IncomeSyntAcc
                .IncAccPartnerCode = Me.IncomePartnerCode
                .IncAccAnalyticGroup1 = Me.IncomeAccAnalyticGroup1
                .IncAccAnalyticGroup2 = Me.IncomeAccAnalyticGroup2

                .ExpenseSyntAcc = Me.ExpenseSyntAcc
                .ExpAccPartnerCode = Me.ExpensePartnerCode
                .ExpAccAnalyticGroup1 = Me.ExpenseAccAnalyticGroup1
                .ExpAccAnalyticGroup2 = Me.ExpenseAccAnalyticGroup2

                .RoundDegree = Me.RoundDegree
                .PrevDayRate = Me.PrevDayRate
                .Comment = Me.Comment
            End With
        End Sub

    End Class

End Namespace
