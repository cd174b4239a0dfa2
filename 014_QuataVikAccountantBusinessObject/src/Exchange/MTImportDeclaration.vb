' Carries a customs import declaration over the exchange contract and imports it into the
' accountant business object. Header members go straight onto the business object's properties.
' Specification rows become MTList entries that each refer to a base document by ISN and row ID.
' AmountsList rows become SummsList entries of per-CNFEA totals. Import validates, builds the
' object through InitializeDocument and stores it, in that order, and reads nothing back
' afterwards.
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Exchange

    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTImportDeclaration
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' The property initializers below run in the constructor, so objects built in code start
        ''' with empty strings and a zero fee; DataContractSerializer skips constructors, so absent
        ''' optional elements deserialize as Nothing or zero instead.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), DateValidator(False)> Public Property DocumentDate As Date
        <DataMember(IsRequired:=True, Order:=1), StringValidator(13, True, TrimMode.All)> Public Property DocumentNumber As String = String.Empty
        <DataMember(IsRequired:=False, Order:=2), StringValidator(12, False, TrimMode.All)> Public Property CustomsCode As String = String.Empty
        <DataMember(IsRequired:=False, Order:=3), NumberValidator(16, 2, False, False)> Public Property CustomsFee As Decimal = Decimal.Zero
        <DataMember(IsRequired:=False, Order:=4), StringValidator(12, False, TrimMode.All)> Public Property CustomsFeeAccօunt As String = String.Empty
        <DataMember(IsRequired:=False, Order:=5), StringValidator(12, False, TrimMode.All)> Public Property CustomsDutyAccount As String = String.Empty
        <DataMember(IsRequired:=False, Order:=6), StringValidator(12, False, TrimMode.All)> Public Property CustomsValueAccount As String = String.Empty
        <DataMember(IsRequired:=False, Order:=7), StringValidator(12, False, TrimMode.All)> Public Property DebitVATAccount As String = String.Empty
        <DataMember(IsRequired:=False, Order:=8), StringValidator(12, False, TrimMode.All)> Public Property CreditVATAccount As String = String.Empty
        <DataMember(IsRequired:=False, Order:=9), StringValidator(12, False, TrimMode.All)> Public Property AnalyticGroup1 As String = String.Empty
        <DataMember(IsRequired:=False, Order:=10), StringValidator(12, False, TrimMode.All)> Public Property AnalyticGroup2 As String = String.Empty
        <DataMember(IsRequired:=False, Order:=11), StringValidator(20, False, TrimMode.All)> Public Property DeclarationNumber As String = String.Empty
        ''' <summary>
        ''' A single character, required, copied unchanged to DistrSumBy.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=12), StringValidator(1, True, TrimMode.All)> Public Property DistributeAmountBy As String = String.Empty
        <DataMember(IsRequired:=False, Order:=13)> Public Property IncludeVATInCost As Boolean = False
        <DataMember(IsRequired:=False, Order:=14), StringValidator(255, False, TrimMode.All)> Public Property Comment As String = String.Empty
        ''' <summary>
        ''' Either list may be Nothing; InitializeDocument checks each separately and skips the one
        ''' that is missing.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=15)> Public Property Specification As List(Of MTImportDeclarationSpecificationRow)
        <DataMember(IsRequired:=False, Order:=16)> Public Property AmountsList As List(Of MTImportDeclarationAmountsRow)

        ''' <summary>
        ''' Passes True to StoreDocument, as MTDecomplectation.Import does, and the business object
        ''' is fully populated, both lists included, before it is stored.
        ''' </summary>
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim request As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New BusinessObjects.MTImportDeclaration(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, request, True)
        End Sub

#Region " InitializeDocument MTImportDeclaration "
        ''' <summary>
        ''' Header members are copied as sent, with account members mapped onto the business
        ''' object's SyntAcc names, for example DebitVATAccount onto DbVATSyntAcc; bos is not used.
        ''' </summary>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As BusinessObjects.MTImportDeclaration)
            With doc
                .DocDate = DocumentDate
                .DocNum = DocumentNumber
                .CustomsCode = CustomsCode
                .CustomsFee = CustomsFee
                .CustomsFeeSyntAcc = CustomsFeeAccօunt
                .CustomsDutySyntAcc = CustomsDutyAccount
                .CustomsValueSyntAcc = CustomsValueAccount
                .DbVATSyntAcc = DebitVATAccount
                .CrVATSyntAcc = CreditVATAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .DeclarationNumber = DeclarationNumber
                .DistrSumBy = DistributeAmountBy
                .IncludeVATInCost = IncludeVATInCost
                .Comment = Comment
                ' Specification rows are numbered 0, 1, 2 in received order, and MaxRowId becomes
                ' the count, so three rows give MaxRowId 3.
                Dim rowID As Integer = 0
                If Specification IsNot Nothing Then
                    For Each row In Specification
                        ' BaseISN is parsed with New Guid, so text that constructor rejects raises
                        ' an exception here, after validation and before anything is stored.
                        ' BaseRowID is copied as sent, while RowID comes from the local counter.
                        .MTList.Add(New BusinessObjects.MTImportDeclaration.MTImportDeclarationSpecificationRow(doc) With {.MTCode = row.Code, .CNFEACode = row.CNFEA, .Quantity = row.Quantity,
                                                                                            .Summa = row.Amount, .CustomsDuty = row.CustomsDuty, .VATSumma = row.AmountVAT,
                                                                                            .BaseISN = New Guid(row.BaseISN), .BaseRowID = row.BaseRowID, .RowID = rowID})
                        rowID += 1
                    Next
                    .MaxRowId = rowID
                End If
                ' Unlike specification rows, amounts rows are built without the parent document
                ' and get no RowID, so they do not affect MaxRowId.
                If AmountsList IsNot Nothing Then
                    For Each amountsRow In AmountsList
                        .SummsList.Add(New BusinessObjects.MTImportDeclaration.MTImportDeclarationSummsRow() With {.CNFEACode = amountsRow.CNFEA, .TotalCustomsValue = amountsRow.TotalCustomsValue,
                                                                                            .TotalCustomsDutyPercent = amountsRow.TotalCustomsDutyPercent, .TotalVATPercent = amountsRow.TotalVATPercent})
                    Next
                End If
            End With
        End Sub
#End Region

    End Class

End Namespace
