' Defines the exchange form of an income document and two small partner data contracts, all
' serialized under one DataContract namespace. MTIncome holds header values plus a list of
' specification rows, each property carrying a validator attribute. Import first builds a store
' request, then runs the attribute validations, copies everything into a new
' BusinessObjects.MTIncome through InitializeDocument, stores it, and finally writes the stored
' ISN back onto this object. PartnerSettlementAccount and PartnerBusinessAddressRow carry only
' validated string properties and no logic.
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServerBase
Imports QuataVik.Core.Exchange
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange
''' <summary>
''' COM clients bind to this class through the fixed Guid and an AutoDual interface. Specification
''' is marked ComVisible(False) because a generic List cannot be exposed to COM, which makes AddRow
''' the COM route for adding rows. DataMember Order values decide element order in serialized
''' output, and IsRequired members must be present for deserialization to succeed.
''' </summary>
<ComVisible(True)> _
<Guid("E67C6199-94BF-4618-864D-950981B42403")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
Public Class MTIncome
    Inherits ExchangeBaseDoc


#Region "Properties"
    'DocNumber
    <DataMember(IsRequired:=True, Order:=0)> _
    <StringValidator(13, True, TrimMode.All)>
    Public Property DocumentNumber As String = String.Empty

    'PartnerName
    <DataMember(IsRequired:=False, Order:=1)> _
    <StringValidator(50, False, TrimMode.All)>
    Public Property PartnerName As String = String.Empty

    'DocDate
    <DataMember(IsRequired:=True, Order:=2)> _
    <DateValidator()>
    Public Property DocumentDate As DateTime

    'Comment
    <DataMember(IsRequired:=False, Order:=3)> _
    <StringValidator(255, False, TrimMode.All)>
    Public Property Comment As String = String.Empty

    'Currency
    <DataMember(IsRequired:=True, Order:=4)> _
    <StringValidator(3, True, TrimMode.All)>
    Public Property CurrencyCode As String = String.Empty

    'Currency rate
    <DataMember(IsRequired:=True, Order:=5)> _
    <NumberValidator(11, 4, True)>
    Public Property CurrencyExchangeRate As Decimal

    'Currency Base
    <DataMember(IsRequired:=True, Order:=6)> _
    <NumberValidator(5, 0, True)>
    Public Property CurrencyExchangeBase As Decimal

    'Storage
    <DataMember(IsRequired:=False, Order:=7)> _
    <StringValidator(3, False, TrimMode.All)>
    Public Property Storage As String = String.Empty

    'PartnerCode
    <DataMember(IsRequired:=False, Order:=8)> _
    <StringValidator(12, False, TrimMode.All)>
    Public Property PartnerCode As String = String.Empty

    'PartnerAccount
    <DataMember(IsRequired:=False, Order:=9)> _
    <StringValidator(12, False, TrimMode.All)>
    Public Property PartnerAccount As String = String.Empty

    'PrePayment Account
    <DataMember(IsRequired:=False, Order:=10)> _
    <StringValidator(12, False, TrimMode.All)>
    Public Property PrePaymentAccount As String = String.Empty

    'AnalyticGroup1
    <DataMember(IsRequired:=False, Order:=11)> _
    <StringValidator(12, False, TrimMode.All)>
    Public Property AnalyticGroup1 As String = String.Empty

    'AnalyticGroup2
    <DataMember(IsRequired:=False, Order:=12)> _
    <StringValidator(12, False, TrimMode.All)>
    Public Property AnalyticGroup2 As String = String.Empty

    'InvoiceNumber
    <DataMember(IsRequired:=False, Order:=14)> _
    <StringValidator(20, False, TrimMode.All)>
    Public Property InvoiceNumber As String = String.Empty

    'InvoiceDate
    <DataMember(IsRequired:=False, Order:=15)> _
    <DateValidator()>
    Public Property InvoiceDate As Nullable(Of DateTime)

    'AmountVAT
    <DataMember(IsRequired:=False, Order:=16)> _
    <NumberValidator(16, 2, False)>
    Public Property AmountVAT As Decimal

    'Trust
    <DataMember(IsRequired:=False, Order:=17)> _
    <StringValidator(6, False, TrimMode.All)>
    Public Property Trust As String = String.Empty

    'Mediator
    <DataMember(IsRequired:=False, Order:=18)> _
    <StringValidator(50, False, TrimMode.All)>
    Public Property Mediator As String = String.Empty


    'Machine
    <DataMember(IsRequired:=False, Order:=19)> _
    <StringValidator(9, False, TrimMode.All)>
    Public Property Machine As String = String.Empty

    'ChiefAccountant
    <DataMember(IsRequired:=False, Order:=20)> _
    <StringValidator(50, False, TrimMode.All)>
    Public Property ChiefAccountant As String = String.Empty

    'Allower
    <DataMember(IsRequired:=False, Order:=21)> _
    <StringValidator(50, False, TrimMode.All)>
    Public Property Allower As String = String.Empty

    'Response
    <DataMember(IsRequired:=False, Order:=22, EmitDefaultValue:=False)> _
    <StringValidator(50, False, TrimMode.All)>
    Public Property Response As String = String.Empty

    'IncomeType
    <DataMember(IsRequired:=True, Order:=25)> _
    <StringValidator(1, True, TrimMode.All)>
    Public Property IncomeType As String = String.Empty

    'VATType
    <DataMember(IsRequired:=False, Order:=26)> _
    <StringValidator(1, False, TrimMode.All)>
    Public Property VATType As String = String.Empty

    'ISN
    <DataMember(IsRequired:=False, Order:=27)> _
    <StringValidator(38, False, TrimMode.All)>
    Public Property ISN As String = String.Empty

    'IncludeVATInCost
    <DataMember(IsRequired:=False, Order:=29)> _
    Public Property IncludeVATInCost As Boolean = False


    'DiscountPercent
    <DataMember(IsRequired:=False, Order:=30)> _
    <NumberValidator(6, 2, False)>
    Public Property DiscountPercent As Decimal

    'Specification
    <ComVisible(False)> _
    <DataMember(IsRequired:=False, Order:=31)> _
    Public Property Specification As List(Of MTIncomeSpecificationRow)

#End Region

#Region "Methods, Constructors"

    ''' <summary>
    ''' The store request is created first because its MakeDraft flag feeds the validation call. The
    ''' validations therefore run before any value reaches the business object. Passing a server
    ''' that is not a BusinessObjectsServer makes the CType conversion throw before anything is
    ''' built.
    ''' </summary>
    <ComVisible(False)>
    Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
        Dim request = CreateStoreRequest(mode)

        ' The flag passed here is True for drafts and for documents marked deleted, and False
        ' otherwise.
        DoAttributeValidations(request.MakeDraft OrElse Me.IsDeleted)

        Dim bos = CType(bosBase, BusinessObjectsServer)

        ' The new business object is tied to the same server that is later used to store it.
        Dim doc = New BusinessObjects.MTIncome(bos)
        InitializeDocument(bos, doc)
        StoreDocument(bos, doc, request, False)

        ' The ISN is copied back after storing, so callers read the identifier of the document as
        ' it was actually stored.
        Me.ISN = doc.ISN.ToString()
    End Sub


    ''' <summary>
    ''' Most header values are copied one to one, though several names change on the way, for
    ''' example PartnerAccount to PartnerSyntAcc and IncomeType to MTIncomeType. Rows are translated
    ''' only when a Specification list exists. A sent ISN overrides the document's own, and
    ''' extension data is copied last.
    ''' </summary>
    Private Overloads Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As BusinessObjects.MTIncome)

        With doc
            .DocNum = Me.DocumentNumber
            .DocDate = Me.DocumentDate

            .Storage = Me.Storage

            .CurrCode = Me.CurrencyCode
            .CurrExChngRate = Me.CurrencyExchangeRate
            .CurrExChngBase = Me.CurrencyExchangeBase

            .PartnerCode = Me.PartnerCode
            .PartnerName = Me.PartnerName
            .PartnerSyntAcc = Me.PartnerAccount
            .PrePaymentSyntAcc = Me.PrePaymentAccount

            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2

            .InvoiceNumber = Me.InvoiceNumber
            .InvoiceDate = Me.InvoiceDate

            .Comment = Me.Comment

            .MTIncomeType = Me.IncomeType
            .VATType = Me.VATType

            .IncludeVATInCost = Me.IncludeVATInCost
            .Discount = Me.DiscountPercent

            'SPECIFICATION
            If Not Me.Specification Is Nothing Then
                Dim seq As Integer = 0
                ' Every explicit RowID is collected before the loop, so a generated id also avoids
                ' ids held by rows that come later in the list. Repeated explicit ids collapse
                ' into one entry in the set.
                Dim usedRowIds As New HashSet(Of Integer)(Specification.Where(Function(r) r.RowID <> -1).Select(Function(r) r.RowID))
                For Each _Row In Specification
                    Dim row = New BusinessObjects.MTIncome.MTIncomeSpecificationRow(doc)

                    row.MTCode = _Row.Code
                    row.Quantity = _Row.Quantity
                    ' An InitialPrice of zero counts as not sent, so Price is used instead. For
                    ' example, InitialPrice 0 and Price 12.5 give an InitialCost of 12.5, while
                    ' InitialPrice 15 and Price 12.5 give 15.
                    row.InitialCost = If(_Row.InitialPrice = 0, _Row.Price, _Row.InitialPrice)
                    row.Discount = _Row.Discount
                    ' Cost always takes Price, whatever InitialPrice holds.
                    row.Cost = _Row.Price
                    row.VAT = _Row.VAT
                    row.Summa = _Row.Amount
                    row.SyntAcc = _Row.Account
                    ' A RowID of -1 means no id was sent, so the row takes its 0-based position in
                    ' the list instead, or the next free id when another row holds that one. The
                    ' position counter advances for every row, including rows that carry their own
                    ' id.
                    row.RowID = If(_Row.RowID = -1, MTIncomeGE.NextFreeRowId(usedRowIds, seq), _Row.RowID)

                    ' Rows are appended in the order they appear in Specification.
                    .MTList.Add(row)

                    seq += 1
                Next

                ' The next free row id is one past the highest id in the list. For example, ids 0,
                ' 1 and 5 give 6. This is only set when a specification list with rows was sent.
                If .MTList.Any() Then .MaxRowId = .MTList.Max(Function(x) x.RowID) + 1

            End If

            ' The header VAT amount is copied as sent and is not recomputed from the row VAT
            ' values here.
            .SummVAT = Me.AmountVAT
            .Trust = Me.Trust
            .Mediator = Me.Mediator
            .Machine = Me.Machine
            .Chief = Me.ChiefAccountant
            .Allower = Me.Allower
            .Response = Me.Response

            ' The ISN is used only when it holds non-blank text. Text that is not a valid Guid
            ' makes the Guid constructor throw a FormatException, which ends Import before
            ' anything is stored.
            If Not String.IsNullOrWhiteSpace(ISN) Then
                .OverWriteISN_OnlyForConvert = New Guid(Me.ISN)
            End If

            ' Extension data is copied only when the target document supports an extension.
            ' Otherwise the Extension set on this object is ignored.
            If .HasExtension Then
                .Extension.FromExchange(Extension, False)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Creates the Specification list on first use and returns the new, empty row so the caller can
    ''' fill it in place. The row is already in the list when it is returned.
    ''' </summary>
    Public Function AddRow() As MTIncomeSpecificationRow
        If Specification Is Nothing Then
            Specification = New List(Of MTIncomeSpecificationRow)
        End If

        Dim result = New MTIncomeSpecificationRow
        Specification.Add(result)
        Return result
    End Function

#End Region

End Class

''' <summary>
''' A data contract with two required strings, serialized in the same namespace as MTIncome.
''' </summary>
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
Public Class PartnerSettlementAccount

#Region "Properties"

    ''' <summary>
    ''' Order 0 places Account before Name in serialized output. A missing element fails
    ''' deserialization because IsRequired is set.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)> _
    <StringValidator(22, True, TrimMode.All)>
    Public Property Account As String = ""


    'Name
    <DataMember(IsRequired:=True, Order:=1)> _
    <StringValidator(50, True, TrimMode.All)>
    Public Property Name As String = ""

#End Region

End Class


''' <summary>
''' A data contract holding a single required Name string.
''' </summary>
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
Public Class PartnerBusinessAddressRow


#Region "Properties"


    'RecPartnerAddressRow_Name 
    <DataMember(IsRequired:=True, Order:=0)> _
    <StringValidator(255, True, TrimMode.All)>
    Public Property Name As String = ""

#End Region


End Class

End Namespace
