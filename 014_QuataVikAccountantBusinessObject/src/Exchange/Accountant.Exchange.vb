' Defines the data contracts that carry inventory overhead-expense documents and stock-taking rows
' across the service boundary, each member annotated with its serialization order and a validator.
' MTOverheadExpense.Import turns one received document into a stored business object: it builds a
' store request, validates the attributes, copies header fields and specification rows onto a new
' MTOverheadExp, stores it and writes the resulting identifier back into ISN. Specification rows
' are only data and are read by InitializeDocument. The stock-taking row class is a plain contract
' with no import logic.
Imports QuataVik.Core.Logger
Imports QuataVik.Core.Exchange
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Exchange

#Region "Inventory movements"

    ''' <summary>
    ''' One specification line of an overhead-expense document; InitializeDocument copies it into an
    ''' MTOverheadExpSpecificationRow, mapping Amount to Summa, Account to SyntAcc and
    ''' IncludeInDistribution to Include.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.example/Accountant/6.0")> _
    Public Class MTOverheadExpenseSpecificationRow

        <DataMember(IsRequired:=True, Order:=0)> _
        <StringValidator(20, True, TrimMode.All)> _
        Public Property MTCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1)> _
        <NumberValidator(14, 4, True, False)> _
        Public Property Quantity As Decimal

        <DataMember(IsRequired:=True, Order:=2)> _
        <NumberValidator(16, 2, True, False)> _
        Public Property Amount As Decimal

        <DataMember(IsRequired:=False, Order:=3)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property DistributedAmount As Decimal

        <DataMember(IsRequired:=True, Order:=4)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property Account As String = String.Empty

        <DataMember(IsRequired:=True, Order:=5)> _
        Public Property IncludeInDistribution As Boolean

        <DataMember(IsRequired:=True, Order:=6)> _
        <NumberValidator(7, 4, True, False)> _
        Public Property Coeff As Decimal

        ''' <summary>
        ''' Used only when the parent document's RefreshNumeration is False; otherwise it is
        ''' replaced by the row's position in the list.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=7)> _
        Public Property RowID As Integer = 0

    End Class

    ''' <summary>
    ''' All contracts here share one XML namespace, and the namespace is part of the wire contract,
    ''' so changing it breaks clients that serialize against it.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.example/Accountant/6.0")> _
    Public Class MTOverheadExpense
        Inherits ExchangeBaseDoc

        <DataMember(IsRequired:=True, Order:=0)> _
        <StringValidator(13, True, TrimMode.All)> _
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1)> _
        <DateValidator(False)> _
        Public Property DocumentDate As Date

        <DataMember(IsRequired:=False, Order:=2)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property CurrencyCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=4)> _
        <NumberValidator(11, 4, True, False)> _
        Public Property CurrencyExchangeRate As Decimal

        <DataMember(IsRequired:=True, Order:=5)> _
        <NumberValidator(5, 0, True, False)> _
        Public Property CurrencyExchangeBase As Decimal

        <DataMember(IsRequired:=False, Order:=6)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property SupplierCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=7)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property SupplierSyntAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=8)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property PrePaymentAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=9)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property VATSyntAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=10)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=11)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup2 As String = String.Empty

        ''' <summary>
        ''' Order values jump from 11 to 13 here and from 25 to 27 below; the serializer only needs
        ''' them ascending, so new members can take these gaps.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=13)> _
        <StringValidator(20, False, TrimMode.All)> _
        Public Property InvoiceNumber As String = String.Empty

        <DataMember(IsRequired:=False, Order:=14)> _
        <DateValidator(False)> _
        Public Property InvoiceDate As Nullable(Of Date)

        <DataMember(IsRequired:=True, Order:=15)> _
        <StringValidator(1, True, TrimMode.All)> _
        Public Property OverheadExpenseType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=16)> _
        <StringValidator(1, False, TrimMode.All)> _
        Public Property VATType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=17)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property AmountVAT As Decimal

        <DataMember(IsRequired:=False, Order:=18)> _
        <StringValidator(3, False, TrimMode.All)> _
        Public Property Storage As String = String.Empty

        <DataMember(IsRequired:=False, Order:=19)> _
        <StringValidator(1, False, TrimMode.All)> _
        Public Property DistrType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=20)> _
        <StringValidator(1, False, TrimMode.All)> _
        Public Property DistrSumBy As String = String.Empty

        <DataMember(IsRequired:=True, Order:=21)> _
        <NumberValidator(16, 2, True, False)> _
        Public Property Amount As Decimal

        <DataMember(IsRequired:=True, Order:=22)> _
        Public Property AllowMTListEdit As Boolean

        ''' <summary>
        ''' The 38-character limit matches the braced Guid text form; the value must parse as a
        ''' Guid, because InitializeDocument passes it to the Guid constructor, which throws
        ''' FormatException otherwise.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=23)> _
        <StringValidator(38, True, TrimMode.All)> _
        Public Property BaseISN As String = String.Empty

        <DataMember(IsRequired:=False, Order:=24)> _
        <StringValidator(38, False, TrimMode.All)> _
        Public Property ISN As String = String.Empty

        ''' <summary>
        ''' DataContractSerializer does not run property initializers when it deserializes, so a
        ''' message that omits this member yields False, not the True default seen here.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=25)> _
        Public Property RefreshNumeration As Boolean = True

        <DataMember(IsRequired:=False, Order:=27)> _
        Public Property IncludeVATInCost As Boolean = False

        ''' <summary>
        ''' May be Nothing after deserialization when the member is absent; InitializeDocument then
        ''' adds no rows.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=28)> _
        Public Property Specification As List(Of MTOverheadExpenseSpecificationRow)

        ''' <summary>
        ''' The store request is created first because its MakeDraft flag, together with IsDeleted,
        ''' is the argument passed to the attribute validation. Validation runs before any business
        ''' object is built, so a failure leaves nothing to clean up. ISN is only read back after
        ''' StoreDocument, so the caller sees the identifier the stored document received.
        ''' </summary>
        Public Overrides Sub Import(bosBase As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            Dim store As Core.StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(store.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New BusinessObjects.MTOverheadExp(bos)
            InitializeDocument(bos, doc)
            Me.StoreDocument(bos, doc, store, True)
            ISN = doc.ISN.ToString()
        End Sub

        ''' <summary>
        ''' Copies every header field onto the business object and then appends the specification
        ''' rows in list order. Several names differ between the contract and the object, for
        ''' example Amount becomes Summ and AmountVAT becomes SummVAT. Rows are added to MTList,
        ''' which starts from whatever the new MTOverheadExp holds.
        ''' </summary>
        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.MTOverheadExp)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .CurrCode = CurrencyCode
                .CurrExChngRate = CurrencyExchangeRate
                .CurrExChngBase = CurrencyExchangeBase
                .SupplierCode = SupplierCode
                .SupplierSyntAcc = SupplierSyntAccount
                .PrePaymentSyntAcc = PrePaymentAccount
                .VATSyntAcc = VATSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .IncludeVATInCost = IncludeVATInCost
                .InvoiceNumber = InvoiceNumber
                .InvoiceDate = InvoiceDate
                .OverheadExpType = OverheadExpenseType
                .VATType = VATType
                .SummVAT = AmountVAT
                ' Me is written out because inside the With block .Storage names the document's
                ' member; this reads the contract's own Storage.
                .Storage = Me.Storage
                .AllowMTListEdit = AllowMTListEdit
                .DistrType = DistrType
                .DistrSumBy = DistrSumBy
                .Summ = Amount
                .Comment = Comment
                ' Throws here for any text that is not a Guid, after the earlier fields have
                ' already been set on doc.
                .BaseISN = New Guid(BaseISN)
                ' Running position counter for rows: with RefreshNumeration True, three rows sent
                ' with RowIDs 5, 9 and 2 are stored as 0, 1 and 2.
                Dim rn As Integer = 0
                If Specification IsNot Nothing Then
                    For Each row As MTOverheadExpenseSpecificationRow In Specification
                        .MTList.Add(New BusinessObjects.MTOverheadExp.MTOverheadExpSpecificationRow(doc) With {
                            .MTCode = row.MTCode,
                            .Quantity = row.Quantity,
                            .Summa = row.Amount,
                            .DistributedSumma = row.DistributedAmount,
                            .SyntAcc = row.Account,
                            .Include = row.IncludeInDistribution,
                            .Coeff = row.Coeff,
                            .RowID = If(RefreshNumeration, rn, row.RowID)})
                        ' Incremented for every row, even when RefreshNumeration is False and the
                        ' counter goes unused.
                        rn = rn + 1
                    Next
                End If
            End With
        End Sub

    End Class

#End Region

#Region "Stock taking"

    ''' <summary>
    ''' One stock-taking line carrying estimated, actual and variance quantities plus estimated and
    ''' actual amounts; no code here derives one value from another, so the sender supplies each of
    ''' them.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.example/Accountant/6.0")> _
    Public Class MTStockTakingSpecificationRow

        <DataMember(IsRequired:=True, Order:=0)> _
        <StringValidator(20, True, TrimMode.All)> _
        Public Property MTCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=1)> _
        <NumberValidator(14, 4, False, False)> _
        Public Property EstimatedQuantity As Decimal

        <DataMember(IsRequired:=False, Order:=2)> _
        <NumberValidator(14, 4, False, False)> _
        Public Property ActualQuantity As Decimal

        ''' <summary>
        ''' Its validator's fourth argument differs from the neighbouring quantity members, so its
        ''' checks are not the same as theirs.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=3)> _
        <NumberValidator(14, 4, False, True)> _
        Public Property VarianceQuantity As Decimal

        <DataMember(IsRequired:=False, Order:=4)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property EstimatedAmount As Decimal

        <DataMember(IsRequired:=False, Order:=5)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property ActualAmount As Decimal

    End Class

#End Region

End Namespace
