' Maps an invoice exchange record, serialized by data contract and exposed to COM, onto an
' accountant business-object document and stores it. Import builds a store request from the mode
' and runs the attribute validations. It then has InitializeDocument copy the fields and waybill
' references into a new document, stores that document, and writes the document's ISN back into
' this record. After Import, the record therefore carries the identifier of the stored document.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.DataObjects
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE.BusinessObjects
Imports QuataVik.Core.GE.Common

Namespace Exchange
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("3BCE0230-E61F-4094-8D54-4838F1221E91")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")> _
Public Class MTInvoiceUnitGE
    Inherits ExchangeBaseDoc

    <DataMember(IsRequired:=False, Order:=0)> <StringValidator(13, False, TrimMode.All)> Public Property DocumentNumber As String = System.String.Empty
    <DataMember(IsRequired:=True, Order:=1)> <DateValidator(False)> Public Property DocumentDate As Date
    <DataMember(IsRequired:=False, Order:=2)> <StringValidator(12, False, TrimMode.All)> Public Property BuyerCode As String = System.String.Empty
    <DataMember(IsRequired:=True, Order:=3)> <StringValidator(3, True, TrimMode.All)> Public Property CurrencyCode As String = System.String.Empty
    <DataMember(IsRequired:=True, Order:=4)> <NumberValidator(11S, 4S, True, False)> Public Property CurrencyExchangeRate As Decimal
    <DataMember(IsRequired:=True, Order:=5)> <NumberValidator(5S, 0S, True, False)> Public Property CurrencyExchangeBase As Decimal
    <DataMember(IsRequired:=False, Order:=6)> <StringValidator(255, False, TrimMode.All)> Public Property Comment As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=7)> <StringValidator(100, False, TrimMode.All)> Public Property SupplierName As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=8)> <StringValidator(255, False, TrimMode.All)> Public Property SupplierLegalAddress As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=9)> <StringValidator(20, False, TrimMode.All)> Public Property SupplierTaxCode As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=10)> <StringValidator(50, False, TrimMode.All)> Public Property BuyerName As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=11)> <StringValidator(255, False, TrimMode.All)> Public Property BuyerBusinessAddress As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=12)> <StringValidator(20, False, TrimMode.All)> Public Property BuyerTaxCode As String = System.String.Empty
    <DataMember(IsRequired:=True, Order:=13)> <StringValidator(1, True, TrimMode.All)> Public Property VATType As String = System.String.Empty
    <DataMember(IsRequired:=True, Order:=14)> <NumberValidator(16S, 2S, True, False)> Public Property TotalAmount As Decimal
    <DataMember(IsRequired:=False, Order:=16)> <StringValidator(13, False, TrimMode.All)> Public Property InvoiceN As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=17)> <StringValidator(10, False, TrimMode.All)> Public Property InvoiceID As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=18)> <StringValidator(1, False, TrimMode.All)> Public Property RSInvoiceState As String = System.String.Empty
    <DataMember(IsRequired:=False, Order:=19)> <StringValidator(1, False, TrimMode.All)> Public Property RSInvoiceStatus As String = System.String.Empty
    ''' <summary>
    ''' Required, up to 38 characters, which fits a GUID in braces. When not blank,
    ''' InitializeDocument parses it with New Guid, and Import overwrites it with the stored
    ''' document's ISN.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=20)> <StringValidator(38, True, TrimMode.All)> Public Property ISN As String = System.String.Empty
    ''' <summary>
    ''' Hidden from COM and has no initializer, so it can be Nothing, in which case
    ''' InitializeDocument adds no waybill rows.
    ''' </summary>
    <ComVisible(False)> <DataMember(IsRequired:=False, Order:=21)> Public Property WayBillList As List(Of WayBillRow)

    <ComVisible(False)>
    Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
        Dim r As StoreRequest = CreateStoreRequest(mode)
        ' Validation runs before the business document is created or populated. The flag passed is
        ' true when the request makes a draft or this record is marked deleted.
        DoAttributeValidations(r.MakeDraft OrElse Me.IsDeleted)
        Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
        Dim doc As New Global.QuataVik.Accountant.BusinessObjects.MTInvoiceUnitGE(bos)
        InitializeDocument(bos, doc)
        Me.StoreDocument(bos, doc, r, False)
        ' Read only after StoreDocument, so the record reports the identifier the stored document
        ' holds.
        Me.ISN = doc.ISN.ToString
    End Sub

    ''' <summary>
    ''' Copies this record's values onto the business document, mostly under different member names,
    ''' such as TotalAmount into Summ and CurrencyExchangeRate into CurrExChngRate.
    ''' </summary>
    Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As Global.QuataVik.Accountant.BusinessObjects.MTInvoiceUnitGE)
        With doc
            .DocNum = Me.DocumentNumber
            .DocDate = Me.DocumentDate
            .CurrCode = Me.CurrencyCode
            .CurrExChngRate = Me.CurrencyExchangeRate
            .CurrExChngBase = Me.CurrencyExchangeBase
            .Comment = Me.Comment
            .BuyerCode = Me.BuyerCode
            .BuyerName = Me.BuyerName
            .BuyerBusinessAddress = Me.BuyerBusinessAddress
            .BuyerTaxCode = Me.BuyerTaxCode
            .VATType = Me.VATType
            .Summ = Me.TotalAmount
            .InvoiceN = Me.InvoiceN
            .InvoiceID = Me.InvoiceID
            ' State and status letters go through GECommon conversions instead of being assigned
            ' directly.
            .RSInvoiceState = GECommon.SetRSInvoiceState(Me.RSInvoiceState)
            .RSInvoiceStatus = GECommon.SetRSInvoiceStatus(Me.RSInvoiceStatus)
            If WayBillList IsNot Nothing Then
                For Each row As WayBillRow In WayBillList
                    ' Each row's ISN string becomes a Guid. New Guid throws FormatException on an
                    ' empty or malformed string, so one bad row stops initialization before
                    ' StoreDocument runs.
                    .WayBillList.Add(New Global.QuataVik.Accountant.BusinessObjects.MTInvoiceUnitGE.WayBillRow With {.WayBillDocISN = New Guid(row.ISN)})
                Next
            End If

            ' Only a non-blank ISN is parsed and assigned. A blank one leaves the document's own
            ' ISN untouched, and Import later copies that value back into this record.
            If Not String.IsNullOrWhiteSpace(Me.ISN) Then
                .OverWriteISN_OnlyForConvert = New Guid(Me.ISN)
            End If

        End With
    End Sub

End Class 'MTInvoiceUnitGE

End Namespace
