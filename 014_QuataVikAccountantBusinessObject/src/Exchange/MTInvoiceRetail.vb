' Holds one retail invoice as an exchange data contract and imports it into the business-object
' layer. Each public property carries a DataMember order and a validator attribute, and the
' constructor gives the string properties empty values. Import builds a store request first,
' because its draft flag decides how strictly the attributes are validated. It then creates a
' BusinessObjects.MTInvoiceRetail, copies the header and specification rows into it through
' InitializeDocument, and stores it. Finally it writes the stored document's ISN back onto this
' object. AddRow lets callers, including COM clients that cannot see the generic Specification
' list, build rows one at a time.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange
	''' <summary>
	''' The fixed Guid and AutoDual class interface expose this class to COM with a stable identity,
	''' so its public members form the COM contract.
	''' </summary>
	<System.Runtime.InteropServices.Guid("4C95C6A0-F355-4A81-85F4-086B63ED2087")> _
	<ClassInterface(ClassInterfaceType.AutoDual)> _
	<ComVisible(True)> _
	<DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
	Public Class MTInvoiceRetail
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Only the string properties are reset, so a field the caller never sets reaches
        ''' validation and InitializeDocument as an empty string rather than Nothing. Dates, amounts
        ''' and Specification keep their defaults, and ContractDate stays Nothing.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            BuyerCode = String.Empty
            ContractNumber = String.Empty
            BuyerSyntAccount = String.Empty
            BankAcquiringAccount = String.Empty
            VATSyntAccount = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            Comment = String.Empty
            SupplierName = String.Empty
            SupplierLegalAddress = String.Empty
            SupplierSettlementAccount = String.Empty
            SupplierTaxCode = String.Empty
            SupplierManagerPost = String.Empty
            SupplierManagerName = String.Empty
            SupplierChiefAccountantPost = String.Empty
            SupplierChiefAccountantName = String.Empty
            BuyerName = String.Empty
            BuyerLegalAddress = String.Empty
            BuyerBusinessAddress = String.Empty
            BuyerSettlementAccount = String.Empty
            BuyerTaxCode = String.Empty
            BuyerManagerPost = String.Empty
            BuyerManagerName = String.Empty
            BuyerChiefAccountantPost = String.Empty
            BuyerChiefAccountantName = String.Empty
            BuyerStateRegisterNumber = String.Empty
            BuyerPassportNumber = String.Empty
            VATType = String.Empty
            Storage = String.Empty
            ECRCheckNumber = String.Empty
            CashDesk = String.Empty
            ISN = String.Empty
            ' DiscountPercent is given an explicit 0, which is also the Decimal default.
            DiscountPercent = 0
        End Sub

#Region " Fields "

        ''' <summary>
        ''' In this class the boolean in StringValidator and NumberValidator is True only on the
        ''' members whose DataMember has IsRequired:=True: DocumentNumber, VATType and TotalAmount.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)> _
        <StringValidator(13, True, TrimMode.All)> _
        Public Property DocumentNumber() As String

        ''' <summary>
        ''' DocumentDate is a non-nullable Date, so an unset value is Date's default rather than a
        ''' missing value.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=10)> _
        <DateValidator(False)> _
        Public Property DocumentDate() As Date

        <DataMember(IsRequired:=False, Order:=20)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property BuyerCode() As String

        <DataMember(IsRequired:=False, Order:=30)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property ContractNumber() As String

        ''' <summary>
        ''' ContractDate is nullable, so it can be omitted from the message and is passed to the
        ''' business object as Nothing.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=40)> _
        <DateValidator(False)> _
        Public Property ContractDate() As Date?

        <DataMember(IsRequired:=False, Order:=50)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property BuyerSyntAccount() As String

        <DataMember(IsRequired:=False, Order:=70)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property BankAcquiringAccount() As String

        <DataMember(IsRequired:=False, Order:=80)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property VATSyntAccount() As String

        <DataMember(IsRequired:=False, Order:=100)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup1() As String

        <DataMember(IsRequired:=False, Order:=110)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup2() As String

        <DataMember(IsRequired:=False, Order:=160)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment() As String

        <DataMember(IsRequired:=False, Order:=170)> _
        <StringValidator(100, False, TrimMode.All)> _
        Public Property SupplierName() As String

        <DataMember(IsRequired:=False, Order:=180)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property SupplierLegalAddress() As String

        <DataMember(IsRequired:=False, Order:=190)> _
        <StringValidator(22, False, TrimMode.All)> _
        Public Property SupplierSettlementAccount() As String

        <DataMember(IsRequired:=False, Order:=200)> _
        <StringValidator(20, False, TrimMode.All)> _
        Public Property SupplierTaxCode() As String

        <DataMember(IsRequired:=False, Order:=210)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property SupplierManagerPost() As String

        <DataMember(IsRequired:=False, Order:=220)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property SupplierManagerName() As String

        <DataMember(IsRequired:=False, Order:=230)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property SupplierChiefAccountantPost() As String

        <DataMember(IsRequired:=False, Order:=240)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property SupplierChiefAccountantName() As String

        <DataMember(IsRequired:=False, Order:=250)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerName() As String

        <DataMember(IsRequired:=False, Order:=260)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property BuyerLegalAddress() As String

        <DataMember(IsRequired:=False, Order:=270)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property BuyerBusinessAddress() As String

        <DataMember(IsRequired:=False, Order:=280)> _
        <StringValidator(22, False, TrimMode.All)> _
        Public Property BuyerSettlementAccount() As String

        <DataMember(IsRequired:=False, Order:=290)> _
        <StringValidator(20, False, TrimMode.All)> _
        Public Property BuyerTaxCode() As String

        <DataMember(IsRequired:=False, Order:=300)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property BuyerManagerPost() As String

        <DataMember(IsRequired:=False, Order:=310)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerManagerName() As String

        <DataMember(IsRequired:=False, Order:=310)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property BuyerChiefAccountantPost() As String

        <DataMember(IsRequired:=False, Order:=320)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerChiefAccountantName() As String

        <DataMember(IsRequired:=False, Order:=330)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerStateRegisterNumber() As String

        <DataMember(IsRequired:=False, Order:=340)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property BuyerPassportNumber() As String

        <DataMember(IsRequired:=True, Order:=350)> _
        <StringValidator(1, True, TrimMode.All)> _
        Public Property VATType() As String

        <DataMember(IsRequired:=False, Order:=360)> _
        <StringValidator(3, False, TrimMode.All)> _
        Public Property Storage() As String

        <DataMember(IsRequired:=True, Order:=370)> _
        <NumberValidator(16, 2, True, False)> _
        Public Property TotalAmount() As Decimal

        <DataMember(IsRequired:=False, Order:=380)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property PlasticCardAmount() As Decimal

        <DataMember(IsRequired:=False, Order:=390)> _
        <NumberValidator(16, 2, False, False)> _
        Public Property AmountVAT() As Decimal

        <DataMember(IsRequired:=False, Order:=410)> _
        <StringValidator(13, False, TrimMode.All)> _
        Public Property ECRCheckNumber() As String

        <DataMember(IsRequired:=False, Order:=420)> _
        <StringValidator(8, False, TrimMode.All)> _
        Public Property CashDesk() As String

        ''' <summary>
        ''' A limit of 38 characters fits a GUID written in its braced string form. The value is
        ''' parsed as a Guid in InitializeDocument.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=430)> _
        <StringValidator(38, False, TrimMode.All)> _
        Public Property ISN() As String

        ''' <summary>
        ''' DiscountPercent is the only member whose NumberValidator has True as the last argument.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=440)> _
        <NumberValidator(6, 2, False, True)> _
        Public Property DiscountPercent() As Decimal

        ''' <summary>
        ''' Generic List types cannot be exposed through COM, so this property is hidden from COM
        ''' and filled there through AddRow instead.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=470)> _
        <ComVisible(False)> _
        Public Property Specification() As List(Of MTInvoiceSpecificationRow)

#End Region

        ''' <summary>
        ''' Callers must pass a server that is a BusinessObjectsServer, because the CType below
        ''' throws InvalidCastException for any other type.
        ''' </summary>
        <ComVisible(False)> _
        Public Overrides Sub Import(bosBase As Core.BusinessObjectsServerBase, _
                                    mode As Core.Exchange.ImportMode)

            ' The request is created before validation because its MakeDraft flag, together with
            ' IsDeleted, is what DoAttributeValidations is told.
            Dim request = MyBase.CreateStoreRequest(mode)
            MyBase.DoAttributeValidations(request.MakeDraft OrElse MyBase.IsDeleted)

            Dim bos = CType(bosBase, BusinessObjectsServer)
            Dim doc = New BusinessObjects.MTInvoiceRetail(bos)

            ' The document must be fully populated before StoreDocument runs, since storing works
            ' on the business object and not on this exchange object.
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, request, True)
            ' ISN is read from the document after it has been stored, so the caller sees the
            ' stored document's identifier on this exchange object.
            ISN = doc.ISN.ToString()
        End Sub

        ''' <summary>
        ''' Copies the exchange fields onto the business object under its own property names, for
        ''' example CashDesk to Cash and AmountVAT to SummVAT. It then rebuilds the specification as
        ''' child rows of doc.
        ''' </summary>
        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.MTInvoiceRetail)
            With doc
                .DocNum = DocumentNumber
                .DocDate = Me.DocumentDate
                .ECRCheckNum = ECRCheckNumber

                .Cash = CashDesk
                .Storage = Storage
                .Discount = DiscountPercent
                .Comment = Comment

                .Contract = ContractNumber
                .ContractDate = ContractDate
                .VATSyntAcc = VATSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .BankAcquiringAccount = BankAcquiringAccount

                .SupplierSettlAcc = SupplierSettlementAccount
                .SupplierMngPost = SupplierManagerPost
                .SupplierMngName = SupplierManagerName
                .SupplierChiefAccPost = SupplierChiefAccountantPost
                .SupplierChiefAccName = SupplierChiefAccountantName

                .BuyerCode = BuyerCode
                .BuyerSyntAcc = BuyerSyntAccount
                .BuyerBusinessAddress = BuyerBusinessAddress
                .BuyerName = BuyerName
                .BuyerLegalAddress = BuyerLegalAddress
                .BuyerSettlAcc = BuyerSettlementAccount
                .BuyerTaxCode = BuyerTaxCode
                .BuyerMngPost = BuyerManagerPost
                .BuyerMngName = BuyerManagerName
                .BuyerChiefAccPost = BuyerChiefAccountantPost
                .BuyerChiefAccName = BuyerChiefAccountantName
                .BuyerStateRegNum = BuyerStateRegisterNumber
                .BuyerPassport = BuyerPassportNumber

                .VATType = VATType
                .SummVAT = AmountVAT
                .SummPlCard = PlasticCardAmount

                ' Row IDs are zero-based and consecutive in list order. For three rows the IDs are
                ' 0, 1 and 2, and MaxRowId ends at 3.
                Dim rowID As Integer = 0
                If Specification IsNot Nothing Then
                    For Each slr As MTInvoiceSpecificationRow In Specification
                        ' Each row is created with doc as its owner and then added to doc.MTList,
                        ' so a row exists in the document only once the Add below runs.
                        Dim lnk As New BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow(doc)
                        lnk.ItemType = slr.ItemType
                        lnk.Storage = slr.Storage
                        lnk.ItemCode = slr.ItemCode
                        lnk.Quantity = slr.Quantity
                        lnk.InitPrice = slr.InitialPrice
                        lnk.Discount = slr.Discount
                        lnk.Price = slr.Price
                        lnk.VAT = slr.VAT
                        lnk.Summa = slr.Amount
                        ' The party method comes from no input field. Every imported row gets
                        ' AutoSelection.
                        lnk.PartyMethod = Core.Resources.AutoSelection
                        lnk.ExpenseSyntAcc = slr.ExpenseSyntAccount
                        lnk.IncomeSyntAcc = slr.IncomeSyntAccount
                        lnk.RowID = rowID
                        .MTList.Add(lnk)
                        rowID = rowID + 1
                    Next
                    ' MaxRowId is only set when Specification exists. An empty list sets it to 0,
                    ' and a Nothing list leaves the document's own value unchanged.
                    .MaxRowId = rowID
                End If
                ' Summ is written after the rows have been added, so the supplied TotalAmount is
                ' the last value this method puts there.
                .Summ = TotalAmount
                'ISN -------------
                If Not String.IsNullOrWhiteSpace(ISN) Then
					' A blank or whitespace ISN leaves the business object's own ISN alone. Any
					' other text must parse as a Guid, or the Guid constructor throws
					' FormatException and the import stops before StoreDocument.
					.OverWriteISN_OnlyForConvert = New Guid(ISN)
                End If

                ' Extension data is copied last, and only when the business object reports that it
                ' has an extension.
                If .HasExtension Then _
                    .Extension.FromExchange(Me.Extension, False)
            End With
        End Sub

		''' <summary>
		''' Creates Specification on first use, so a freshly constructed invoice, whose list is
		''' Nothing, can take rows. The row is added before it is returned, so the caller fills in
		''' the instance the list already holds.
		''' </summary>
		Public Function AddRow() As MTInvoiceSpecificationRow
			If Specification Is Nothing Then _
				Specification = New List(Of MTInvoiceSpecificationRow)
			Dim row = New MTInvoiceSpecificationRow()
			Specification.Add(row)
			Return row
		End Function

	End Class

End Namespace
