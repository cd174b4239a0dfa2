' Carries an invoice-for-pay document over the exchange contract and turns it into the accountant
' business object of the same name. The class extends MTInvoiceRetail with supplier address,
' currency, foreign-buyer and attachment members. Import validates, copies the header and
' specification rows into a new business object through InitializeDocument, and stores it. It then
' writes the stored document's ISN back and imports the attachments against that ISN, so the
' attachment step must follow StoreDocument.
Imports QuataVik.Core.BusinessObjectsDataTransfer
Imports QuataVik.Core.Attachments
Imports QuataVik.Core.Exchange.Attributes
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports QuataVik.Core.Exchange

Namespace Exchange
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
    <ComVisible(True), Guid("DA30B6A7-1477-40D6-9849-808F1B393751"), ClassInterface(ClassInterfaceType.AutoDual)> _
    Public Class InvoiceForPay
        Inherits MTInvoiceRetail
        ''' <summary>
        ''' Gives the two strings a non-null start for objects built in code; DataContractSerializer
        ''' does not run constructors, so a deserialized instance without an optional
        ''' SupplierBusinessAddress element keeps Nothing.
        ''' </summary>
        Public Sub New()
            SupplierBusinessAddress = String.Empty
            CurrencyCode = String.Empty
        End Sub

        <DataMember(IsRequired:=False, Order:=50), StringValidator(255, False)> _
        Public Property SupplierBusinessAddress As String

        <DataMember(IsRequired:=True, Order:=51), StringValidator(3)> _
        Public Property CurrencyCode As String

        <DataMember(IsRequired:=True, Order:=52), NumberValidator(11, 4, True, False)> _
        Public Property CurrencyExchangeRate As Decimal

        <DataMember(IsRequired:=True, Order:=53), NumberValidator(5, 0, True, False)> _
        Public Property CurrencyExchangeBase As Decimal

        <DataMember(IsRequired:=False, Order:=55)> _
        Public Property BuyerForeign As Boolean

        <DataMember(IsRequired:=False, Order:=1000)> _
        Public Property Attachments() As Attachment()


        ''' <summary>
        ''' Kept off the COM interface because its parameters are server-side types that the class's
        ''' AutoDual interface would otherwise expose.
        ''' </summary>
        <ComVisible(False)> _
        Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As QuataVik.Core.Exchange.ImportMode)
            Dim sr As Core.StoreRequest = CreateStoreRequest(mode)
            ' Validation runs before any business object is built; the flag is true when the
            ' request makes a draft or this object is marked deleted.
            DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.InvoiceForPay(bos)

            InitializeDocument(bos, doc)
            ' Passes False, where the decomplectation and import-declaration imports pass True.
            Me.StoreDocument(bos, doc, sr, False)

            With doc
                ' Read after storing so the exchange object reports the stored document's ISN,
                ' which also keys the attachment import.
                ISN = .ISN.ToString
                Dim manager As AttachmentsManager = New AttachmentsManager(bosBase)
                manager.Import(.ISN, Attachments)
            End With
        End Sub

        Private Overloads Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As QuataVik.Accountant.BusinessObjects.InvoiceForPay)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .Storage = Storage
                .Discount = DiscountPercent
                .CurrCode = CurrencyCode
                .CurrExChngRate = CurrencyExchangeRate
                .CurrExChngBase = CurrencyExchangeBase
                .Comment = Comment
                .Contract = ContractNumber
                .ContractDate = ContractDate
                .SupplierBusinessAddress = SupplierBusinessAddress
                .SupplierSettlAcc = SupplierSettlementAccount
                .SupplierMngPost = SupplierManagerPost
                .SupplierMngName = SupplierManagerName
                .SupplierChiefAccPost = SupplierChiefAccountantPost
                .SupplierChiefAccName = SupplierChiefAccountantName
                .BuyerCode = BuyerCode
                .BuyerSyntAcc = BuyerSyntAccount
                .BuyerName = BuyerName
                .BuyerBusinessAddress = BuyerBusinessAddress
                .BuyerLegalAddress = BuyerLegalAddress
                .BuyerSettlAcc = BuyerSettlementAccount
                .BuyerTaxCode = BuyerTaxCode
                .BuyerMngPost = BuyerManagerPost
                .BuyerMngName = BuyerManagerName
                .BuyerChiefAccPost = BuyerChiefAccountantPost
                .BuyerChiefAccName = BuyerChiefAccountantName
                .BuyerForeign = BuyerForeign
                .VATType = VATType
                .SummVAT = AmountVAT

                ' Rows get consecutive RowIDs from 0 and MaxRowId ends at the row count: three
                ' rows become 0, 1, 2 with MaxRowId 3; an empty list gives 0, and a Nothing list
                ' leaves MTList and MaxRowId untouched.
                Dim rowID As Integer = 0
                If Specification IsNot Nothing Then
                    For Each row In Specification
                        .MTList.Add(New QuataVik.Accountant.BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow(doc) With _
                        {.IsStorageRequired = False, _
                         .ItemType = row.ItemType, _
                         .Storage = row.Storage, _
                         .ItemCode = row.ItemCode, _
                         .Quantity = row.Quantity, _
                         .InitPrice = row.InitialPrice, _
                         .Price = row.Price, _
                         .Discount = row.Discount, _
                         .Summa = row.Amount, _
                         .VAT = row.VAT, _
                         .CostSyntAcc = row.CostSyntAccount, _
                         .RowID = rowID})
                        rowID += 1
                    Next
                    .MaxRowId = rowID
                End If
                ' Set after the loop and outside the Nothing check, so the total comes from
                ' TotalAmount as sent and is not summed from the rows.
                .Summ = TotalAmount
            End With
        End Sub

    End Class
End Namespace
