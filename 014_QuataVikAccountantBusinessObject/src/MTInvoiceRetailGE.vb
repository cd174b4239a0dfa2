' Extends the retail invoice document with shipping, driver, transport and waybill/invoice fields.
' The extra values travel three ways. FillBody and ParseBody keep them in the document body.
' GettingIdentifiersFromCodes and GettingCodesFromIdentifiers pack some of them into the
' fixed-width SpecField string and several base fields, and unpack them again. PrepareToExport
' copies them into an exchange object. InnerStore and Delete keep a separate store of waybill and
' invoice IDs in step with the document's own storage.
Imports System.Text
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common

#Region "Support partial classes"
#Region "Documents"

''' <summary>
''' The retail invoice document, with its extra header fields and the code that saves, packs, copies
''' and exports them.
''' </summary>
Public Class MTInvoiceRetailGE
    Inherits MTInvoiceRetail

#Region "Header Variables and Properties"

    Public Property BuyerForeign As Boolean = False
    Public Property SupplierBusinessAddress As String = ""
    ''' <summary>
    ''' Not written to the body. It is carried as the second character of SpecField, so it must stay
    ''' a single character.
    ''' </summary>
    Public Property ShippingType As String = ""
    Public Property ShippingAddressStart As String = ""
    Public Property ShippingAddressEnd As String = ""
    Public Property TransportType As String = ""
    Public Property TransportOtherCaption As String = ""
    Public Property DriverID As String = ""
    Public Property DriverPerson As String = ""
    Public Property DriverForeign As Boolean = False
    Public Property CarNumber As String = ""
    Public Property ShippingTrailer As String = ""
    Public Property ShippingCostsType As String = ""
    Public Property ShippingCostsSumm As Decimal
    Public Property SubmittPerson As String = ""
    Public Property ReceiverPerson As String = ""
    ''' <summary>
    ''' These four numbers and IDs live only in SpecField, at widths 13, 10, 13 and 10. Longer
    ''' values do not fit the slots the reader cuts out.
    ''' </summary>
    Public Property WayBillN As String = ""
    Public Property WayBillID As String = ""
    Public Property InvoiceN As String = ""
    Public Property InvoiceID As String = ""
    ''' <summary>
    ''' Times are kept as strings. CreatedTime, ActivatedTime and ShippingStartTime take
    ''' five-character slots or a five-character slice, as in "14:30".
    ''' </summary>
    Public Property CreatedTime As String = ""
    Public Property ActivatedDate As Date?
    Public Property ActivatedTime As String = ""
    Public Property ClosedDate As Date?
    Public Property ClosedTime As String = ""
    Public Property ShippingStartDate As Date?
    Public Property ShippingStartTime As String = ""
    Public Property ShippingEndDate As Date?
    Public Property ShippingEndTime As String = ""
    Public Property CanceledDate As Date?
    Public Property CanceledTime As String = ""
    ''' <summary>
    ''' The four RS codes are not in the body. The waybill state maps to ExportedType, and the other
    ''' three are stored as one digit each in SpecField.
    ''' </summary>
    Public Property RSWayBillState As RSWayBillStates = 0
    Public Property RSWayBillStatus As RSWayBillStatuses = 0
    Public Property RSInvoiceState As RSInvoiceStates = 0
    Public Property RSInvoiceStatus As RSInvoiceStatuses = 0

#End Region

#Region "New and Load"

    ''' <summary>
    ''' Chains with Guid.Empty, so no Load is attempted and the instance keeps only the defaults.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub
    Public Sub New(BOS As BusinessObjectsServer, mISN As Guid)
        MyBase.New(BOS)
        ' The defaults are set before the optional Load, so a new document starts with these
        ' codes.
        ShippingType = CStr(2)
        ShippingCostsType = CStr(1)
        TransportType = CStr(1)
        VATType = "1"
        If mISN <> Guid.Empty Then MyBase.Load(mISN)
        ' Runs whether or not a document was loaded.
        ReloadCaches()
    End Sub

#End Region

#Region "Body Save and Load"


    ''' <summary>
    ''' Writes the extra fields after the base body. Each key here must match the key used in
    ''' ParseBody, for example "SupBusAddress" for SupplierBusinessAddress.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        MyBase.FillBody(bodyWriter)
        With bodyWriter
            .WriteBoolean("BuyerForeign", BuyerForeign)
            .WriteString("SupBusAddress", SupplierBusinessAddress)
            .WriteString("ShippingAddressStart", ShippingAddressStart)
            .WriteString("ShippingAddressEnd", ShippingAddressEnd)
            .WriteString("TransportType", TransportType)
            .WriteString("TransportOtherCaption", TransportOtherCaption)
            .WriteString("DriverID", DriverID)
            .WriteString("DriverPerson", DriverPerson)
            .WriteBoolean("DriverForeign", DriverForeign)
            .WriteString("CarNumber", CarNumber)
            .WriteString("ShippingTrailer", ShippingTrailer)
            .WriteString("ShippingCostsType", ShippingCostsType)
            .WriteDecimal("ShippingCostsSumm", ShippingCostsSumm)
            .WriteString("SubmittPerson", SubmittPerson)
            .WriteString("ReceiverPerson", ReceiverPerson)
            .WriteDate("ClosedDate", ClosedDate)
            .WriteString("ClosedTime", ClosedTime)
            .WriteDate("ShippingEndDate", ShippingEndDate)
            .WriteString("ShippingEndTime", ShippingEndTime)
            .WriteDate("CanceledDate", CanceledDate)
            .WriteString("CanceledTime", CanceledTime)
        End With

    End Sub
    ''' <summary>
    ''' Reads the same keys that FillBody writes, by name, so the read order differs from the write
    ''' order (DriverForeign is read before DriverID).
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)
        With bodyReader
            BuyerForeign = .GetBoolean("BuyerForeign")
            SupplierBusinessAddress = .GetString("SupBusAddress")
            ShippingAddressStart = .GetString("ShippingAddressStart")
            ShippingAddressEnd = .GetString("ShippingAddressEnd")
            TransportType = .GetString("TransportType")
            TransportOtherCaption = .GetString("TransportOtherCaption")
            DriverForeign = .GetBoolean("DriverForeign")
            DriverID = .GetString("DriverID")
            DriverPerson = .GetString("DriverPerson")
            CarNumber = .GetString("CarNumber")
            ShippingTrailer = .GetString("ShippingTrailer")
            ShippingCostsType = .GetString("ShippingCostsType")
            ShippingCostsSumm = .GetDecimal("ShippingCostsSumm")
            SubmittPerson = .GetString("SubmittPerson")
            ReceiverPerson = .GetString("ReceiverPerson")
            ClosedDate = .GetDate("ClosedDate")
            ClosedTime = .GetString("ClosedTime")
            ShippingEndDate = .GetDate("ShippingEndDate")
            ShippingEndTime = .GetString("ShippingEndTime")
            CanceledDate = .GetDate("CanceledDate")
            CanceledTime = .GetString("CanceledTime")
        End With
    End Sub

#End Region
#Region "Copydoc"

    ''' <summary>
    ''' The clone is built through the Guid.Empty constructor, so it gets defaults and cache reloads
    ''' first. CopyDoc then overwrites its fields.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim doc = New MTInvoiceRetailGE(BOS)
        CopyDoc(doc)
        Return doc
    End Function

    ''' <summary>
    ''' Adds these header properties on top of the base copy. The waybill/invoice numbers and IDs,
    ''' the RS codes and the dated fields are not assigned here.
    ''' </summary>
    Protected Sub CopyDoc(DocMTInvoiceRetailGE As MTInvoiceRetailGE)
        MyBase.CopyDoc(DocMTInvoiceRetailGE)
        DocMTInvoiceRetailGE.BuyerForeign = Me.BuyerForeign
        DocMTInvoiceRetailGE.SupplierBusinessAddress = Me.SupplierBusinessAddress
        DocMTInvoiceRetailGE.ShippingType = Me.ShippingType
        DocMTInvoiceRetailGE.ShippingAddressStart = Me.ShippingAddressStart
        DocMTInvoiceRetailGE.ShippingAddressEnd = Me.ShippingAddressEnd
        DocMTInvoiceRetailGE.TransportType = Me.TransportType
        DocMTInvoiceRetailGE.TransportOtherCaption = Me.TransportOtherCaption
        DocMTInvoiceRetailGE.DriverForeign = Me.DriverForeign
        DocMTInvoiceRetailGE.DriverID = Me.DriverID
        DocMTInvoiceRetailGE.DriverPerson = Me.DriverPerson
        DocMTInvoiceRetailGE.CarNumber = Me.CarNumber
        DocMTInvoiceRetailGE.ShippingTrailer = Me.ShippingTrailer
        DocMTInvoiceRetailGE.ShippingCostsType = Me.ShippingCostsType
        DocMTInvoiceRetailGE.ShippingCostsSumm = Me.ShippingCostsSumm
        DocMTInvoiceRetailGE.SubmittPerson = Me.SubmittPerson
        DocMTInvoiceRetailGE.ReceiverPerson = Me.ReceiverPerson
    End Sub
#End Region

    ''' <summary>
    ''' Unpacks SpecField and base fields into this class's properties. Only the retail invoice
    ''' document type uses this layout. Any other type defers entirely to the base.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()

        If Me.DocType <> DocumentType.MTInvoiceRetailDoc Then
            MyBase.GettingCodesFromIdentifiers()
            Exit Sub
        End If
        ' The buyer code is resolved from the stored partner ID. The reverse lookup happens in
        ' GettingIdentifiersFromCodes.
        BuyerCode = modDocs.GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
        BuyerName = PartnerName
        ' SpecField positions are 1-based, as Mid requires: 1 waybill status, 2 shipping type, 3
        ' invoice state, 4 invoice status, 5–17 WayBillN, 18–27 WayBillID, 28–40 InvoiceN, 41–50
        ' InvoiceID.
        RSWayBillStatus = GECommon.SetRSWayBillStatus(Left(SpecField, 1))
        ShippingType = Mid(SpecField, 2, 1)
        RSInvoiceState = GECommon.SetRSInvoiceState(Mid(SpecField, 3, 1))
        RSInvoiceStatus = GECommon.SetRSInvoiceStatus(Mid(SpecField, 4, 1))
        ' TrimEnd strips the padding added by LeftAlign when the field was packed.
        WayBillN = Mid(SpecField, 5, 13).TrimEnd
        WayBillID = Mid(SpecField, 18, 10).TrimEnd
        InvoiceN = Mid(SpecField, 28, 13).TrimEnd
        InvoiceID = Mid(SpecField, 41, 10).TrimEnd
        ' Positions 51–58 hold the activation date. A blank slot leaves ActivatedDate unchanged,
        ' and a filled one goes through implicit string-to-Date conversion.
        Dim strparse As String = Mid(SpecField, 51, 8)
        If Not String.IsNullOrWhiteSpace(strparse) Then ActivatedDate = strparse
        ' Positions 59–63 hold the activation time and 64–68 the creation time. A blank slot
        ' leaves the property as it was.
        strparse = Mid(SpecField, 59, 5)
        If Not String.IsNullOrWhiteSpace(strparse) Then ActivatedTime = strparse
        strparse = Mid(SpecField, 64, 5)
        If Not String.IsNullOrWhiteSpace(strparse) Then CreatedTime = strparse
        ' Positions 69–81 hold the ECR check number and 82–89 the cash desk, for 89 characters in
        ' all.
        ECRCheckNum = Mid(SpecField, 69, 13).TrimEnd
        Cash = Mid(SpecField, 82, 8).TrimEnd
        ' The shipping start date is kept in the base InvoiceDate field.
        ' GettingIdentifiersFromCodes writes it back the same way.
        ShippingStartDate = InvoiceDate
        ' The last five characters of the "dd/MM/yyyy HH:mm" text are the time, so a 14:30 start
        ' gives "14:30".
        If ShippingStartDate.HasValue Then ShippingStartTime = Right(Format(ShippingStartDate.Value, "dd/MM/yyyy HH:mm"), 5)
        RSWayBillState = GECommon.SetRSWayBillState(ExportedType)
    End Sub
    ''' <summary>
    ''' Packs the properties into SpecField and base fields, mirroring GettingCodesFromIdentifiers.
    ''' The widths passed to LeftAlign must match the Mid offsets used there, or every later field
    ''' shifts.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        If DocType <> DocumentType.MTInvoiceRetailDoc Then
            MyBase.GettingIdentifiersFromCodes()
            Exit Sub
        End If
        PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, BuyerCode, Nothing)
        PartnerName = BuyerName
        ' Each RS code takes one character, so a code must be a single digit to survive the round
        ' trip.
        SpecField = CStr(CInt(RSWayBillStatus)).LeftAlign(1) & ShippingType.LeftAlign(1) & CStr(CInt(RSInvoiceState)).LeftAlign(1) & CStr(CInt(RSInvoiceStatus)).LeftAlign(1) _
            & WayBillN.LeftAlign(13) & WayBillID.LeftAlign(10) _
            & InvoiceN.LeftAlign(13) & InvoiceID.LeftAlign(10)
        ' An empty slot of the same width keeps the later time fields at positions 59 and 64.
        If ActivatedDate.HasValue Then
            SpecField &= ActivatedDate.Value.FormatDDMMYY.LeftAlign(8)
        Else
            SpecField &= "".LeftAlign(8)
        End If
        SpecField &= ActivatedTime.LeftAlign(5) & CreatedTime.LeftAlign(5)
        SpecField &= ECRCheckNum.LeftAlign(13) & Cash.LeftAlign(8)
        ' The base InvoiceNumber field holds the buyer tax code for this document type.
        InvoiceNumber = BuyerTaxCode
        InvoiceDate = ShippingStartDate
        ' The waybill state is stored as its integer value in ExportedType and mapped back by
        ' GECommon.SetRSWayBillState.
        ExportedType = CInt(RSWayBillState)
    End Sub
#Region "Storing"

    ''' <summary>
    ''' If either ID is present, the pair is stored against this document. If both are blank and the
    ''' document already exists in the database, its entry is deleted, so clearing both IDs removes
    ''' the stale entry. A new document with no IDs stores nothing.
    ''' </summary>
    Protected Overrides Sub InnerStore(sr As StoreRequest)
        If Not String.IsNullOrWhiteSpace(WayBillID) _
        OrElse Not String.IsNullOrWhiteSpace(InvoiceID) Then
            BOS.CS.StoreWayBillInvoiceIds(WayBillID, InvoiceID, Me)
        ElseIf StoredInDb Then
            BOS.CS.DeleteFromWayBillInvoiceIds(ISN)
        End If
    End Sub

    ''' <summary>
    ''' The ID entry is removed before the base delete runs, and only when an ID is present.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        If Not String.IsNullOrWhiteSpace(WayBillID) _
        OrElse Not String.IsNullOrWhiteSpace(InvoiceID) Then
            BOS.CS.DeleteFromWayBillInvoiceIds(ISN)
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

#End Region

#Region "Exchange"

    ''' <summary>
    ''' Builds a single exchange object from the header fields, the SpecField-derived values and one
    ''' specification row per MTList item, and returns it as a one-element array.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim result = New Exchange.MTInvoiceRetailGE()
        With result
            .DocumentNumber = DocNum
            .ECRCheckNumber = ECRCheckNum
            .CashDesk = Cash
            .DocumentDate = DocDate
            .Comment = Comment
            .ContractNumber = Contract
            .ContractDate = ContractDate
            .BuyerCode = BuyerCode
            .BuyerSyntAccount = BuyerSyntAcc
            .VATSyntAccount = VATSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .SupplierBusinessAddress = SupplierBusinessAddress
            .SupplierSettlementAccount = SupplierSettlAcc
            .SupplierManagerPost = SupplierMngPost
            .SupplierManagerName = SupplierMngName
            .SupplierChiefAccountantPost = SupplierChiefAccPost
            .SupplierChiefAccountantName = SupplierChiefAccName
            .BuyerName = BuyerName
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerSettlementAccount = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerManagerPost = BuyerMngPost
            .BuyerManagerName = BuyerMngName
            .BuyerChiefAccountantPost = BuyerChiefAccPost
            .BuyerChiefAccountantName = BuyerChiefAccName
            .BuyerStateRegisterNumber = BuyerStateRegNum
            .VATType = VATType
            .Storage = Storage
            .AmountVAT = SummVAT
            .TotalAmount = Summ
            .DiscountPercent = Discount
            ' æðåðèò âõëçðë ëáñ
            .ShippingType = ShippingType
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .DriverForeign = DriverForeign
            .DriverID = DriverID
            .DriverPerson = DriverPerson
            .CarNumber = CarNumber
            .ShippingTrailer = ShippingTrailer
            .ShippingCostsType = ShippingCostsType
            .ShippingCostsSumm = ShippingCostsSumm
            .ShippingStartDate = ShippingStartDate
            .SubmittPerson = SubmittPerson
            .ReceiverPerson = ReceiverPerson
            .WayBillN = WayBillN
            .WayBillID = WayBillID
            .InvoiceN = InvoiceN
            .InvoiceID = InvoiceID
            .RSWayBillState = RSWayBillState
            .RSWayBillStatus = RSWayBillStatus
            .RSInvoiceState = RSInvoiceState
            .RSInvoiceStatus = RSInvoiceStatus
            .ISN = ISN.ToString
            .Specification = New List(Of Exchange.MTInvoiceSpecificationRow)
            ' Each row copies one line's item, quantity, pricing, VAT and account data in MTList
            ' order.
            For Each tr In MTList
                Dim row = New Exchange.MTInvoiceSpecificationRow()
                row.ItemType = tr.ItemType
                row.ItemCode = tr.ItemCode
                row.ItemName = tr.ItemName
                row.Storage = tr.Storage
                row.Quantity = tr.Quantity
                row.QuantityUnit = tr.UnitBrief
                row.InitialPrice = tr.InitPrice
                row.Discount = tr.Discount
                row.Price = tr.Price
                row.VAT = tr.VAT
                row.Amount = tr.Summa
                row.ExpenseSyntAccount = tr.ExpenseSyntAcc
                row.IncomeSyntAccount = tr.IncomeSyntAcc
                .Specification.Add(row)
            Next
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' The flag is true only when EntryState is 2 or 3.
            .DocHasSystemEntries = CShort(EntryState).Inlist(2S, 3S)
            .ManualEntriesList = GetManualEntriesList()
            ' The extension is attached only when the document has one, so otherwise it is left
            ' unset on the exchange object.
            If HasExtension Then
                .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
            End If
        End With
        Return {result}
    End Function

#End Region
End Class
#End Region

#End Region
